' Turns a Query into one batch of SQL text plus a list of named parameters. The Query holds a main
' table, a tree of filter conditions, display columns and child table names. BuildQueryString
' first writes a SELECT INTO that stores the main-table keys of the filtered rows in #Temp1. It
' then writes a SELECT of the display columns limited to those keys, and one SELECT per child
' table, each reached through nested IN subqueries. Join paths come from Query, which searches an
' XML schema of Table elements linked by ChildTable or ParentTable nodes for a chain of at most
' three relations from the main table. Filter values are not written into the SQL text; each
' becomes a ParameterInfo named param0, param1 and so on, exposed through ParameterInfoCollection
' for binding the @ placeholders.
Option Explicit On 
Option Strict On

Imports System.Text
Imports AlveLia.Utility

Public Class SQLProvider
	Inherits BaseProvider
	''' <summary>
	''' Lives as long as the provider: each FilterWhere pass appends to it and nothing here clears
	''' it, so a second BuildQueryString on the same instance keeps the earlier entries and
	''' continues the numbering.
	''' </summary>
	Private mParameterInfoCollection As New ParameterInfoCollection


	''' <summary>
	''' The filter statement must be written first because the data and child statements read
	''' #Temp1, which it creates. tempTableNumber stays 1, since each callee receives it by value
	''' and none changes it.
	''' </summary>
	Public Overrides Sub BuildQueryString(ByVal sb As StringBuilder, ByVal query As Query)
		Dim tempTableNumber As Integer = 1		'Each select depth uses the next temp table

		FilterSelect(sb, query, tempTableNumber)
		DataSelect(sb, query, tempTableNumber)
		ChildSelect(sb, query, tempTableNumber)
	End Sub

	Public ReadOnly Property ParameterInfoCollection() As ParameterInfoCollection
		Get
			Return mParameterInfoCollection
		End Get
	End Property

	'Builds the first temp table
	Private Function FilterSelect(ByVal sb As StringBuilder, ByVal query As Query, ByVal tempTableNumber As Integer) As String
		' Only the main table's key columns go into the temp table; the later statements select
		' rows by matching these keys.
		sb.Append("SELECT " & MainPKeyList(query))
		sb.Append(" INTO #Temp" & tempTableNumber.ToString())
		' With no filter items every main-table row passes, so there is no join and no WHERE.
		If query.Filter.FilterItems.Count = 0 Then
			sb.Append(" FROM [" & query.TableName & "]; ")
		Else
			' The join must reach every table named in any filter item, because FilterWhere
			' qualifies each column with its own table name.
			sb.Append(" FROM " & JoinFilterTables(query))
			sb.Append(" WHERE " & FilterWhere(query.Filter.FilterItems) & "; ")
		End If
	End Function

	''' <summary>
	''' Builds a comma list of bracketed, table-qualified key columns; keys Id and Code on Orders
	''' give [Orders].[Id], [Orders].[Code]. sRet starts as Nothing, which VB concatenation treats
	''' as empty; with no keys the loop does not run and Nothing is returned.
	''' </summary>
	Private Function MainPKeyList(ByVal query As Query) As String
		Dim pkeys As String() = query.GetMainTablePKeys()
		Dim sRet As String
		Dim index As Integer

		For index = 0 To pkeys.GetUpperBound(0)
			If index > 0 Then
				sRet &= ", "
			End If
			sRet &= "[" & query.TableName & "].[" & pkeys(index) & "]"
		Next

		Return sRet
	End Function

	Private Function JoinFilterTables(ByVal query As Query) As String
		' Joins the main table to every table referenced anywhere in the filter tree, including
		' inside parenthesized groups.
		Return SQLFromRelationInfo(query, query.GetFilterRelationInfo())
	End Function

	Private Function FilterWhere(ByVal filterItems As FilterFragmentCollecton) As String
		Dim sRet As String = ""
		Dim index As Integer
		Dim parameterInfo As ParameterInfo
		Dim filterItem As FilterItem

		For index = 0 To filterItems.Count - 1
			If TypeOf (filterItems(index)) Is FilterItem Then
				filterItem = CType(filterItems(index), FilterItem)
				' The index is taken from the count before adding, so each name is unique and
				' matches its position in the collection.
				parameterInfo = New ParameterInfo(ParameterInfoCollection.Count, filterItem.Value)
				ParameterInfoCollection.add(parameterInfo)

				' Conjugation 0 is the unset default and writes nothing, which lets the first item
				' of a list go without a conjunction; ToString writes the member name, And or Or.
				If filterItem.Conjugation > 0 Then
					sRet &= " " & filterItem.Conjugation.ToString()
				End If
				sRet &= " [" & filterItem.Table & "].[" & filterItem.Column & "] " & GetOperator(filterItem.Operator) & " @" & parameterInfo.Name
				filterItem = Nothing
			Else
				' Any fragment that is not a FilterItem is cast to FilterParenFragment and
				' rendered recursively; the group itself writes no conjunction, only its inner
				' items do.
				sRet &= "(" & FilterWhere(CType(filterItems(index), FilterParenFragment).FilterFragments) & ")"
			End If
		Next

		Return sRet
	End Function

	''' <summary>
	''' Maps each [Operator] member to its SQL comparison symbol.
	''' </summary>
	Private Function GetOperator(ByVal op As [Operator]) As String
		Select Case op
			Case [Operator].Equals
				Return "="
			Case [Operator].GreaterThan
				Return ">"
			Case [Operator].GreaterThanOrEqualTo
				Return ">="
			Case [Operator].LessThan
				Return "<"
			Case [Operator].LessThanOrEqualTo
				Return "<="
			Case [Operator].NotEquals
				Return "<>"
		End Select
	End Function

	''' <summary>
	''' Selects the display columns over the joins they need, limited to main-table rows whose key
	''' is in #Temp1; key Id on Orders gives WHERE [Orders].[Id] IN (SELECT [Id] FROM #Temp1). A
	''' main table with zero or several keys raises ApplicationException after SELECT and FROM are
	''' already in sb.
	''' </summary>
	Private Function DataSelect(ByVal sb As StringBuilder, ByVal query As Query, ByVal tempTableNumber As Integer) As String
		Dim pkeys As String() = query.GetMainTablePKeys()

		sb.Append("SELECT " & DisplayColumns(query))
		sb.Append(" FROM " & JoinDisplayTables(query))
		If pkeys.Length <> 1 Then
			Throw New ApplicationException("No algorithm in place for" & _
				"multiple primary keys")
		End If
		sb.Append(" WHERE " & SelectFromTempTable(query.TableName, pkeys(0), pkeys(0), _
				tempTableNumber) & "; ")
	End Function

	''' <summary>
	''' Writes the display columns in collection order as [Table].[Column], comma separated; as in
	''' MainPKeyList, an empty collection yields Nothing.
	''' </summary>
	Private Function DisplayColumns(ByVal query As Query) As String
		Dim sRet As String
		Dim index As Integer
		Dim displayColumn As DisplayColumn

		For index = 0 To query.DisplayColumns.Count - 1
			displayColumn = query.DisplayColumns(index)
			If index > 0 Then
				sRet &= ", "
			End If
			sRet &= "[" & displayColumn.Table & "].[" & displayColumn.Column & "]"
			displayColumn = Nothing
		Next

		Return sRet
	End Function

	Private Function JoinDisplayTables(ByVal query As Query) As String
		' Display tables come from DisplayColumnCollection.FillTableList, once each and in
		' first-use order.
		Return SQLFromRelationInfo(query, query.GetDisplayRelationInfo())
	End Function

	''' <summary>
	''' Writes one SELECT * per distinct child table. Chain Orders-&gt;Lines-&gt;Notes gives SELECT
	''' * FROM Notes WHERE [Notes].[LineId] IN (SELECT [Id] FROM [Lines] WHERE [Lines].[OrderId] IN
	''' (SELECT [Id] FROM #Temp1)).
	''' </summary>
	Private Function ChildSelect(ByVal sb As StringBuilder, ByVal query As Query, ByVal tempTableNumber As Integer) As String
		Dim children As ArrayList = query.GetChildRelationInfo()
		Dim relationInfo As RelationInfo
		Dim relationInfoCollection As RelationInfoCollection
		Dim index As Integer

		For Each relationInfoCollection In children
			' The requested table is the last one of the chain. Each relation, from the last back
			' to the first, adds an IN subquery on its one key column; the first relation starts
			' at the main table, so its left column is the key held in #Temp.
			sb.Append("SELECT * FROM " & relationInfoCollection(relationInfoCollection.Count - 1).RightTableName & " WHERE ")
			For index = relationInfoCollection.Count - 1 To 0 Step -1
				relationInfo = relationInfoCollection(index)
				' Each level is a single-column IN test, so every relation in the chain must join
				' on exactly one column.
				If relationInfo.LeftColumnNames.Length <> 1 Then
					Throw New ApplicationException("No algorithm in place for" & _
						"multiple primary keys")
				End If
				' The first relation writes nothing inside the loop; after the loop relationInfo
				' still holds it, and the temp-table test below is built from it.
				If index > 0 Then
					sb.Append("[" & relationInfo.RightTableName & "].[" & relationInfo.RightColumnNames(0) & _
						"] IN (SELECT [" & relationInfo.LeftColumnNames(0) & "] FROM [" & relationInfo.LeftTableName & "] WHERE ")
				End If
			Next
			' The appended parentheses, Count - 1 of them, close the subqueries opened in the
			' loop, one for each relation after the first.
			sb.Append(SelectFromTempTable(relationInfo.RightTableName, _
				relationInfo.RightColumnNames(0), relationInfo.LeftColumnNames(0), _
				tempTableNumber) & New String(")"c, relationInfoCollection.Count - 1))
		Next
	End Function

	''' <summary>
	''' Builds a FROM clause of nested INNER JOINs, one ')' after each join and tableCount '(' in
	''' front. Orders-&gt;Lines then Lines-&gt;Notes give (([Orders] INNER JOIN [Lines] ON
	''' [Orders].[Id] = [Lines].[OrderId]) INNER JOIN [Notes] ON [Lines].[Id] = [Notes].[LineId]).
	''' </summary>
	Private Function SQLFromRelationInfo(ByVal query As Query, ByVal collectionList As ArrayList) As String
		Dim tableCount As Integer
		Dim columnIndex As Integer
		Dim sRet As String = ""
		Dim relationInfoCollection As RelationInfoCollection
		Dim relationInfo As RelationInfo

		' Must run before the loop: it flags relations whose table an earlier collection already
		' joins, and the loop omits flagged ones so no table is joined twice.
		RemoveDuplicateRelations(collectionList)

		For Each relationInfoCollection In collectionList
			' The main table needs no join. It adds its name only where no earlier join has
			' written it, and does not raise tableCount.
			If relationInfoCollection.IsSelfJoin Then
				If sRet.Length = 0 Then
					sRet &= "[" & query.TableName & "]"
				End If
			Else
				For Each relationInfo In relationInfoCollection
					If Not relationInfo.Skip Then
						' Only the first join written names its left table; each later join
						' extends the expression built so far.
						If sRet.Length = 0 Then
							sRet &= "[" & relationInfo.LeftTableName & "]"
						End If
						tableCount += 1
						sRet &= " INNER JOIN [" & relationInfo.RightTableName & _
							"] ON "
						' Left and right column arrays pair by index into ANDed equalities, so
						' composite keys are handled here, unlike in DataSelect and ChildSelect.
						For columnIndex = 0 To relationInfo.LeftColumnNames.GetUpperBound(0)
							If columnIndex > 0 Then
								sRet &= " AND "
							End If
							sRet &= "[" & relationInfo.LeftTableName & "].[" & _
								relationInfo.LeftColumnNames(columnIndex) & _
								"] = [" & relationInfo.RightTableName & "].[" & _
								relationInfo.RightColumnNames(columnIndex) & "]"
						Next
						sRet &= ")"
					End If
				Next
			End If
		Next
		' With only self-join collections tableCount is 0 and the result is just [MainTable]; an
		' empty list gives an empty string.
		Return New String("("c, tableCount) & sRet
	End Function

	'Constructs a SelectFromTempTable
	Private Function SelectFromTempTable(ByVal newTableName As String, ByVal newPKey As String, ByVal tempPKey As String, ByVal tempTableNumber As Integer) As String
		' For example, ("Orders", "Id", "Id", 1) gives [Orders].[Id] IN (SELECT [Id] FROM #Temp1).
		Return "[" & newTableName & "].[" & newPKey & "] IN (SELECT [" & tempPKey & _
			"] FROM #Temp" & tempTableNumber.ToString() & ")"
	End Function

	'Removes duplicate joins between collections
	Private Sub RemoveDuplicateRelations(ByVal collectionList As ArrayList)
		Dim collectionLeftIndex As Integer
		Dim collectionLeft As RelationInfoCollection
		Dim relationTableName As String
		Dim collectionRightIndex As Integer
		Dim collectionRight As RelationInfoCollection
		Dim remainingRelationInfo As RelationInfo

		'Remove duplicates between collections
		For collectionLeftIndex = 0 To collectionList.Count - 1
			'Look at each relationInfoCollection after collectionLeftIndex for relations that
			'are already joined in an earlier collection...
			collectionLeft = CType(collectionList(collectionLeftIndex), RelationInfoCollection)
			' For each relation of an earlier collection, any relation in a later collection whose
			' right table has the same trimmed, case-insensitive name is flagged, so the first
			' collection to reach a table keeps its join. Collections [Orders->Lines] and
			' [Orders->Lines, Lines->Notes] leave only Lines->Notes active in the second.
			' Relations within one collection are not compared.
			For relationInfoIndex As Integer = 0 To collectionLeft.Count - 1
				relationTableName = collectionLeft(relationInfoIndex).RightTableName
				For collectionRightIndex = collectionLeftIndex + 1 To collectionList.Count - 1
					collectionRight = CType(collectionList(collectionRightIndex), RelationInfoCollection)

					'Flag duplicate relations for skipping
					For Each remainingRelationInfo In collectionRight
						If remainingRelationInfo.RightTableName.Trim.ToLower() = _
								relationTableName.Trim().ToLower() Then
							' Skip stays set on the object; GetRelations builds new RelationInfo
							' objects on every call, so flags do not carry into the next list.
							remainingRelationInfo.Skip = True
						End If
					Next
				Next
			Next
		Next
	End Sub

End Class

''' <summary>
''' An ordered path of relations from the main table to one target table. A self-join collection
''' stands for the main table itself and holds no relations.
''' </summary>
Public Class RelationInfoCollection
	Inherits CollectionBase

	Private mIsSelfJoin As Boolean

	Public Sub New(ByVal isSelfJoin As Boolean)
		mIsSelfJoin = isSelfJoin
	End Sub
	Public Sub add(ByVal relationInfo As RelationInfo)
		List.Add(relationInfo)
	End Sub
	''' <summary>
	''' Used while recursion unwinds, so the relation that starts at the main table ends up at index
	''' 0.
	''' </summary>
	Public Sub Prepend(ByVal relationInfo As RelationInfo)
		List.Insert(0, relationInfo)
	End Sub

	Default Public ReadOnly Property Item(ByVal index As Integer) As RelationInfo
		Get
			Return CType(List(index), RelationInfo)
		End Get
	End Property

	Public ReadOnly Property IsSelfJoin() As Boolean
		Get
			Return mIsSelfJoin
		End Get
	End Property
End Class

''' <summary>
''' One join step: for each i, LeftColumnNames(i) is matched with RightColumnNames(i) on the right
''' table. Skip is the only mutable part, set by RemoveDuplicateRelations.
''' </summary>
Public Class RelationInfo
	Private mLeftTableName As String
	Private mRightTableName As String
	Private mLeftColumnNames As String()
	Private mRightColumnNames As String()
	Private mSkip As Boolean

	Public Sub New(ByVal leftTableName As String, ByVal rightTableName As String, _
		ByVal leftColumnNames As String(), ByVal rightColumnNames As String())
		mLeftTableName = leftTableName
		mRightTableName = rightTableName
		mLeftColumnNames = leftColumnNames
		mRightColumnNames = rightColumnNames
	End Sub

	Public ReadOnly Property LeftTableName() As String
		Get
			Return mLeftTableName
		End Get
	End Property

	Public ReadOnly Property RightTableName() As String
		Get
			Return mRightTableName
		End Get
	End Property

	Public ReadOnly Property LeftColumnNames() As String()
		Get
			Return mLeftColumnNames
		End Get
	End Property

	Public ReadOnly Property RightColumnNames() As String()
		Get
			Return mRightColumnNames
		End Get
	End Property

	Public Property Skip() As Boolean
		Get
			Return mSkip
		End Get
		Set(ByVal Value As Boolean)
			mSkip = Value
		End Set
	End Property

End Class

''' <summary>
''' Describes one query against an XML schema document and resolves the join paths from its main
''' table to the tables it needs.
''' </summary>
Public Class Query
	''' <summary>
	''' Maximum number of relations in one path; GetRelations tries lengths 1, 2 and 3 before giving
	''' up.
	''' </summary>
	Private Const MaxDepth As Integer = 3
	Private mXmlDoc As Xml.XmlDocument
	Private mTableName As String
	Private mFilter As Filter
	Private mDisplayColumns As New DisplayColumnCollection()
	Private mChildren As New ArrayList()
	''' <summary>
	''' Shared by the recursive GetRelationFromNode calls of one target-table search; GetRelations
	''' replaces it before each target.
	''' </summary>
	Private mVisitedTableNames As ArrayList

	Public Sub New(ByVal xmlDoc As Xml.XmlDocument, ByVal name As String)
		mXmlDoc = xmlDoc
		' The filter shares the schema document and is named after the main table.
		mFilter = New Filter(xmlDoc)
		mTableName = name
		mFilter.Name = name
	End Sub

	Public Property TableName() As String
		Get
			Return mTableName
		End Get
		Set(ByVal Value As String)
			mTableName = Value
		End Set
	End Property

	Public Property Filter() As Filter
		Get
			Return mFilter
		End Get
		Set(ByVal Value As Filter)
			mFilter = Value
		End Set
	End Property

	Public ReadOnly Property Children() As ArrayList
		Get
			Return mChildren
		End Get
	End Property

	Public ReadOnly Property DisplayColumns() As DisplayColumnCollection
		Get
			Return mDisplayColumns
		End Get
	End Property

	Public ReadOnly Property GetMainTablePKeys() As String()
		Get
			Dim columnNodes As Xml.XmlNodeList
			Dim pkeys As String()
			Dim i As Integer

			' Collects the Name of every Column with IsPrimaryKey='true' anywhere under the main
			' Table element, in document order. No match makes ReDim create an empty array, which
			' DataSelect rejects.
			columnNodes = mXmlDoc.SelectNodes("//Table[@Name='" & mTableName & "']//" & _
				"Column[@IsPrimaryKey='true']")
			ReDim pkeys(columnNodes.Count - 1)
			For i = 0 To columnNodes.Count - 1
				pkeys(i) = Tools.GetAttributeOrEmpty(columnNodes(i), "Name")
			Next
			Return pkeys
		End Get
	End Property

	Public ReadOnly Property GetFilterRelationInfo() As ArrayList
		Get
			Dim tables As New ArrayList()

			' One relation collection for each distinct filter table, tables inside nested groups
			' included.
			Filter.FilterItems.FillTableList(tables)
			Return GetRelations(tables)
		End Get
	End Property

	Public ReadOnly Property GetDisplayRelationInfo() As ArrayList
		Get
			Dim tables As New ArrayList()

			DisplayColumns.FillTableList(tables)
			Return GetRelations(tables)
		End Get
	End Property

	Public ReadOnly Property GetChildRelationInfo() As ArrayList
		Get
			Dim distinctTableList As New ArrayList()
			Dim tableName As String

			For Each tableName In Children
				' Contains compares exactly, so only identical spellings are merged before the
				' path search.
				If Not distinctTableList.Contains(tableName) Then
					distinctTableList.Add(tableName)
				End If
			Next
			Return GetRelations(distinctTableList)
		End Get
	End Property

	'Return a relationInfo collection for each table passed.  The first relationInfo
	'collection linking to the main table is always put first, which helps remove
	'duplicate joins between collections later
	Private Function GetRelations(ByVal tables As ArrayList) As ArrayList
		Dim tableName As String
		Dim mainNode As Xml.XmlNode
		Dim relationInfoCollection As RelationInfoCollection
		Dim search As Integer
		Dim returnList As New ArrayList()

		mainNode = mXmlDoc.SelectSingleNode("//Table[@Name='" & mTableName & "']")

		' Each table yields one collection, in input order, or the method throws;
		' RemoveDuplicateRelations relies on that order to decide which joins are kept.
		For Each tableName In tables
			' The main table itself, by trimmed, case-insensitive name, gets an empty self-join
			' collection, which SQLFromRelationInfo writes as the bare main table.
			If tableName.Trim.ToLower() = mTableName.Trim.ToLower() Then
				relationInfoCollection = New RelationInfoCollection(True)
			Else
				' The visited list is renewed for each target table and holds the tables on the
				' path being searched, so a path passes through a table once. It stops recursion
				' around cyclic relations, and each pass allows one more relation in the path.
				mVisitedTableNames = New ArrayList()
				' Each pass allows one more relation, and ChildTable is tried before ParentTable,
				' so the shortest path wins and a child path beats a parent path of equal length.
				' If Orders has ChildTable Lines and Lines has ChildTable Notes, a search for
				' Notes fails at depth 1 and returns [Orders->Lines, Lines->Notes] at depth 2.
				For search = 1 To MaxDepth
					relationInfoCollection = GetRelation("ChildTable", tableName, _
						mainNode, search)
					If relationInfoCollection Is Nothing Then
						relationInfoCollection = GetRelation("ParentTable", tableName, _
							mainNode, search)
					End If
					If Not relationInfoCollection Is Nothing Then
						Exit For
					End If
				Next
			End If

			If relationInfoCollection Is Nothing Then
				Throw New ApplicationException("Could not find relation between " & _
					mTableName & " and " & tableName)
			End If
			returnList.Add(relationInfoCollection)
		Next
		Return returnList
	End Function

	'Returns the first relationInfo collection that links to the table.  If more than one
	'relation exists, the first one is chosen, even if the second is better.  An
	'alternative to this method is to pick the relation based on whether there are
	'more than one orphaned record
	Private Function GetRelation(ByVal elementForDirection As String, ByVal table As _
			String, ByVal mainNode As Xml.XmlNode, ByVal searchDepth As Integer) As RelationInfoCollection
		Dim node As Xml.XmlNode
		' Only ChildTable or ParentTable elements directly under the main Table are starting
		' points. The direction is kept through the whole recursion, so a path never mixes child
		' and parent steps. If no start node leads to the table, the function ends without Return
		' and yields Nothing.
		Dim nodeList As Xml.XmlNodeList = mainNode.SelectNodes(elementForDirection)
		Dim rc As RelationInfoCollection

		For Each node In nodeList
			rc = GetRelationFromNode(elementForDirection, table, node, searchDepth)
			If Not rc Is Nothing Then
				Return rc
			End If
		Next
	End Function

	'Starts at node.  Returns a relationInfoCollection that ends when either node
	'is table or when no more child nodes to search
	Private Function GetRelationFromNode(ByVal elementForDirection As String, ByVal tableName As String, _
			ByVal node As Xml.XmlNode, ByVal searchdepth As Integer) As RelationInfoCollection
		Dim nodeName As String
		Dim tableNode As Xml.XmlNode
		Dim childList As Xml.XmlNodeList
		Dim child As Xml.XmlNode
		Dim rc As RelationInfoCollection

		' A relation node that names the target ends the path whatever depth is left, so depth 1
		' still matches a direct relation.
		If Tools.GetAttributeOrEmpty(node, "Name").Trim().ToLower() = _
				tableName.Trim.ToLower() Then
			'Base case
			rc = New RelationInfoCollection(False)
			rc.add(NewRelationInfoFromNode(node))
			Return rc
		Else
			nodeName = Tools.GetAttributeOrEmpty(node, "Name")
			tableNode = mXmlDoc.SelectSingleNode("//Table[@Name='" & nodeName & "']")
			If searchdepth <= 1 Or mVisitedTableNames.Contains(nodeName) Then
				'Stop at the depth limit and prevent infinite loop
				Return Nothing
			End If
			mVisitedTableNames.Add(nodeName)
			' The .// step follows relation nodes nested anywhere under the intermediate Table
			' element, each with one less depth.
			childList = tableNode.SelectNodes(".//" & elementForDirection)
			For Each child In childList
				rc = GetRelationFromNode(elementForDirection, tableName, child, _
					searchdepth - 1)
				If Not rc Is Nothing Then
					' On success the table stays in the visited list; GetRelations replaces the
					' list before the next target.
					rc.Prepend(NewRelationInfoFromNode(node))
					Return rc
				End If
			Next
			' Removed when no branch succeeds, so another branch in the same pass can still route
			' through this table.
			mVisitedTableNames.Remove(nodeName)
		End If
	End Function

	Private Function NewRelationInfoFromNode(ByVal node As Xml.XmlNode) As RelationInfo
		' For a ChildTable or a ParentTable node alike, the containing element is the left side
		' with ParentKeyName columns, so each join adds the table that the node names.
		Return New RelationInfo( _
			Tools.GetAttributeOrEmpty(node.ParentNode, "Name"), _
			Tools.GetAttributeOrEmpty(node, "Name"), GetKeyNames("ParentKeyName", _
				node), GetKeyNames("ChildKeyName", node))
	End Function

	''' <summary>
	''' Each child node of the relation node gives one entry, in document order, so the
	''' ParentKeyName and ChildKeyName arrays line up by index as column pairs.
	''' </summary>
	Private Function GetKeyNames(ByVal attrName As String, ByVal node As Xml.XmlNode) As String()
		Dim names(node.ChildNodes.Count - 1) As String
		Dim index As Integer

		For index = 0 To node.ChildNodes.Count - 1
			names(index) = Tools.GetAttributeOrEmpty(node.ChildNodes(index), attrName)
		Next
		Return names
	End Function

End Class

Public Class ParameterInfoCollection
	Inherits CollectionBase
	Public Sub add(ByVal parameterInfo As ParameterInfo)
		List.Add(parameterInfo)
	End Sub

	Default Public ReadOnly Property Item(ByVal index As Integer) As ParameterInfo
		Get
			Return CType(List(index), ParameterInfo)
		End Get
	End Property
End Class

Public Class ParameterInfo
	Private mValue As Object
	Private mName As String

	Public Sub New(ByVal index As Integer, ByVal value As Object)
		' Names follow the index given, param0, param1 and so on; FilterWhere writes them with a
		' leading @.
		mName = "param" & index.ToString()
		mValue = value
	End Sub

	Public ReadOnly Property Name() As String
		Get
			Return mName
		End Get
	End Property

	Public ReadOnly Property Value() As Object
		Get
			Return mValue
		End Get
	End Property
End Class

''' <summary>
''' A parenthesized group; its list may hold further groups, forming a tree that FilterWhere and
''' FillTableList walk recursively.
''' </summary>
Public Class FilterParenFragment
	Inherits BaseFilterFragment

	Private mFilterFragments As New FilterFragmentCollecton()

	Public ReadOnly Property FilterFragments() As FilterFragmentCollecton
		Get
			Return mFilterFragments
		End Get
	End Property
End Class


''' <summary>
''' One comparison of Table.Column against Value. Value becomes a parameter, while Table and Column
''' are written into the SQL inside brackets.
''' </summary>
Public Class FilterItem
	Inherits BaseFilterFragment

	Private mConjugation As Conjugation
	Private mTable As String
	Private mColumn As String
	Private mOperator As [Operator]
	Private mValue As Object

	Public Property Conjugation() As Conjugation
		Get
			Return mConjugation
		End Get
		Set(ByVal Value As Conjugation)
			mConjugation = Value
		End Set
	End Property

	Public Property Table() As String
		Get
			Return mTable
		End Get
		Set(ByVal Value As String)
			mTable = Value
		End Set
	End Property

	Public Property Column() As String
		Get
			Return mColumn
		End Get
		Set(ByVal Value As String)
			mColumn = Value
		End Set
	End Property

	Public Property [Operator]() As [Operator]
		Get
			Return mOperator
		End Get
		Set(ByVal Value As [Operator])
			mOperator = Value
		End Set
	End Property

	Public Property Value() As Object
		Get
			Return mValue
		End Get
		Set(ByVal Value As Object)
			mValue = Value
		End Set
	End Property

End Class


Public Class FilterFragmentCollecton
	Inherits CollectionBase

	Public Sub Add(ByVal fragment As BaseFilterFragment)
		List.Add(fragment)
	End Sub

	Default Public ReadOnly Property Item(ByVal index As Integer) As BaseFilterFragment
		Get
			Return CType(List(index), BaseFilterFragment)
		End Get
	End Property

	''' <summary>
	''' Collects distinct table names in first-seen order, descending into groups; this order sets
	''' the order of the relation collections and so which duplicate joins are skipped.
	''' </summary>
	Public Sub FillTableList(ByVal arrayList As ArrayList)
		Dim fragment As BaseFilterFragment
		Dim filterItem As FilterItem

		For Each fragment In Me
			If TypeOf (fragment) Is FilterItem Then
				filterItem = CType(fragment, FilterItem)
				If Not arrayList.Contains(filterItem.Table) Then
					arrayList.Add(filterItem.Table)
				End If
				filterItem = Nothing
			Else
				CType(fragment, FilterParenFragment).FilterFragments.FillTableList(arrayList)
			End If
		Next
	End Sub

End Class


''' <summary>
''' Holds the root fragment list of the filter tree; Query names it after the main table.
''' </summary>
Public Class Filter
	Private mName As String
	Private mFilterItems As New FilterFragmentCollecton
	Private mXmlDoc As xml.XmlDocument

	Public Sub New(ByVal xmlDoc As xml.XmlDocument)
		mXmlDoc = xmlDoc
	End Sub

	Public Property Name() As String
		Get
			Return mName
		End Get
		Set(ByVal Value As String)
			mName = Value
		End Set
	End Property

	Public ReadOnly Property FilterItems() As FilterFragmentCollecton
		Get
			Return mFilterItems
		End Get
	End Property
End Class
Public Class DisplayColumnCollection
	Inherits CollectionBase
	Public Sub add(ByVal displayColumn As DisplayColumn)
		List.Add(displayColumn)
	End Sub

	Default Public ReadOnly Property Item(ByVal index As Integer) As DisplayColumn
		Get
			Return CType(List(index), DisplayColumn)
		End Get
	End Property

	''' <summary>
	''' Adds each display table once, in column order; names are compared exactly.
	''' </summary>
	Public Sub FillTableList(ByVal arrayList As ArrayList)
		Dim displayColumn As DisplayColumn

		For Each displayColumn In Me
			If Not arrayList.Contains(displayColumn.Table) Then
				arrayList.Add(displayColumn.Table)
			End If
		Next
	End Sub

End Class

Public Class DisplayColumn
	Private mColumn As String
	Private mTable As String

	Public Sub New(ByVal table As String, ByVal column As String)
		mTable = table
		mColumn = column
	End Sub

	Public Property Column() As String
		Get
			Return mColumn
		End Get
		Set(ByVal Value As String)
			mColumn = Value
		End Set
	End Property

	Public Property Table() As String
		Get
			Return mTable
		End Get
		Set(ByVal Value As String)
			mTable = Value
		End Set
	End Property
End Class

''' <summary>
''' Values start at 1, so 0, the default of an unset FilterItem.Conjugation, means no conjunction;
''' the member name is written into the SQL as is.
''' </summary>
Public Enum Conjugation
	[And] = 1
	[Or] = 2
End Enum

''' <summary>
''' Turned into SQL comparison symbols by SQLProvider.GetOperator.
''' </summary>
Public Enum [Operator]
	Equals = 1
	NotEquals = 2
	LessThan = 3
	GreaterThan = 4
	LessThanOrEqualTo = 5
	GreaterThanOrEqualTo = 6
End Enum
