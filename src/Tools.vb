Namespace Global.AlveLia.Utility
	''' <summary>
	''' Small helpers for reading the schema XML.
	''' </summary>
	Public Class Tools
		''' <summary>
		''' Returns the value of node's attribute called name, or "" where node has no such
		''' attribute or no attributes at all (a text or comment node).
		''' </summary>
		Public Shared Function GetAttributeOrEmpty(ByVal node As Xml.XmlNode, ByVal name As String) As String
			Dim attribute As Xml.XmlAttribute

			If Not node.Attributes Is Nothing Then
				attribute = node.Attributes(name)
				If Not attribute Is Nothing Then
					Return attribute.Value
				End If
			End If
			Return ""
		End Function
	End Class
End Namespace
