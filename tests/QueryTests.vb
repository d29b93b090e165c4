''' <summary>
''' Checks the SQL batch that SQLProvider writes for a Query, and the relation chains Query finds in
''' a small XML schema. Each test builds its Query from a freshly parsed copy of the schema and adds
''' filter items, display columns and child tables. It then either renders the query through a new
''' provider or inspects the chains, shown as readable join strings. The expected texts fix the
''' shape of the batch: a filter statement storing the main table's keys in #Temp1, a display
''' statement restricted to those keys, then one statement per child table. Other cases cover
''' parameter numbering, key order, the choice among several paths and the errors for unreachable
''' tables.
''' </summary>
Public Class QueryTests
	' Customers -> Orders -> OrderLines as ChildTable relations, Orders -> Customers as a
	' ParentTable relation, Payments a child of both Orders and Customers, Prices with two key
	' columns as a child of OrderLines.
	Private Const Schema As String = _
		"<Schema>" & _
		"<Table Name=""Customers""><Column Name=""Id"" IsPrimaryKey=""true""/><Column Name=""Name""/>" & _
		"<ChildTable Name=""Orders""><Key ParentKeyName=""Id"" ChildKeyName=""CustomerId""/></ChildTable>" & _
		"<ChildTable Name=""Payments""><Key ParentKeyName=""Id"" ChildKeyName=""CustomerId""/></ChildTable></Table>" & _
		"<Table Name=""Orders""><Column Name=""Id"" IsPrimaryKey=""true""/><Column Name=""CustomerId""/><Column Name=""Total""/>" & _
		"<ChildTable Name=""OrderLines""><Key ParentKeyName=""Id"" ChildKeyName=""OrderId""/></ChildTable>" & _
		"<ChildTable Name=""Payments""><Key ParentKeyName=""Id"" ChildKeyName=""OrderId""/></ChildTable>" & _
		"<ParentTable Name=""Customers""><Key ParentKeyName=""CustomerId"" ChildKeyName=""Id""/></ParentTable></Table>" & _
		"<Table Name=""OrderLines""><Column Name=""Id"" IsPrimaryKey=""true""/><Column Name=""OrderId""/><Column Name=""Product""/>" & _
		"<ChildTable Name=""Prices""><Key ParentKeyName=""Product"" ChildKeyName=""Code""/></ChildTable></Table><Table Name=""Payments""/>" & _
		"<Table Name=""Prices""><Column Name=""Year"" IsPrimaryKey=""true""/><Column Name=""Code"" IsPrimaryKey=""true""/></Table>" & _
		"</Schema>"

	''' <summary>
	''' Parses the schema again on each call, so every Query gets its own document.
	''' </summary>
	Private Shared Function NewQuery(ByVal mainTable As String) As Query
		Dim xmlDoc As New Xml.XmlDocument()
		xmlDoc.LoadXml(Schema)
		Return New Query(xmlDoc, mainTable)
	End Function

	''' <summary>
	''' Tests pass conjugation 0 for the first item of a list or group, where the expected SQL shows
	''' no conjunction written.
	''' </summary>
	Private Shared Function NewItem(ByVal conjugation As Conjugation, ByVal table As String, ByVal column As String, _
			ByVal op As [Operator], ByVal value As Object) As FilterItem
		Dim item As New FilterItem()
		item.Conjugation = conjugation
		item.Table = table
		item.Column = column
		item.Operator = op
		item.Value = value
		Return item
	End Function

	' (Customers.Name = 'Ann' Or Orders.Total > 100) And OrderLines.Product = 'Tea'
	Private Shared Function NewExampleQuery() As Query
		Dim query As Query = NewQuery("Customers")
		Dim group As New FilterParenFragment()
		' The group is added to the filter as one entry, so its two items are written inside
		' parentheses ahead of the And item.
		group.FilterFragments.Add(NewItem(0, "Customers", "Name", [Operator].Equals, "Ann"))
		group.FilterFragments.Add(NewItem(Conjugation.Or, "Orders", "Total", [Operator].GreaterThan, 100))
		query.Filter.FilterItems.Add(group)
		query.Filter.FilterItems.Add(NewItem(Conjugation.And, "OrderLines", "Product", [Operator].Equals, "Tea"))
		query.DisplayColumns.add(New DisplayColumn("Customers", "Name"))
		query.DisplayColumns.add(New DisplayColumn("Orders", "Total"))
		query.Children.Add("Orders")
		Return query
	End Function

	Private Shared Function Build(ByVal query As Query) As String
		Dim sb As New StringBuilder()
		' A new provider per call restarts parameter numbering at param0, which the expected texts
		' rely on.
		Call New SQLProvider().BuildQueryString(sb, query)
		Return sb.ToString()
	End Function

	' One chain as "Left.Column=Right.Column" joins, separated by "|"; "self" for the main table.
	Private Shared Function Describe(ByVal chain As RelationInfoCollection) As String
		' The main table's own chain is a self join, and its Count is appended, for example
		' "self0" for an empty chain.
		If chain.IsSelfJoin Then Return "self" & chain.Count
		Dim parts As New List(Of String)
		' Relations are listed in chain order, from the main table outward, with multi-column keys
		' joined by commas.
		For Each relation As RelationInfo In chain
			parts.Add(relation.LeftTableName & "." & String.Join(",", relation.LeftColumnNames) & "=" & _
				relation.RightTableName & "." & String.Join(",", relation.RightColumnNames))
		Next
		Return String.Join("|", parts)
	End Function

	<Fact>
	Public Sub BuildQueryString_WritesFilterDisplayAndChildSteps()
		' The filter statement joins Orders and OrderLines because the filter uses them, but the
		' display statement joins only Orders, the one related table among the display columns.
		Assert.Equal( _
			"SELECT [Customers].[Id] INTO #Temp1 FROM (([Customers] " & _
			"INNER JOIN [Orders] ON [Customers].[Id] = [Orders].[CustomerId]) " & _
			"INNER JOIN [OrderLines] ON [Orders].[Id] = [OrderLines].[OrderId]) " & _
			"WHERE ( [Customers].[Name] = @param0 Or [Orders].[Total] > @param1) And [OrderLines].[Product] = @param2; " & _
			"SELECT [Customers].[Name], [Orders].[Total] FROM ([Customers] " & _
			"INNER JOIN [Orders] ON [Customers].[Id] = [Orders].[CustomerId]) " & _
			"WHERE [Customers].[Id] IN (SELECT [Id] FROM #Temp1); " & _
			"SELECT * FROM Orders WHERE [Orders].[CustomerId] IN (SELECT [Id] FROM #Temp1)", _
			Build(NewExampleQuery()))

		' No filter, a related display column before the main table's, and a grandchild table.
		Dim query As Query = NewQuery("Customers")
		' Display columns keep the order they were added, even with a related table's column
		' first.
		query.DisplayColumns.add(New DisplayColumn("Orders", "Total"))
		query.DisplayColumns.add(New DisplayColumn("Customers", "Name"))
		' OrderLines lies two steps below Customers, so its statement nests a subquery through
		' Orders instead of joining.
		query.Children.Add("OrderLines")
		Assert.Equal( _
			"SELECT [Customers].[Id] INTO #Temp1 FROM [Customers]; " & _
			"SELECT [Orders].[Total], [Customers].[Name] FROM ([Customers] " & _
			"INNER JOIN [Orders] ON [Customers].[Id] = [Orders].[CustomerId]) " & _
			"WHERE [Customers].[Id] IN (SELECT [Id] FROM #Temp1); " & _
			"SELECT * FROM OrderLines WHERE [OrderLines].[OrderId] IN (SELECT [Id] FROM [Orders] " & _
			"WHERE [Orders].[CustomerId] IN (SELECT [Id] FROM #Temp1))", _
			Build(query))
	End Sub

	<Fact>
	Public Sub ParameterInfoCollection_NumbersDepthFirstAndCarriesOnAcrossCalls()
		Dim provider As New SQLProvider()
		Dim sb As New StringBuilder()
		provider.BuildQueryString(sb, NewExampleQuery())
		sb.Length = 0
		' The same provider is reused with sb cleared, so its parameter list keeps growing: the
		' second build writes param3 to param5 and the collection ends with six entries.
		provider.BuildQueryString(sb, NewExampleQuery())

		Dim seen As New List(Of String)
		For Each parameter As ParameterInfo In provider.ParameterInfoCollection
			seen.Add(parameter.Name & "=" & parameter.Value.ToString())
		Next
		Assert.Equal(New String() {"param0=Ann", "param1=100", "param2=Tea", _
			"param3=Ann", "param4=100", "param5=Tea"}, seen)
		Assert.Contains("[OrderLines].[Product] = @param5;", sb.ToString())
	End Sub

	<Fact>
	Public Sub GetMainTablePKeys_ReadsKeyColumnsInOrder()
		' Prices marks two columns as primary keys, and they come back in the order the schema
		' lists them.
		Assert.Equal(New String() {"Year", "Code"}, NewQuery("Prices").GetMainTablePKeys)
	End Sub

	<Fact>
	Public Sub GetRelationInfo_FindsOneChainPerTable_ChildDirectionThenParent()
		Dim query As Query = NewQuery("Orders")
		query.Filter.FilterItems.Add(NewItem(0, "Orders", "Total", [Operator].Equals, 1))
		query.Filter.FilterItems.Add(NewItem(Conjugation.And, "OrderLines", "Product", [Operator].Equals, "Tea"))
		' Customers is reached through the ParentTable entry of Orders, whose Key puts CustomerId
		' on the Orders side, so the join reads Orders.CustomerId = Customers.Id.
		query.Filter.FilterItems.Add(NewItem(Conjugation.And, "Customers", "Name", [Operator].Equals, "Ann"))
		query.DisplayColumns.add(New DisplayColumn("Customers", "Name"))
		query.Children.Add("OrderLines")
		' Adding the same child table twice still yields a single chain, as the count of 1 below
		' shows.
		query.Children.Add("OrderLines")

		Dim filter As New List(Of String)
		For Each chain As RelationInfoCollection In query.GetFilterRelationInfo
			filter.Add(Describe(chain))
		Next
		Assert.Equal(New String() {"self0", "Orders.Id=OrderLines.OrderId", "Orders.CustomerId=Customers.Id"}, filter)
		Assert.Contains("FROM (([Orders] INNER JOIN [OrderLines] ON [Orders].[Id] = [OrderLines].[OrderId]) " & _
			"INNER JOIN [Customers] ON [Orders].[CustomerId] = [Customers].[Id]) WHERE", Build(query))
		' The display column on Customers gets the same parent-direction chain as the filter item
		' on Customers.
		Assert.Equal("Orders.CustomerId=Customers.Id", Describe(CType(query.GetDisplayRelationInfo(0), RelationInfoCollection)))
		Assert.Equal(1, query.GetChildRelationInfo.Count)

		' From Customers, OrderLines lies two ChildTable steps away, joined in order, and the
		' shortest path to Payments wins over the one through Orders that is searched first, and
		' Prices lies three steps away.
		query = NewQuery("Customers")
		query.Children.Add("OrderLines")
		query.Children.Add("Payments")
		query.Children.Add("Prices")
		' The chain to OrderLines lists its two ChildTable steps in order, Customers to Orders
		' first.
		Assert.Equal("Customers.Id=Orders.CustomerId|Orders.Id=OrderLines.OrderId", _
			Describe(CType(query.GetChildRelationInfo(0), RelationInfoCollection)))
		' Payments is a child of Customers directly and also of Orders, so the one-step chain is
		' chosen over the two-step route through Orders.
		Assert.Equal("Customers.Id=Payments.CustomerId", Describe(CType(query.GetChildRelationInfo(1), RelationInfoCollection)))
		' Prices is reached through Orders and OrderLines, giving three relations.
		Assert.Equal(3, CType(query.GetChildRelationInfo(2), RelationInfoCollection).Count)
	End Sub

	<Fact>
	Public Sub FilterWhere_WritesTheSixOperators()
		Dim query As Query = NewQuery("Customers")
		' Conjunctions are written exactly as given, with no grouping by precedence. The empty
		' first conjunction still leaves its separating space, hence the two spaces after WHERE.
		query.Filter.FilterItems.Add(NewItem(0, "Customers", "Id", [Operator].Equals, 1))
		query.Filter.FilterItems.Add(NewItem(Conjugation.Or, "Customers", "Id", [Operator].NotEquals, 2))
		query.Filter.FilterItems.Add(NewItem(Conjugation.And, "Customers", "Id", [Operator].LessThan, 3))
		query.Filter.FilterItems.Add(NewItem(Conjugation.And, "Customers", "Id", [Operator].GreaterThan, 4))
		query.Filter.FilterItems.Add(NewItem(Conjugation.And, "Customers", "Id", [Operator].LessThanOrEqualTo, 5))
		query.Filter.FilterItems.Add(NewItem(Conjugation.And, "Customers", "Id", [Operator].GreaterThanOrEqualTo, 6))
		query.DisplayColumns.add(New DisplayColumn("Customers", "Name"))

		Assert.StartsWith("SELECT [Customers].[Id] INTO #Temp1 FROM [Customers] WHERE  " & _
			"[Customers].[Id] = @param0 Or [Customers].[Id] <> @param1 And [Customers].[Id] < @param2 " & _
			"And [Customers].[Id] > @param3 And [Customers].[Id] <= @param4 And [Customers].[Id] >= @param5; " & _
			"SELECT [Customers].[Name] FROM [Customers] WHERE", Build(query))
	End Sub

	<Fact>
	Public Sub FilterJoins_ShareTheJoinOfTwoTablesOnce()
		Dim query As Query = NewQuery("Customers")
		query.Filter.FilterItems.Add(NewItem(0, "OrderLines", "Product", [Operator].Equals, "Tea"))
		' The table name is given in lower case, yet the join is written as [Orders]. Because the
		' chain to OrderLines already passes through Orders, the Customers-Orders join appears
		' only once.
		query.Filter.FilterItems.Add(NewItem(Conjugation.And, "orders", "Total", [Operator].GreaterThan, 100))
		query.DisplayColumns.add(New DisplayColumn("Customers", "Name"))

		Assert.StartsWith("SELECT [Customers].[Id] INTO #Temp1 FROM (([Customers] " & _
			"INNER JOIN [Orders] ON [Customers].[Id] = [Orders].[CustomerId]) " & _
			"INNER JOIN [OrderLines] ON [Orders].[Id] = [OrderLines].[OrderId]) WHERE ", Build(query))
	End Sub

	<Fact>
	Public Sub BuildQueryString_ThrowsForNoPathAndForTwoKeyColumns()
		Dim query As Query = NewQuery("Customers")
		' Suppliers is not in the schema, so building fails with a message naming both tables.
		query.Filter.FilterItems.Add(NewItem(0, "Suppliers", "Name", [Operator].Equals, "Ann"))
		Dim noPath As ApplicationException = Assert.Throws(Of ApplicationException)(Function() Build(query))
		Assert.Equal("Could not find relation between Customers and Suppliers", noPath.Message)

		query = NewQuery("Prices")
		query.Filter.FilterItems.Add(NewItem(0, "Prices", "Year", [Operator].Equals, 2026))
		query.DisplayColumns.add(New DisplayColumn("Prices", "Code"))
		Dim sb As New StringBuilder()
		' The two key columns are written into the #Temp1 statement before the exception, so sb
		' keeps that partial text afterwards.
		Assert.Throws(Of ApplicationException)(Sub() Call New SQLProvider().BuildQueryString(sb, query))
		Assert.StartsWith("SELECT [Prices].[Year], [Prices].[Code] INTO #Temp1 FROM [Prices] WHERE ", sb.ToString())
	End Sub
End Class
