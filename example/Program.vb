' Builds the batch for (Customers.Name = 'Ann' Or Orders.Total > 100) And OrderLines.Product = 'Tea',
' showing Customers.Name and Orders.Total, with the child table Orders, then prints the parameters.
Module Program
	''' <summary>
	''' Each table has an Id primary key, and each ChildTable element ties the parent's Id to the
	''' child's CustomerId or OrderId column, chaining Customers to Orders to OrderLines.
	''' </summary>
	Private Const Schema As String = _
		"<Schema>" & _
		"<Table Name=""Customers""><Column Name=""Id"" IsPrimaryKey=""true""/><Column Name=""Name""/>" & _
		"<ChildTable Name=""Orders""><Key ParentKeyName=""Id"" ChildKeyName=""CustomerId""/></ChildTable></Table>" & _
		"<Table Name=""Orders""><Column Name=""Id"" IsPrimaryKey=""true""/><Column Name=""CustomerId""/><Column Name=""Total""/>" & _
		"<ChildTable Name=""OrderLines""><Key ParentKeyName=""Id"" ChildKeyName=""OrderId""/></ChildTable></Table>" & _
		"<Table Name=""OrderLines""><Column Name=""Id"" IsPrimaryKey=""true""/><Column Name=""OrderId""/><Column Name=""Product""/></Table>" & _
		"</Schema>"

	Sub Main()
		Dim xmlDoc As New Xml.XmlDocument()
		xmlDoc.LoadXml(Schema)

		Dim query As New Query(xmlDoc, "Customers")
		Dim group As New FilterParenFragment()
		' The group's first item is given conjugation 0, as nothing comes before it; the next item
		' joins with Or.
		group.FilterFragments.Add(NewItem(0, "Customers", "Name", [Operator].Equals, "Ann"))
		group.FilterFragments.Add(NewItem(Conjugation.Or, "Orders", "Total", [Operator].GreaterThan, 100))
		' Adding the whole group as one FilterItems entry keeps its two conditions together inside
		' the brackets.
		query.Filter.FilterItems.Add(group)
		query.Filter.FilterItems.Add(NewItem(Conjugation.And, "OrderLines", "Product", [Operator].Equals, "Tea"))
		query.DisplayColumns.add(New DisplayColumn("Customers", "Name"))
		query.DisplayColumns.add(New DisplayColumn("Orders", "Total"))
		query.Children.Add("Orders")

		Dim provider As New SQLProvider()
		Dim sb As New StringBuilder()
		' BuildQueryString appends the text to sb; the provider's parameter list is read only
		' after this call.
		provider.BuildQueryString(sb, query)
		' Breaking after each "; " prints each statement of the batch on its own line.
		Console.WriteLine(sb.ToString().Replace("; ", ";" & Environment.NewLine))
		For Each parameter As ParameterInfo In provider.ParameterInfoCollection
			Console.WriteLine("@" & parameter.Name & " = " & parameter.Value.ToString())
		Next
	End Sub

	''' <summary>
	''' Value is typed Object, so both the string "Ann" and the integer 100 can be passed.
	''' </summary>
	Private Function NewItem(ByVal conjugation As Conjugation, ByVal table As String, ByVal column As String, _
			ByVal op As [Operator], ByVal value As Object) As FilterItem
		Dim item As New FilterItem()
		item.Conjugation = conjugation
		item.Table = table
		item.Column = column
		item.Operator = op
		item.Value = value
		Return item
	End Function
End Module
