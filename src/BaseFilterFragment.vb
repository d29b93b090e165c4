''' <summary>
''' Empty base type shared by single filter conditions and parenthesized groups.
''' </summary>
Public Class BaseFilterFragment
 End Class
