' Abstract provider contract: write a query's text into a StringBuilder.
Imports System.Text

Public MustInherit Class BaseProvider
	Public MustOverride Sub BuildQueryString(ByVal sb As StringBuilder, ByVal query As Query)
End Class
