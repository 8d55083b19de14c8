' Builds SQL Server T-SQL by first recording statements, tables, joins, predicates, fields,
' values, ordering and parameters as elements of an in-memory XmlDocument, then walking that tree
' to emit SQL text. Callers start a statement, either explicitly or implicitly through LastStmt,
' then add tables, fields, predicates and values; each step finds its parent by the integer id
' stored in every element's "i" attribute. ToString and ToStringBuilder render all root statements
' joined by "; " or a UNION, and wrap the text in an exec sp_executesql call when parameter
' elements exist; GetParameters copies the same parameter elements into a SqlCommand instead. The
' shared state is the document plus the last statement, table and join ids, the id and parameter
' counters and several option flags. Reset reinitialises all of them and runs lazily on the first
' access to the tree.
Imports System
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Globalization
Imports System.ComponentModel
Imports System.Linq
Imports System.Diagnostics
Imports System.Runtime.InteropServices

''' <summary>
''' This class provides an easy-to-use means of building dynamic SQL. 
''' A Property is used for the SQL Server default database to allow DEV, TEST, and LIVE
''' databases to be supported without recompiling. 
''' </summary>
<ComVisible(False), EditorBrowsable(EditorBrowsableState.Advanced), DebuggerDisplay("MelretixSqlHelper")>
Public Class MelretixSqlHelper
    Implements IDisposable


    '+++++++++++++++++++++++++ sql specific constants, enums and UDTs +++++++++++++++++++++++++

#Region "Statement constants"

    ''' <summary>
    ''' Upper bound on distinct parameter elements. Once it is reached, AddParameter stops creating
    ''' names, returns the raw value text and turns on NoAutoValueParameters for the rest of the
    ''' build.
    ''' </summary>
    Private Const MaxParameters As Integer = 2000

    ' XML node tag values associated with the different statement elements
    Private Const StatementNodeTag As String = "S"
    ''' <summary>
    ''' Element names are matched by XPath name tests in the builders, which compare whole names, so
    ''' "T" and "TS" select different elements; each tag must stay distinct.
    ''' </summary>
    Private Const TableNodeTag As String = "T"
    Private Const SecondaryTableNodeTag As String = "TS"
    Private Const JoinNodeTag As String = "J"
    Private Const PredicateNodeTag As String = "P"
    Private Const GroupNodeTag As String = "G"
    Private Const OrderNodeTag As String = "O"
    Private Const FieldNodeTag As String = "F"
    Private Const ValueNodeTag As String = "V"
    ''' <summary>
    ''' Q elements hold parameters; they are children of the root, not of a statement, so one
    ''' parameter list is shared by every statement in the document.
    ''' </summary>
    Private Const ParameterNodeTag As String = "Q"

    ' XML attribute names associated with the different statement elements
    Private Const TypeAttributeName As String = "t"
    ''' <summary>
    ''' Every element gets an "i" attribute from NextId; FindElementById and IdOf rely on it being
    ''' unique across the whole document.
    ''' </summary>
    Private Const IdAttributeName As String = "i"
    Private Const LimitAttributeName As String = "l"
    Private Const DistinctAttributeName As String = "d"
    Private Const NameAttributeName As String = "n"
    ''' <summary>
    ''' "tbl" names the table on join elements, while table elements keep their name in "n".
    ''' </summary>
    Private Const TableAttributeName As String = "tbl"
    Private Const LinkAttributeName As String = "lnk"
    Private Const ExpressionAttributeName As String = "e"
    Private Const SelectAttributeName As String = "s"
    ''' <summary>
    ''' "f" holds the column for value, order and group elements.
    ''' </summary>
    Private Const FieldAttributeName As String = "f"
    Private Const DescriptionAttributeName As String = "ds"
    Private Const ValueAttributeName As String = "v"
    Private Const HintAttributeName As String = "h"
    Private Const AliasAttributeName As String = "a"
    Private Const Text1AttributeName As String = "t1"
    Private Const Text2AttributeName As String = "t2"
    Private Const SizeAttributeName As String = "sz"
    ''' <summary>
    ''' "cf" is stored as the Boolean text "True" or "False" and read back through
    ''' CUtils.StrAsBoolean.
    ''' </summary>
    Private Const ConcatenateAttributeName As String = "cf"


#End Region
    '============================= Public types ===============================

    ''' <summary>
    ''' Flags which indicate the current SQL statement type.  This can be one of the
    ''' fully constructed types (eg. Select, Insert, Update, Delete) or could be a
    ''' partial type (eg. a select to be inserted) or unknown
    ''' </summary>
    <ComVisible(False)>
    Public Enum TypeOfStatement
        ''' <summary>
        ''' These numbers are written into the "t" attribute and read back through CUtils.StrAsInt,
        ''' and BuildInsertValues searches for child statements with t=0, so renumbering
        ''' SelectStatement would stop INSERT ... SELECT from rendering.
        ''' </summary>
        SelectStatement = 0
        InsertStatement = 1
        UpdateStatement = 2
        DeleteStatement = 3
        ''' <summary>
        ''' StatementType also returns this for a null element or for any element that is not a
        ''' statement, so type checks made on table, join or predicate elements see Unknown.
        ''' </summary>
        Unknown = 999
    End Enum

    ''' <summary>
    ''' Enumerates the type of supported SQL Joins
    ''' </summary>
    <ComVisible(False)>
    Public Enum JoinType As Integer
        ''' <summary>
        ''' Inner is stored as 0 and rendered as INNER JOIN, and Outer (1) as LEFT OUTER JOIN; any
        ''' other stored value emits no join keyword.
        ''' </summary>
        Inner
        Outer
        Unknown = 999
    End Enum


    ''' <summary>
    ''' Class variables
    ''' </summary>
    Private _sqllData As XmlDocument
    ''' <summary>
    ''' Int32.MinValue means "none yet" for these three ids, and Reset restores it. LastStmt,
    ''' LastTable and LastJoin test for this sentinel.
    ''' </summary>
    Private _lastStatementId As Integer = Int32.MinValue
    Private _lastTableId As Integer = Int32.MinValue
    Private _lastJoinId As Integer = Int32.MinValue
    ''' <summary>
    ''' Reset overwrites these initialisers and sets NoTableLocks and RowLocks to False. Because
    ''' Reset runs on the first tree access, the True values are only seen by getters read before
    ''' that.
    ''' </summary>
    Private _noTableLocks As Boolean = True
    Private _noParameters As Boolean
    Private _rowLocks As Boolean = True
    Private _buildUnion As Boolean
    Private _buildUnionAll As Boolean = True
    Private _selectsIdentity As Boolean
    Private _defaultDatabase As String = String.Empty
    ''' <summary>
    ''' Both counters start at the sentinel and become 1 in Reset. The node and parameter factories
    ''' always touch XmlRoot before reading them, which ensures Reset has already run.
    ''' </summary>
    Private _nextParam As Integer = Int32.MinValue
    Private _nextId As Integer = Int32.MinValue

    ''' <summary>
    ''' Constants
    ''' </summary>
    Private Const TraceCategory As String = "PSFSQL"

    ''' <summary>
    ''' When True, the AddValue overloads emit literals instead of parameters; AddParameter also
    ''' sets it when MaxParameters is reached.
    ''' </summary>
    Private _noAutoValueParams As Boolean

    ''' <summary>
    ''' Create a MelretixSqlHelper object on the specified default database
    ''' </summary>
    Public Sub New(defaultDatabase As String)
        ' A blank name keeps the empty default, so table names are then used exactly as given,
        ' with no database prefix.
        If Not String.IsNullOrWhiteSpace(defaultDatabase) Then
            _defaultDatabase = defaultDatabase
        End If
    End Sub

    ''' <summary>
    ''' Dispose of any XML data
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cleanup releases the XML tree. The helper stays usable afterwards, because the next tree
        ' access recreates the tree through CheckRoot and Reset, which also resets every option
        ' flag.
        Dispose(True)

        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Dispose of any XML data
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposing flag is not consulted; the same cleanup runs on either path.
        Cleanup()
    End Sub

    ''' <summary>
    ''' Lazy initialisation point: members that touch the tree, and every option setter, call this
    ''' first so the document exists with freshly reset state.
    ''' </summary>
    Private Sub CheckRoot()
        If _sqllData Is Nothing Then
            Reset()
        End If
    End Sub

    Private Sub Cleanup()
        If _sqllData Is Nothing Then
            Return
        End If

        ' RemoveAll empties the document before the reference is dropped, so a later CheckRoot
        ' sees Nothing and rebuilds everything from scratch.
        _sqllData.RemoveAll()
        _sqllData = Nothing
    End Sub

    ''' <summary>
    ''' Return XmlElement representing root element of the data tree
    ''' </summary>
    Private ReadOnly Property XmlRoot() As XmlElement
        Get
            CheckRoot()
            Return Me._sqllData.DocumentElement
        End Get
    End Property

    ''' <summary>
    ''' Return the ID of the current statement, or create the first if it doesn't exist
    ''' </summary>
    Private ReadOnly Property LastStmt() As Integer
        Get
            ' If no statement has been started, or the last public AddStatement threw after
            ' clearing the id, reading LastStmt creates a root SELECT. This lets the convenience
            ' overloads work without an explicit AddStatement.
            If _lastStatementId = Int32.MinValue Then
                Return AddStatement()
            End If

            Return _lastStatementId
        End Get
    End Property

    ''' <summary>
    ''' Return the ID of the last join
    ''' </summary>
    Private ReadOnly Property LastJoin() As Integer
        Get
            ' Join predicates need a prior AddJoin; without one this throws instead of attaching
            ' to some other element.
            If _lastJoinId = Int32.MinValue Then
                Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(MaxParameters))
            End If

            Return _lastJoinId
        End Get

    End Property

    ''' <summary>
    ''' Return the ID of the last table added
    ''' </summary>
    Private ReadOnly Property LastTable() As Integer
        Get
            ' AddJoin uses this id as the parent, so a join needs a preceding AddTable or
            ' AddSecondaryTable.
            If _lastTableId = Int32.MinValue Then
                Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(2001))
            End If

            Return _lastTableId
        End Get
    End Property

    ''' <summary>
    ''' Return an element (of specified node type) with the specified ID attribute value
    ''' </summary>
    Private Function FindElementById(ByVal id As Integer, Optional ByVal nodeType As String = "*") As XmlElement
        Return DirectCast(XmlRoot.OwnerDocument.SelectSingleNode(String.Format(CultureInfo.InvariantCulture, "//{0}[@{1}={2}]", nodeType, IdAttributeName, id)), XmlElement)
    End Function

    ''' <summary>
    ''' Return the statement type of the specified statement node, or Unknown if it is not a statement
    ''' </summary>
    Private Shared Function StatementType(ByVal statementTreeNode As XmlElement) As TypeOfStatement
        ' Returns Unknown instead of throwing, so callers can pass lookup results straight in.
        If statementTreeNode Is Nothing Then
            Return TypeOfStatement.Unknown
        End If

        If statementTreeNode.Name <> StatementNodeTag Then
            Return TypeOfStatement.Unknown
        End If

        ' Parses the numeric "t" attribute and casts it to the enum with no range check.
        Return CType(CUtils.StrAsInt(statementTreeNode.GetAttribute(TypeAttributeName)), TypeOfStatement)
    End Function

    ''' <summary>
    ''' Generate new unique id for node
    ''' </summary>
    Private ReadOnly Property NextId As Integer
        Get
            ' Post-increment: returns the current counter and then advances it, so the first node
            ' created after Reset gets id 1 and the next gets id 2.
            _nextId += 1
            Return _nextId - 1
        End Get
    End Property

    Private Shared Function IdOf(node As Xml.XmlElement) As Integer
        ' Reads the "i" attribute by its literal name, the same name as IdAttributeName.
        Return CUtils.StrAsInt(node.GetAttribute("i"))
    End Function

    ''' <summary>
    ''' Create a new node, make it a child of the indicated element, set the ID and return element
    ''' </summary>
    Private Function NewTreeNode(ByVal type As String, parent As XmlNode) As XmlElement
        Dim element As XmlElement

        ' XmlRoot is read before NextId, so Reset has set the counter to 1 before the first id is
        ' taken.
        element = XmlRoot.OwnerDocument.CreateElement(type)
        element.SetAttribute(IdAttributeName, NextId.ToString(CultureInfo.InvariantCulture))
        ' A Nothing parent leaves the element detached from the tree, so FindElementById will
        ' never find it and it is never rendered.
        If parent IsNot Nothing Then
            parent.AppendChild(element)
        End If

        Return element
    End Function

    ''' <summary>
    ''' Internal form used for root statements and for sub-selects nested under field or predicate
    ''' elements. Unlike the public overloads, it does not change _lastStatementId.
    ''' </summary>
    Private Function AddStatement(parentTreeNode As XmlNode, statementType As TypeOfStatement) As Integer
        Dim statement As XmlElement

        statement = NewTreeNode(StatementNodeTag, parentTreeNode)
        statement.SetAttribute(TypeAttributeName, CInt(statementType).ToString(CultureInfo.InvariantCulture))
        Return IdOf(statement)
    End Function

    Private Function AddJoin(parentTableId As Integer, joinType As JoinType, tableName As String, Optional ByVal tableAlias As String = Nothing) As Integer
        Dim parent As XmlElement
        Dim newNode As XmlElement

        ' The parent may be a primary (T) or secondary (TS) table; a join under any other element
        ' is rejected.
        parent = FindElementById(parentTableId)
        If parent Is Nothing Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2002), NameOf(parentTableId))
        Else
            If parent.Name <> TableNodeTag AndAlso parent.Name <> SecondaryTableNodeTag Then
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2002), NameOf(parentTableId))
            End If
        End If

        ' The alias is derived before the database prefix is added. With DefaultDatabase "db",
        ' "Orders" gets the alias "Orders" and the table becomes "db..Orders".
        If String.IsNullOrWhiteSpace(tableAlias) Then
            tableAlias = GenAlias(tableName)
        End If

        If Not String.IsNullOrWhiteSpace(DefaultDatabase) Then
            ' Any name containing a dot is treated as already qualified, so "dbo.Orders" is left
            ' unchanged.
            If Not tableName.Contains("."c) Then
                tableName = String.Format(CultureInfo.InvariantCulture, "{0}..{1}", DefaultDatabase, tableName)
            End If
        End If

        newNode = NewTreeNode(JoinNodeTag, parent)
        newNode.SetAttribute(TypeAttributeName, CInt(joinType).ToString(CultureInfo.InvariantCulture))
        newNode.SetAttribute(TableAttributeName, tableName)
        newNode.SetAttribute(AliasAttributeName, tableAlias)
        ' Default read hint; the public AddJoin replaces it with NOLOCK when NoTableLocks is set.
        newNode.SetAttribute(HintAttributeName, "READCOMMITTED")

        Return IdOf(newNode)
    End Function

    ''' <summary>
    ''' Examples: "Orders" gives "Orders", while "db..Orders" and "dbo.Orders" both give "Orders"; a
    ''' trailing dot gives an empty alias.
    ''' </summary>
    Private Shared Function GenAlias(ByVal tableName As String) As String
        Dim dotIndex As Integer

        dotIndex = tableName.LastIndexOf("."c)
        If dotIndex < 0 Then
            Return tableName
        Else
            Return tableName.Substring(dotIndex + 1)
        End If
    End Function

    Private Function AddTable(ByVal statementId As Integer, ByVal tableName As String, ByVal tableAlias As String, ByVal isSecondary As Boolean) As Integer
        Dim parent As XmlElement
        Dim newNode As XmlElement
        Dim stmtType As TypeOfStatement

        ' Tables can only be attached to statement elements.
        parent = FindElementById(statementId, StatementNodeTag)
        If parent Is Nothing Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2003), NameOf(statementId))
        End If

        stmtType = StatementType(parent)
        ' Secondary tables become INTO targets on SELECT and FROM sources on UPDATE, so the other
        ' statement types reject them.
        If isSecondary AndAlso (stmtType <> TypeOfStatement.UpdateStatement AndAlso stmtType <> TypeOfStatement.SelectStatement) Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2004), NameOf(statementId))
        End If

        ' Only SELECT keeps an alias; INSERT, UPDATE and DELETE tables always get an empty alias,
        ' and BuildTableList also suppresses aliases for UPDATE.
        If stmtType = TypeOfStatement.SelectStatement Then
            If String.IsNullOrWhiteSpace(tableAlias) Then
                tableAlias = GenAlias(tableName)
            End If
        Else
            tableAlias = String.Empty
        End If

        If isSecondary Then
            newNode = NewTreeNode(SecondaryTableNodeTag, parent)
        Else
            newNode = NewTreeNode(TableNodeTag, parent)
        End If

        If Not String.IsNullOrWhiteSpace(DefaultDatabase) Then
            If Not tableName.Contains("."c) Then
                tableName = String.Format(CultureInfo.InvariantCulture, "{0}..{1}", DefaultDatabase, tableName)
            End If
        End If
        newNode.SetAttribute(NameAttributeName, tableName)

        newNode.SetAttribute(AliasAttributeName, tableAlias)
        ' Primary SELECT tables default to READCOMMITTED and data-changing statements default to
        ' ROWLOCK; secondary SELECT tables get no hint here. The public AddTable overloads may
        ' overwrite this hint afterwards.
        If Not isSecondary AndAlso stmtType = TypeOfStatement.SelectStatement Then
            newNode.SetAttribute(HintAttributeName, "READCOMMITTED")
        End If
        If stmtType = TypeOfStatement.UpdateStatement OrElse stmtType = TypeOfStatement.InsertStatement OrElse stmtType = TypeOfStatement.DeleteStatement Then
            newNode.SetAttribute(HintAttributeName, "ROWLOCK")
        End If

        Return IdOf(newNode)
    End Function

    ''' <summary>
    ''' Build a string list of fields to be returned 
    ''' </summary>
    Private Function BuildFieldList(ByVal statementTreeNode As XmlNode, ByVal isInsert As Boolean) As String
        Dim sb As New StringBuilder(128)
        Dim nav As IEnumerator(Of String)
        Dim nae As IEnumerator
        Dim lo As XmlElement

        ' For INSERT, the column list comes from the "f" attribute of the value elements in
        ' document order, giving for example " ([A],[B])"; blank field names are skipped.
        If isInsert Then
            ' Get the field list from the values supplied
            nav = (From n As XmlElement In statementTreeNode.SelectNodes(ValueNodeTag) Select fieldTreeNode = n.GetAttribute(FieldAttributeName) Where Not String.IsNullOrWhiteSpace(fieldTreeNode)).GetEnumerator
            While (nav.MoveNext())
                If sb.Length > 0 Then
                    sb.Append(","c)
                End If
                sb.Append(nav.Current)
            End While

            ' Returning here means field elements are ignored as soon as any value column exists;
            ' they supply INSERT columns only when no value names are present.
            If (sb.Length > 0) Then
                sb.Insert(0, " (")
                sb.Append(")"c)
                Return sb.ToString
            End If
        End If


        ' Field elements give " a,b" for SELECT (or " a + b" when the later field has concatenate
        ' set) and " (a,b)" for INSERT.
        nae = statementTreeNode.SelectNodes(FieldNodeTag).GetEnumerator
        While nae.MoveNext()
            lo = DirectCast(nae.Current, XmlElement)

            If sb.Length = 0 Then
                If isInsert Then
                    sb.Append(" (")
                Else
                    sb.Append(" "c)
                End If
            Else
                ' The concatenate flag is read from the field being appended, so it joins that
                ' field to the one before it; INSERT ignores it.
                If Not isInsert AndAlso CUtils.StrAsBoolean(lo.GetAttribute(ConcatenateAttributeName)) Then
                    sb.Append(" + ")
                Else
                    sb.Append(","c)
                End If
            End If

            Dim selectNode As XmlElement

            ' A field created by AddSelectedField holds a nested statement and renders as
            ' prefix(SELECT ...)suffix instead of its "NULL" expression.
            selectNode = DirectCast(lo.SelectSingleNode(StatementNodeTag), XmlElement)

            If Not selectNode Is Nothing Then
                sb.Append(lo.GetAttribute(Text1AttributeName))
                sb.Append("("c)
                BuildQuery(selectNode, sb)
                sb.Append(")"c)
                sb.Append(lo.GetAttribute(Text2AttributeName))
            Else
                sb.Append(lo.GetAttribute(ExpressionAttributeName))
            End If
        End While

        ' Must be insert statement
        If (isInsert AndAlso sb.Length > 0) Then
            ' Closes the parenthesis opened with " (" before the first INSERT field.
            sb.Append(")"c)
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Emits " GROUP BY " or " ORDER BY " followed by comma-separated fields, adding " DESC" to
    ''' each field whose "ds" flag is true. For example, Name and Date (descending) give " ORDER BY
    ''' Name,Date DESC"; with no elements the result is an empty string.
    ''' </summary>
    Private Shared Function BuildOrder(ByVal statementTreeNode As XmlNode, ByVal isGroup As Boolean) As String
        Dim queryBuffer As New StringBuilder(128)
        Dim nodeItem As XmlElement
        Dim nodeTag As String

        If isGroup Then
            nodeTag = GroupNodeTag
        Else
            nodeTag = OrderNodeTag
        End If


        For Each nodeItem In statementTreeNode.SelectNodes(nodeTag)
            If queryBuffer.Length = 0 Then
                If isGroup Then
                    queryBuffer.Append(" GROUP BY ")
                Else
                    queryBuffer.Append(" ORDER BY ")
                End If
            Else
                queryBuffer.Append(","c)
            End If
            queryBuffer.Append(nodeItem.GetAttribute(FieldAttributeName))
            If CUtils.StrAsBoolean(nodeItem.GetAttribute(DescriptionAttributeName)) Then
                queryBuffer.Append(" DESC")
            End If
        Next

        Return queryBuffer.ToString
    End Function

    ''' <summary>
    ''' Predicates are built into a separate buffer first, so " WHERE " is written only if at least
    ''' one predicate produced text.
    ''' </summary>
    Private Sub BuildWhere(ByVal statementTreeNode As XmlNode, ByVal queryBuffer As StringBuilder)
        Dim predicateBuffer As New StringBuilder(512)

        MakePredicate(statementTreeNode, predicateBuffer)
        If predicateBuffer.Length <> 0 Then
            queryBuffer.Append(" WHERE ")
            queryBuffer.Append(predicateBuffer)
        End If
    End Sub

    ''' <summary>
    ''' Writes the predicate children of parentTreeNode in order. The link (AND/OR) goes before
    ''' every predicate except the first, which is detected by the buffer not yet having grown past
    ''' initialBufferLength, so the first link is dropped. Example: children a=1 (AND) and b=2 (OR)
    ''' give "a=1 OR b=2".
    ''' </summary>
    Private Sub MakePredicate(parentTreeNode As XmlNode, queryBuffer As StringBuilder, initialBufferLength As Integer)

        Dim sqlPredicate As New StringBuilder(1024)
        Dim nodeChildren As XmlNodeList
        Dim nodeItem As XmlElement
        Dim noData As Boolean

        nodeChildren = parentTreeNode.SelectNodes(PredicateNodeTag)

        For Each nodeItem In nodeChildren
            ' "PH" marks a placeholder predicate that adds no expression of its own, only its link
            ' and any nested children.
            noData = (nodeItem.GetAttribute(ExpressionAttributeName) = "PH")

            If queryBuffer.Length > initialBufferLength Then
                queryBuffer.Append(" "c)
                queryBuffer.Append(nodeItem.GetAttribute(LinkAttributeName))
                queryBuffer.Append(" "c)
            End If

            If Not noData Then
                ' sqlPredicate is reused for every child, so it must be cleared each time.
                sqlPredicate.Length = 0
                sqlPredicate.Append(nodeItem.GetAttribute(ExpressionAttributeName))
                ' Sub-select predicates render as the expression followed by the parenthesised
                ' nested SELECT, for example "EXISTS(SELECT * FROM ...)"; no space is put between
                ' them.
                If CUtils.StrAsBoolean(nodeItem.GetAttribute(SelectAttributeName)) Then
                    sqlPredicate.Append("(")
                    BuildQuery(DirectCast(nodeItem.SelectSingleNode(StatementNodeTag), XmlElement), sqlPredicate)
                    sqlPredicate.Append(")")
                End If
            Else
                sqlPredicate.Length = 0
            End If

            ' A predicate with nested predicates renders its own expression followed by its
            ' children, all inside parentheses. The recursive call uses an initial length of 0, so
            ' the first child gets its link only when the parent's own expression is non-empty.
            ' For example, a placeholder with children x=1 and y=2 linked by OR yields "(x=1 OR
            ' y=2)".
            If nodeItem.SelectSingleNode(PredicateNodeTag) Is Nothing Then
                queryBuffer.Append(sqlPredicate)
            Else
                queryBuffer.Append("(")
                MakePredicate(nodeItem, sqlPredicate, 0)
                queryBuffer.Append(sqlPredicate)
                queryBuffer.Append(")")
            End If

        Next
    End Sub

    ''' <summary>
    ''' Convenience form: the buffer's current length becomes the baseline, so text already in it,
    ''' such as "ON (" from BuildJoins, is not counted as an earlier predicate.
    ''' </summary>
    Private Sub MakePredicate(parentTreeNode As XmlNode, queryBuffer As StringBuilder)
        MakePredicate(parentTreeNode, queryBuffer, queryBuffer.Length)
    End Sub

    ''' <summary>
    ''' On a SELECT, a secondary table becomes an INTO target. Only the first one is used, and its
    ''' alias and hint are not written.
    ''' </summary>
    Private Shared Function BuildInto(statementTreeNode As XmlNode) As String
        Dim nodeItem As XmlElement
        nodeItem = DirectCast(statementTreeNode.SelectSingleNode(SecondaryTableNodeTag), XmlElement)
        If nodeItem Is Nothing Then
            Return String.Empty
        End If
        Return String.Join(String.Empty, " INTO ", nodeItem.GetAttribute(NameAttributeName))
    End Function

    ''' <summary>
    ''' Writes the tables of the given element type as " prefix name alias WITH (hint)", separated
    ''' by commas and each followed by its joins. The prefix (FROM, INTO or empty) is written only
    ''' before the first table, and nothing is written when no table matches. Example: " FROM
    ''' db..Orders Orders WITH (NOLOCK),db..Lines Lines".
    ''' </summary>
    Private Sub BuildTableList(statementTreeNode As XmlElement, prefix As String, tableType As String, queryBuffer As StringBuilder)
        Dim nodeChildren As XmlNodeList
        Dim nodeItem As XmlElement
        Dim baseLength As Integer

        baseLength = queryBuffer.Length

        nodeChildren = statementTreeNode.SelectNodes(tableType)

        For Each nodeItem In nodeChildren
            If queryBuffer.Length > baseLength Then
                queryBuffer.Append(",")
            Else
                queryBuffer.Append(" ")
                If Not String.IsNullOrWhiteSpace(prefix) Then
                    queryBuffer.Append(prefix)
                    queryBuffer.Append(" ")
                End If
            End If

            ' Table Name
            queryBuffer.Append(nodeItem.GetAttribute(NameAttributeName))

            ' Table Alias (if not NULL)
            Dim tableAlias As String

            tableAlias = nodeItem.GetAttribute(AliasAttributeName)
            ' Aliases are left out for UPDATE, whose table list comes straight after the UPDATE
            ' keyword.
            If Not String.IsNullOrWhiteSpace(tableAlias) AndAlso
                    StatementType(statementTreeNode) <> TypeOfStatement.UpdateStatement Then
                queryBuffer.Append(" "c)
                queryBuffer.Append(tableAlias)
            End If

            ' Hint (if not null)
            tableAlias = nodeItem.GetAttribute(HintAttributeName)
            If Not String.IsNullOrWhiteSpace(tableAlias) Then
                queryBuffer.Append(" WITH (")
                queryBuffer.Append(tableAlias)
                queryBuffer.Append(")")
            End If

            ' Add on any child table joins
            BuildJoins(nodeItem, queryBuffer)
        Next
    End Sub

    ''' <summary>
    ''' Each join renders as " INNER JOIN table alias WITH (hint) ON (predicates)", for example "
    ''' LEFT OUTER JOIN db..Lines Lines WITH (NOLOCK) ON (Lines.ID=Orders.ID)". A join without
    ''' predicates still gets an empty "ON ()".
    ''' </summary>
    Private Sub BuildJoins(ByVal tableTreeNode As XmlNode, ByVal queryBuffer As StringBuilder)
        Dim nodeChildren As XmlNodeList
        Dim nodeItem As XmlElement

        nodeChildren = tableTreeNode.SelectNodes(JoinNodeTag)

        For Each nodeItem In nodeChildren
            Dim joinType As JoinType
            Dim tableAlias As String
            Dim tableHint As String

            joinType = CType(CUtils.StrAsInt(nodeItem.GetAttribute(TypeAttributeName)), JoinType)
            tableAlias = nodeItem.GetAttribute(AliasAttributeName)
            tableHint = nodeItem.GetAttribute(HintAttributeName)

            queryBuffer.Append(" "c)
            Select Case joinType
                Case JoinType.Inner
                    queryBuffer.Append("INNER JOIN")
                Case JoinType.Outer
                    queryBuffer.Append("LEFT OUTER JOIN")
            End Select

            queryBuffer.Append(" "c)
            queryBuffer.Append(nodeItem.GetAttribute(TableAttributeName))
            queryBuffer.Append(" "c)

            If Not String.IsNullOrWhiteSpace(tableAlias) Then
                queryBuffer.Append(tableAlias)
                queryBuffer.Append(" ")
            End If
            If Not String.IsNullOrWhiteSpace(tableHint) Then
                queryBuffer.Append("WITH (")
                queryBuffer.Append(tableHint)
                queryBuffer.Append(") ")
            End If
            queryBuffer.Append("ON (")

            ' Join predicates are children of the join element, added through AddJoinPredicate or
            ' through AddPredicate with the join id.
            MakePredicate(nodeItem, queryBuffer)

            queryBuffer.Append(")")
        Next

    End Sub

    ''' <summary>
    ''' Returns either one or more nested SELECT statements (INSERT ... SELECT) joined by " UNION ",
    ''' or a " VALUES(...)" list built from the value elements in document order. BuildFieldList
    ''' reads the same elements in the same order, so columns and values line up.
    ''' </summary>
    Private Function BuildInsertValues(statementTreeNode As XmlNode) As String
        Dim queryBuffer As StringBuilder
        Dim nodeChildren As XmlNodeList
        Dim nodeItem As XmlElement
        Dim predXPath As String

        queryBuffer = New StringBuilder(128)

        ' The XPath "S[@t=0]" matches direct child SELECT statements created by AddStatement with
        ' a parentId; 0 is the numeric value of SelectStatement.
        predXPath = String.Format(CultureInfo.InvariantCulture, "{0}[@{1}={2}]", StatementNodeTag, TypeAttributeName, 0)
        nodeChildren = statementTreeNode.SelectNodes(predXPath)

        If nodeChildren.Count > 0 Then
            For Each nodeItem In nodeChildren

                If queryBuffer.Length > 0 Then
                    queryBuffer.Append(" UNION ")
                Else
                    queryBuffer.Append(" "c)
                End If
                BuildQuery(nodeItem, queryBuffer)
            Next
        Else
            For Each nodeItem In statementTreeNode.SelectNodes(ValueNodeTag)

                If queryBuffer.Length > 0 Then
                    queryBuffer.Append(","c)
                Else
                    queryBuffer.Append(" VALUES(")
                End If
                queryBuffer.Append(nodeItem.GetAttribute(ValueAttributeName))
            Next
            ' With no value elements, the VALUES clause is left out entirely.
            If queryBuffer.Length > 0 Then
                queryBuffer.Append(")")
            End If
        End If

        Return queryBuffer.ToString

    End Function

    Private Function BuildUpdateValues(ByVal statementTreeNode As XmlElement) As String
        Dim nodeChildren As XmlNodeList
        Dim nodeItem As XmlElement
        Dim queryBuffer As StringBuilder

        queryBuffer = New StringBuilder(128)

        nodeChildren = statementTreeNode.SelectNodes(ValueNodeTag)

        For Each nodeItem In nodeChildren

            If queryBuffer.Length > 0 Then
                queryBuffer.Append(","c)
            Else
                queryBuffer.Append(" SET ")
            End If
            queryBuffer.Append(nodeItem.GetAttribute(FieldAttributeName))
            queryBuffer.Append("=")
            queryBuffer.Append(nodeItem.GetAttribute(ValueAttributeName))
        Next

        If statementTreeNode.SelectSingleNode(SecondaryTableNodeTag) IsNot Nothing Then
            BuildTableList(statementTreeNode, "FROM", SecondaryTableNodeTag, queryBuffer)
        End If

        Return queryBuffer.ToString
    End Function

    ''' <summary>
    ''' Append the SQL of the specified statement node to the query buffer
    ''' </summary>
    ''' <param name="statementTreeNode">Statement node to build</param>
    ''' <param name="query">Buffer to append the SQL to</param>
    Private Sub BuildQuery(ByVal statementTreeNode As XmlElement, ByVal query As StringBuilder)
        ' Dispatches on statement type. The clause order written in each branch is the order SQL
        ' Server expects, so a new clause must go in at the matching point.
        Dim stmtType As TypeOfStatement

        stmtType = StatementType(statementTreeNode)
        Select Case stmtType
            Case TypeOfStatement.SelectStatement
                Dim i As Integer
                Dim fieldList As String

                query.Append("SELECT")
                ' The "l" attribute is set only by SetLimit, and TOP is emitted only for values
                ' above 0.
                i = CUtils.StrAsInt(statementTreeNode.GetAttribute(LimitAttributeName))
                ' DISTINCT is skipped when the limit is exactly 1, since a single returned row
                ' cannot contain duplicates.
                If CUtils.StrAsBoolean(statementTreeNode.GetAttribute(DistinctAttributeName)) AndAlso i <> 1 Then
                    query.Append(" DISTINCT")
                End If

                If i > 0 Then
                    query.Append(" TOP ")
                    query.Append(i)
                End If

                fieldList = BuildFieldList(statementTreeNode, False)
                ' A SELECT with no fields still yields valid syntax, as "SELECT NULL ...".
                If String.IsNullOrWhiteSpace(fieldList) Then
                    fieldList = " NULL"
                End If
                query.Append(fieldList)

                query.Append(BuildInto(statementTreeNode))
                BuildTableList(statementTreeNode, "FROM", TableNodeTag, query)
                BuildWhere(statementTreeNode, query)
                ' GROUP BY is appended before ORDER BY, following SQL clause order.
                query.Append(BuildOrder(statementTreeNode, True))
                query.Append(BuildOrder(statementTreeNode, False))

                Dim hint As String

                ' A hint set on the statement element through SetHint becomes a query-level "
                ' OPTION (...)".
                hint = statementTreeNode.GetAttribute(HintAttributeName)
                If Not String.IsNullOrWhiteSpace(hint) Then
                    query.Append(" OPTION (")
                    query.Append(hint)
                    query.Append(")")
                End If

            ' Renders INSERT INTO table (columns) followed by either VALUES(...) or one or more
            ' nested SELECTs.
            Case TypeOfStatement.InsertStatement
                query.Append("INSERT")
                BuildTableList(statementTreeNode, "INTO", TableNodeTag, query)
                query.Append(BuildFieldList(statementTreeNode, True))
                query.Append(BuildInsertValues(statementTreeNode))

            Case TypeOfStatement.UpdateStatement
                Dim setClause As String

                setClause = BuildUpdateValues(statementTreeNode)
                ' An UPDATE with no SET text produces nothing, so the multi-statement builder
                ' skips it as an empty statement.
                If Not String.IsNullOrWhiteSpace(setClause) Then
                    query.Append("UPDATE")
                    BuildTableList(statementTreeNode, String.Empty, TableNodeTag, query)
                    query.Append(setClause)
                    BuildWhere(statementTreeNode, query)
                End If

            Case TypeOfStatement.DeleteStatement
                Dim i As Integer

                query.Append("DELETE")
                ' DELETE uses the parenthesised TOP(n) form, unlike SELECT's "TOP n".
                i = CUtils.StrAsInt(statementTreeNode.GetAttribute(LimitAttributeName))
                If i > 0 Then
                    query.Append(" TOP(")
                    query.Append(i)
                    query.Append(")")
                End If
                BuildTableList(statementTreeNode, "FROM", TableNodeTag, query)
                BuildWhere(statementTreeNode, query)

            ' Unknown types append nothing, and the caller treats an empty result as no statement.
            Case Else
                ' Do nothing!!

        End Select

    End Sub

    ''' <summary>
    ''' Create a named and parameterized value element in tree. Return parameter name.
    ''' </summary>
    Private Function AddParameter(type As String, size As String, value As String) As String
        ' Central parameter factory: returns a name such as "@P1" and records a Q element with the
        ' name, SQL type, value text and size. With NoParameters it returns the value text itself,
        ' so the value is inlined.
        Dim q As XmlElement
        Dim paramName As String
        Dim paramNodes As XmlNodeList

        If NoParameters Then
            Return value
        End If

        ' Parameters are de-duplicated by type and value text, so adding the integer 5 twice
        ' returns the same "@P1" both times. The later size overwrites the stored one.
        paramNodes = XmlRoot.SelectNodes(ParameterNodeTag)
        ' Search for existing parameter with same type and value
        For Each q In paramNodes.Cast(Of XmlElement)().Where(Function(tnParamF1) tnParamF1.GetAttribute(TypeAttributeName) = type AndAlso tnParamF1.GetAttribute(ValueAttributeName) = value)
            q.SetAttribute(SizeAttributeName, size)
            Return q.GetAttribute(NameAttributeName)
        Next

        ' Once MaxParameters elements exist, the value is inlined and every later AddValue call
        ' switches to literals as well.
        If paramNodes.Count >= MaxParameters Then ' Cannot create new name
            _noAutoValueParams = True
            Return value
        End If

        paramName = NewParameterName()
        q = NewTreeNode(ParameterNodeTag, XmlRoot)
        q.SetAttribute(NameAttributeName, paramName)
        q.SetAttribute(TypeAttributeName, type)
        q.SetAttribute(ValueAttributeName, value)
        q.SetAttribute(SizeAttributeName, size)

        Return paramName

    End Function

    Private Function NewParameterName() As String
        Try
            Return String.Format(CultureInfo.InvariantCulture, "@P{0:X}", _nextParam)
        Finally
            _nextParam += 1
        End Try
    End Function

    '================================= public properties =================================

    ''' <summary>
    ''' Initialize XML data - create new if doesn't exist
    ''' </summary>
    Public Sub Reset()
        ' An existing document is reused; LoadXml replaces its contents with a single empty SQL
        ' root element.
        If _sqllData Is Nothing Then
            _sqllData = New XmlDocument
        End If

        _sqllData.LoadXml("<SQL />")

        ' All ids, flags and counters go back to their start values. NoTableLocks and RowLocks
        ' become False here, even though their field initialisers are True.
        _lastStatementId = Int32.MinValue
        _lastJoinId = Int32.MinValue
        _lastTableId = Int32.MinValue
        _noTableLocks = False
        _noParameters = False
        _rowLocks = False
        _buildUnion = False
        _buildUnionAll = True
        _noAutoValueParams = False
        _selectsIdentity = False
        _nextParam = 1
        _nextId = 1

    End Sub

    ''' <summary>
    ''' Read when tables and joins are added, so a change affects only tables and joins added
    ''' afterwards.
    ''' </summary>
    Public Property DefaultDatabase() As String
        Get
            Return Me._defaultDatabase
        End Get
        Set(value As String)
            CheckRoot()
            _defaultDatabase = value
        End Set
    End Property

    ''' <summary>
    ''' When True, tables added to SELECT statements and all joins get a NOLOCK hint instead of
    ''' READCOMMITTED.
    ''' </summary>
    Public Property NoTableLocks() As Boolean
        Get
            Return Me._noTableLocks
        End Get
        Set(value As Boolean)
            ' CheckRoot runs before the assignment: if the tree did not exist yet, Reset runs now
            ' rather than later, when it would overwrite the value just set.
            CheckRoot()
            _noTableLocks = value
        End Set

    End Property

    ''' <summary>
    ''' Get/Set feature to enable/disable automatic creation of parameter values
    ''' </summary>
    Public Property NoAutoValueParameters() As Boolean
        Get
            Return Me._noAutoValueParams
        End Get
        Set(ByVal value As Boolean)
            CheckRoot()
            Me._noAutoValueParams = value
        End Set
    End Property


    ''' <summary>
    ''' When True, every AddParameter overload returns literal SQL text and no parameter elements
    ''' are created; BuildQuery then skips the sp_executesql wrapper.
    ''' </summary>
    Public Property NoParameters() As Boolean
        Get
            Return Me._noParameters
        End Get
        Set(ByVal value As Boolean)
            CheckRoot()
            _noParameters = value
        End Set
    End Property

    ''' <summary>
    ''' When True, each table added through AddTable or AddSecondaryTable gets ROWLOCK, replacing a
    ''' NOLOCK set just before it; joins are not affected.
    ''' </summary>
    Public Property RowLocks() As Boolean
        Get
            Return Me._rowLocks
        End Get
        Set(ByVal value As Boolean)
            CheckRoot()
            _rowLocks = value
        End Set
    End Property

    ''' <summary>
    ''' When True, root statements are joined by UNION or UNION ALL instead of "; ".
    ''' </summary>
    Public Property BuildUnion() As Boolean
        Get
            Return Me._buildUnion
        End Get
        Set(ByVal value As Boolean)
            CheckRoot()
            _buildUnion = value
        End Set
    End Property

    ''' <summary>
    ''' Setting True also turns BuildUnion on; setting False only chooses plain UNION and leaves
    ''' BuildUnion unchanged.
    ''' </summary>
    Public Property UnionAll() As Boolean
        Get
            Return Me._buildUnionAll
        End Get
        Set(ByVal value As Boolean)
            CheckRoot()
            _buildUnionAll = value
            If _buildUnionAll Then
                _buildUnion = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set only by SelectIdentity and cleared by Reset.
    ''' </summary>
    Public ReadOnly Property IsIdentitySelected() As Boolean
        Get
            Return _selectsIdentity
        End Get
    End Property

    ''' <summary>
    ''' Returns False whenever NoParameters is set, even if parameter elements were created before
    ''' it was turned on.
    ''' </summary>
    Public ReadOnly Property HasParameters() As Boolean
        Get
            If NoParameters Then
                Return False
            End If
            Return Me.XmlRoot.SelectNodes(ParameterNodeTag).Count >= 1
        End Get
    End Property

    ''' <summary>
    ''' Get the XML parameter elements from the MELRETIX internal parameter store.
    ''' Used to compile a standard SqlCommand instance
    ''' </summary>
    Public Sub GetParameters(ByVal command As SqlCommand)
        ' A null command is ignored rather than rejected.
        If command Is Nothing Then
            Exit Sub
        End If

        ' Each parameter element becomes a typed SqlParameter with the same name used in the SQL
        ' text, and its value is parsed back from the stored string form.
        For Each element As XmlElement In XmlRoot.SelectNodes(ParameterNodeTag)
            Dim paramId As String
            Dim paramValue As String
            Dim paramType As String
            Dim sz As Integer

            paramId = element.GetAttribute(NameAttributeName)
            paramValue = element.GetAttribute(ValueAttributeName)
            paramType = element.GetAttribute(TypeAttributeName)

            Select Case paramType
                Case "bit"
                    ' For bit and int, the stored text is parsed with CUtils.StrAsInt.
                    command.Parameters.Add(paramId, SqlDbType.Bit).Value = CUtils.StrAsInt(paramValue)
                Case "int"
                    command.Parameters.Add(paramId, SqlDbType.Int).Value = CUtils.StrAsInt(paramValue)
                Case "decimal"
                    ' Precision 28 and scale 6 match the "28,6" size recorded by the decimal
                    ' AddParameter overload.
                    command.Parameters.Add(paramId, SqlDbType.Decimal)
                    command.Parameters(paramId).Precision = CType(28, Byte)
                    command.Parameters(paramId).Scale = CType(6, Byte)
                    command.Parameters(paramId).Value = CUtils.StrAsDec(paramValue, 0D)

                Case "varchar"
                    ' The size is the length of the stored text, which for strings is the form
                    ' produced by CUtils.QuoteForSQL, with a minimum of 1; the value itself passes
                    ' through CUtils.UnquoteForSQL.
                    sz = paramValue.Length
                    If sz < 1 Then
                        sz = 1
                    End If
                    command.Parameters.Add(paramId, SqlDbType.VarChar, sz).Value = CUtils.UnquoteForSQL(paramValue)

                Case "nvarchar"
                    sz = paramValue.Length
                    If sz < 1 Then
                        sz = 1
                    End If
                    command.Parameters.Add(paramId, SqlDbType.NVarChar, sz).Value = CUtils.UnquoteForSQL(paramValue)

                Case "datetime"
                    command.Parameters.Add(paramId, SqlDbType.DateTime).Value = CUtils.StrAsDate(paramValue)

                Case "time"
                    command.Parameters.Add(paramId, SqlDbType.Time).Value = CUtils.StrAsTime(paramValue)

                Case "guid"
                    ' Guid.Parse throws on malformed text.
                    command.Parameters.Add(paramId, SqlDbType.UniqueIdentifier).Value = Guid.Parse(paramValue)

                ' Any other type string adds no SqlParameter.
                Case Else
                    ' Should never happen - SQL data is already validated

            End Select


        Next

        ' Writes one T-SQL declare line to the trace output for each parameter in the command,
        ' including parameters added before this call. Char and VarChar lines end with "-- ?", and
        ' DateTime values are formatted through CUtils.SQLDate.
        For Each p As SqlParameter In command.Parameters
            Select Case p.SqlDbType
                Case SqlDbType.Char, SqlDbType.VarChar
                    Trace.WriteLine(String.Format("declare {0} {1}({2}) = {3} -- ?", p.ParameterName, p.SqlDbType, p.Size, CUtils.QuoteForSQL(p.Value.ToString())))
                Case SqlDbType.NChar, SqlDbType.NVarChar
                    Trace.WriteLine(String.Format("declare {0} {1}({2}) = {3}", p.ParameterName, p.SqlDbType, p.Size, CUtils.QuoteForSQL(p.Value.ToString())))
                Case SqlDbType.DateTime, SqlDbType.Date, SqlDbType.DateTime2
                    Trace.WriteLine(String.Format("declare {0} {1} = {2}", p.ParameterName, p.SqlDbType, CUtils.SQLDate(CDate(p.Value))))
                Case SqlDbType.UniqueIdentifier
                    Trace.WriteLine(String.Format("declare {0} {1}({2}) = '{3}'", p.ParameterName, p.SqlDbType, p.Size, p.Value))
                Case Else
                    Trace.WriteLine(String.Format("declare {0} {1} = {2}", p.ParameterName, p.SqlDbType, p.Value))
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Start building an SQL statement tree element; if parentId is zero this is a root element
    ''' </summary>
    ''' <param name="parentId"></param>
    ''' <param name="type"></param>
    ''' <returns> Returns the ID of the new statement </returns>
    Public Function AddStatement(parentId As Integer, type As TypeOfStatement) As Integer
        Dim newStmt As XmlElement

        ' The id is cleared before validation, so if an exception follows, the next read of
        ' LastStmt creates a fresh root SELECT instead of reusing the previous statement.
        _lastStatementId = Int32.MinValue

        ' A positive parentId nests a SELECT under an INSERT, giving INSERT ... SELECT. Only
        ' SELECT may be nested, and only under an INSERT statement element.
        If parentId > 0 AndAlso type <> TypeOfStatement.SelectStatement Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2005), NameOf(type))
        End If

        newStmt = Nothing
        If parentId > 0 Then
            newStmt = FindElementById(parentId)
            If newStmt Is Nothing Then
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2006), NameOf(parentId))
            End If

            If newStmt.Name <> StatementNodeTag OrElse StatementType(newStmt) <> TypeOfStatement.InsertStatement Then
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2007), NameOf(parentId))
            End If
        End If

        ' A parentId of 0 or less attaches the statement to the root, where the multi-statement
        ' builder renders it.
        If newStmt Is Nothing Then
            newStmt = XmlRoot
        End If

        _lastStatementId = AddStatement(newStmt, type)
        Return _lastStatementId
    End Function

    ''' <summary>
    ''' Start building a root SQL statement tree element with the specified type
    ''' </summary>
    ''' <returns> Returns the ID of the new statement </returns>
    Public Function AddStatement(type As TypeOfStatement) As Integer
        Return AddStatement(0, type)
    End Function

    ''' <summary>
    ''' A call with no arguments starts a new root SELECT and makes it current.
    ''' </summary>
    Public Function AddStatement() As Integer
        Return AddStatement(0, TypeOfStatement.SelectStatement)
    End Function

    ''' <summary>
    ''' Starts a root SELECT with an optional TOP, one table and its fields. NoTableLocks is
    ''' switched on for the whole helper, so later tables and joins also get NOLOCK until it is
    ''' turned off or Reset runs.
    ''' </summary>
    Public Function AddBasicSelectStatement(ByVal tableName As String, ByVal tableAlias As String, ByVal limit As Integer, ByVal ParamArray field() As String) As Integer
        Dim statementId As Integer
        statementId = AddStatement(0, TypeOfStatement.SelectStatement)
        NoTableLocks = True
        ' A limit of 0 or less leaves the statement without TOP.
        If limit > 0 Then
            SetLimit(limit)
        End If
        AddTable(tableName, tableAlias)
        AddField(field)
        Return statementId
    End Function
    Public Function AddBasicSelectStatement(ByVal tableName As String, ByVal limit As Integer, ByVal ParamArray field() As String) As Integer
        Return AddBasicSelectStatement(tableName, Nothing, limit, field)
    End Function
    ''' <summary>
    ''' Each AddBasic statement helper starts a new root statement and makes it current, so later
    ''' convenience calls such as AddValue or AddStatementPredicate target it.
    ''' </summary>
    Public Sub AddBasicDeleteStatement(ByVal tableName As String, ByVal predicate As String)
        AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
        AddTable(tableName)
        ' AddStatementPredicate stores a blank predicate as the text "???" instead of raising an
        ' error.
        AddStatementPredicate(predicate)
    End Sub
    Public Sub AddBasicDeleteStatement(ByVal tableName As String)
        AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
        AddTable(tableName)
    End Sub
    Public Sub AddBasicUpdateStatement(ByVal tableName As String)
        AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
        AddTable(tableName)
    End Sub
    Public Sub AddBasicUpdateStatement(ByVal tableName As String, ByVal predicate As String)
        AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
        AddTable(tableName)
        AddStatementPredicate(predicate)
    End Sub
    Public Sub AddBasicInsertStatement(ByVal tableName As String)
        AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
        AddTable(tableName)
    End Sub


    ''' <summary>
    ''' Start Add a Join clause to the last table added to the query
    ''' </summary>
    Public Function AddJoin(typeOfJoin As JoinType, table As String, tableAlias As String) As Integer
        ' Joins attach to the most recent AddTable or AddSecondaryTable, and the new join becomes
        ' the target of AddJoinPredicate.
        _lastJoinId = AddJoin(LastTable, typeOfJoin, table, tableAlias)
        If NoTableLocks Then
            SetHint(_lastJoinId, "NOLOCK")
        End If
        Return _lastJoinId

    End Function

    Public Function AddJoin(typeOfJoin As JoinType, table As String) As Integer
        ' An empty alias makes the private AddJoin derive one from the table name.
        Return AddJoin(typeOfJoin, table, String.Empty)
    End Function

    ''' <summary>
    ''' Specifies a limit to the number of results returned
    ''' </summary>
    Public Sub SetLimit(ByVal statementId As Integer, ByVal limit As Integer, ByVal isDistinct As Boolean)
        ' Only SELECT and DELETE accept a limit; for other types or unknown ids the call is
        ' silently ignored. isDistinct is stored as "True" or "False".
        Dim statment As XmlElement

        statment = FindElementById(statementId, StatementNodeTag)
        If statment IsNot Nothing Then
            If StatementType(statment) = TypeOfStatement.SelectStatement OrElse
                                    StatementType(statment) = TypeOfStatement.DeleteStatement Then

                statment.SetAttribute(LimitAttributeName, limit.ToString(CultureInfo.InvariantCulture))
                statment.SetAttribute(DistinctAttributeName, isDistinct.ToString(CultureInfo.InvariantCulture))
            End If
        End If
    End Sub

    Public Sub SetLimit(ByVal limit As Integer, ByVal isDistinct As Boolean)
        SetLimit(LastStmt, limit, isDistinct)
    End Sub

    Public Sub SetLimit(ByVal limit As Integer)
        SetLimit(LastStmt, limit, False)
    End Sub


    ''' <summary>
    ''' Add a table to be queried from the specified statement
    ''' </summary>
    Public Function AddTable(ByVal statementId As Integer, ByVal table As String, tableAlias As String) As Integer
        ' _lastTableId is set before the hints so that AddJoin attaches to this table. NOLOCK
        ' applies only to SELECT; RowLocks then replaces any hint with ROWLOCK, because SetHint
        ' overwrites the attribute.
        _lastTableId = AddTable(statementId, table, tableAlias, False)
        If NoTableLocks AndAlso StatementType(FindElementById(statementId, StatementNodeTag)) = TypeOfStatement.SelectStatement Then
            SetHint(_lastTableId, "NOLOCK")
        End If

        If RowLocks Then
            SetHint(_lastTableId, "ROWLOCK")
        End If

        Return _lastTableId
    End Function

    Public Function AddTable(ByVal statementId As Integer, ByVal table As String) As Integer
        Return AddTable(statementId, table, String.Empty)
    End Function

    ''' <summary>
    ''' Overloads without a statement id use LastStmt, which creates a root SELECT if none exists
    ''' yet.
    ''' </summary>
    Public Function AddTable(ByVal table As String, tableAlias As String) As Integer
        Return AddTable(LastStmt, table, tableAlias)
    End Function

    Public Function AddTable(ByVal table As String) As Integer
        Return AddTable(LastStmt, table, String.Empty)
    End Function

    ''' <summary>
    ''' Secondary tables are INTO targets for SELECT and FROM sources for UPDATE. They never receive
    ''' NOLOCK, only ROWLOCK when RowLocks is on, and they become the parent for later AddJoin
    ''' calls.
    ''' </summary>
    Public Function AddSecondaryTable(ByVal statementId As Integer, ByVal table As String, tableAlias As String) As Integer
        _lastTableId = AddTable(statementId, table, tableAlias, True)
        If RowLocks Then
            SetHint(_lastTableId, "ROWLOCK")
        End If
        Return _lastTableId
    End Function

    Public Function AddSecondaryTable(ByVal statementId As Integer, ByVal table As String) As Integer
        Return AddSecondaryTable(statementId, table, String.Empty)
    End Function

    Public Function AddSecondaryTable(ByVal table As String, tableAlias As String) As Integer
        Return AddSecondaryTable(LastStmt, table, tableAlias)
    End Function

    Public Function AddSecondaryTable(ByVal table As String) As Integer
        Return AddSecondaryTable(LastStmt, table, String.Empty)
    End Function


    ''' <summary>
    ''' Specify an expression to be returned
    ''' </summary>
    Public Sub AddField(ByVal statementId As Integer, ByVal field As String, ByVal concatenate As Boolean)
        ' Fields are kept only for SELECT and INSERT statements; for other types or unknown ids
        ' the call does nothing. In an INSERT they supply the column list only when no AddValue
        ' columns exist.
        Dim statementNode As XmlElement

        statementNode = FindElementById(statementId, StatementNodeTag)
        If statementNode IsNot Nothing Then
            If StatementType(statementNode) = TypeOfStatement.SelectStatement OrElse
                StatementType(statementNode) = TypeOfStatement.InsertStatement Then
                Dim newField As XmlElement

                newField = NewTreeNode(FieldNodeTag, statementNode)
                newField.SetAttribute(ExpressionAttributeName, field)
                newField.SetAttribute(ConcatenateAttributeName, concatenate.ToString(CultureInfo.InvariantCulture))
            End If
        End If
    End Sub
    Public Sub AddField(ByVal statementId As Integer, ByVal ParamArray field() As String)
        ' A Nothing array adds nothing; otherwise each element becomes a separate field that is
        ' not concatenated.
        If field IsNot Nothing Then
            For Each i As String In field
                AddField(statementId, i, False)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Adds the literal NULL as a select expression.
    ''' </summary>
    Public Sub AddField(ByVal statementId As Integer)
        AddField(statementId, "NULL", False)
    End Sub
    Public Sub AddField(ByVal field As String, concatenate As Boolean)
        AddField(LastStmt, field, concatenate)
    End Sub
    Public Sub AddField(ByVal field As String)
        AddField(LastStmt, field, False)
    End Sub
    Public Sub AddField(ParamArray field() As String)
        AddField(LastStmt, field)
    End Sub
    Public Sub AddField()
        AddField(LastStmt, "NULL", False)
    End Sub

    Public Sub AddCompanyPredicate(ByVal parent As Integer, ByVal company As String, ByVal tableAlias As String)
        Dim predicate As New System.Text.StringBuilder(128)
        If Not String.IsNullOrWhiteSpace(tableAlias) Then
            predicate.Append(tableAlias)
            predicate.Append(".")
        End If

        predicate.Append("[COMPANYCODE]")
        If Not String.IsNullOrWhiteSpace(company) Then
            predicate.Append("=")
            predicate.Append(AddParameter(company))
        Else
            predicate.Append(" IS NULL")
        End If

        AddPredicate(parent, "AND", predicate.ToString)
    End Sub
    Public Sub AddCompanyPredicate(ByVal parent As Integer, ByVal company As String)
        AddCompanyPredicate(parent, company, String.Empty)
    End Sub
    Public Sub AddCompanyPredicate(ByVal company As String, ByVal tableAlias As String)
        AddCompanyPredicate(LastStmt, company, tableAlias)
    End Sub
    Public Sub AddCompanyPredicate(ByVal company As String)
        AddCompanyPredicate(LastStmt, company, String.Empty)
    End Sub
    ''' <summary>
    ''' Add a predicate to the current statement 
    ''' </summary>
    Public Function AddStatementPredicate(ByVal link As String, ByVal predicate As String) As Integer
        ' AddPredicate rejects blank predicates, so blank input is replaced here by "???", which
        ' is stored and written into the SQL as it is.
        If String.IsNullOrWhiteSpace(predicate) Then
            Return AddPredicate(LastStmt, link, "???")
        End If
        Return AddPredicate(LastStmt, link, predicate)
    End Function
    ''' <summary>
    ''' Add a predicate to the current statement 
    ''' </summary>
    Public Function AddStatementPredicate(ByVal link As String, ByVal predicate As StringBuilder) As Integer
        If predicate Is Nothing OrElse predicate.Length = 0 Then
            Return AddPredicate(LastStmt, link, "???")
        End If
        Return AddPredicate(LastStmt, link, predicate.ToString)
    End Function
    ''' <summary>
    ''' Add a predicate with link "AND" to the current statement
    ''' </summary>
    ''' <param name="predicate"></param>
    Public Function AddStatementPredicate(predicate As String) As Integer
        If String.IsNullOrWhiteSpace(predicate) Then
            Return AddPredicate(LastStmt, "AND", "???")
        End If
        Return AddPredicate(LastStmt, "AND", predicate)
    End Function
    Public Function AddStatementPredicate(predicate As StringBuilder) As Integer
        If predicate Is Nothing OrElse predicate.Length = 0 Then
            Return AddPredicate(LastStmt, "AND", "???")
        End If
        Return AddPredicate(LastStmt, "AND", predicate.ToString)
    End Function

    ''' <summary>
    ''' Update statement predicate, based on user roles
    ''' </summary>
    ''' <param name="session"></param>
    ''' <param name="inClausePredicate"></param>
    ''' <param name="predicateWhenNoValues"></param>
    ''' <returns>Predicate ID, if added</returns>
    Public Function AddStatementRolePredicate(ByVal session As IPSFSession, ByVal inClausePredicate As String, ByVal predicateWhenNoValues As String) As Integer
        ' Admins and super users get predicateWhenNoValues unchanged. Everyone else gets
        ' inClausePredicate with {0} replaced by a sub-select of role names for the session's user
        ' group, passed as a string parameter. For example, "[ROLE] IN ({0})" becomes "[ROLE] IN
        ' (SELECT [ROLE_NAME] FROM [db]..[M_USERGROUP_ROLES] WITH (NOLOCK) WHERE
        ' [USERGROUP]=@P1)".
        If session.InAdminMode OrElse session.IsSuperUser Then
            Return AddStatementPredicate(predicateWhenNoValues)
        Else
            Return AddStatementPredicate(String.Format(CultureInfo.InvariantCulture, inClausePredicate, String.Format("SELECT [ROLE_NAME] FROM [{0}]..[M_USERGROUP_ROLES] WITH (NOLOCK) WHERE [USERGROUP]={1}", session.Database(), Me.AddParameter(session.UserGroup))))
        End If


    End Function

    ''' <summary>
    ''' Add a predicate to the current table (more precisely to the last join added).
    ''' </summary>
    Public Function AddJoinPredicate(ByVal link As String, ByVal predicate As String) As Integer
        ' Adds to the last join's ON clause; LastJoin throws if no join has been added.
        If String.IsNullOrWhiteSpace(predicate) Then
            Return AddPredicate(Me.LastJoin, link, "???")
        End If
        Return AddPredicate(LastJoin, link, predicate)
    End Function
    Public Function AddJoinPredicate(ByVal link As String, ByVal predicate As StringBuilder) As Integer
        If predicate Is Nothing OrElse predicate.Length = 0 Then
            Return AddPredicate(LastJoin, link, "???")
        End If
        Return AddPredicate(LastJoin, link, predicate.ToString)
    End Function
    Public Function AddJoinPredicate(ByVal predicate As String) As Integer
        If String.IsNullOrWhiteSpace(predicate) Then
            Return AddPredicate(LastJoin, "AND", "???")
        End If
        Return AddPredicate(LastJoin, "AND", predicate)
    End Function
    Public Function AddJoinPredicate(ByVal predicate As StringBuilder) As Integer
        If predicate Is Nothing OrElse predicate.Length = 0 Then
            Return AddPredicate(LastJoin, "AND", "???")
        End If
        Return AddPredicate(LastJoin, "AND", predicate.ToString)
    End Function

    Public Sub NoData()
        ' AddPredicate turns the empty link into AND, and "1=0" makes the WHERE clause match no
        ' rows.
        AddStatementPredicate(String.Empty, "1=0")
    End Sub

    ''' <summary>
    ''' Add a predicate to the indicated parent object with the specified link and predicate 
    ''' </summary>
    ''' <param name="parentId">ID of parent object (statement, join or predicate node) to add predicate to</param>
    Public Function AddPredicate(ByVal parentId As Integer, ByVal link As String, ByVal predicate As String) As Integer
        Dim parent As XmlElement
        Dim lo As XmlElement

        ' parentId may name a statement, join or predicate element; nesting under a predicate
        ' produces a parenthesised group, as MakePredicate shows.
        parent = FindElementById(parentId)
        If parent Is Nothing Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2006), NameOf(parentId))
        End If
        If String.IsNullOrWhiteSpace(predicate) Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2013), NameOf(predicate))
        End If

        Dim predicateInWrongLocation As Boolean

        predicateInWrongLocation =
            parent.Name <> StatementNodeTag AndAlso
            parent.Name <> PredicateNodeTag AndAlso
            parent.Name <> JoinNodeTag
        If predicateInWrongLocation Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2008), NameOf(parentId))
        End If

        If parent.Name <> StatementNodeTag Then

            If StatementType(parent) = TypeOfStatement.InsertStatement Then
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2009), NameOf(parentId))
            End If
        End If
        If String.IsNullOrWhiteSpace(predicate) AndAlso link <> "AND" AndAlso link <> "OR" Then
            predicate = link
            link = "AND"
        End If

        lo = NewTreeNode(PredicateNodeTag, parent)
        ' A blank link defaults to AND; the link of the first predicate under a parent is never
        ' rendered.
        If String.IsNullOrWhiteSpace(link) Then
            link = "AND"
        End If
        lo.SetAttribute(LinkAttributeName, link)
        lo.SetAttribute(ExpressionAttributeName, predicate)
        ' s=False marks a plain expression; AddSubSelect sets it to True and adds a nested
        ' statement.
        lo.SetAttribute(SelectAttributeName, Boolean.FalseString)

        Return IdOf(lo)

    End Function

    ''' <summary>
    ''' Add a predicate to the indicated parent object to return only those records whose access level is lower than or equal to the 
    ''' specified access level 
    ''' </summary>
    ''' <param name="parentId">ID of parent object (statement, join or predicate node) to add predicate to</param>
    ''' <param name="accessLevel">AccessLevel to add to list of allowable records</param>
    Public Sub AddAccessPredicate(ByVal parentId As Integer, ByVal accessLevel As Integer, ByVal tableAlias As String)
        ' Only access levels 0 to 8 add a filter; any other value adds nothing, so rows are not
        ' restricted by access level. Example: level 3 with alias "t" adds "t.[ACCESS]<=@P1",
        ' where @P1 is an int parameter holding 3.
        If accessLevel < 9 AndAlso accessLevel >= 0 Then
            Dim predicate As StringBuilder = New StringBuilder(128)
            If Not String.IsNullOrWhiteSpace(tableAlias) Then
                predicate.Append(tableAlias)
                predicate.Append(".")
            End If
            predicate.Append("[ACCESS]<=")
            predicate.Append(AddParameter(accessLevel))
            AddPredicate(parentId, "AND", predicate.ToString)
        End If
    End Sub
    Public Sub AddAccessPredicate(ByVal parentId As Integer, ByVal accessLevel As Integer)
        AddAccessPredicate(parentId, accessLevel, String.Empty)
    End Sub
    Public Sub AddAccessPredicate(ByVal accessLevel As Integer, ByVal tableAlias As String)
        AddAccessPredicate(LastStmt, accessLevel, tableAlias)
    End Sub
    Public Sub AddAccessPredicate(ByVal accessLevel As Integer)
        AddAccessPredicate(LastStmt, accessLevel, String.Empty)
    End Sub

    ''' <summary>
    '''  Add a predicate to the specified statement/join to return only those records whose access level is equal to one of 
    ''' the acccess levels in the specified list
    ''' </summary>
    ''' <param name="parentId">ID of parent object (statement, join or predicate node) to add predicate to</param>
    ''' <param name="accessLevelList">Comma-separated list of access levels to include in list</param>
    Public Sub AddAccessListPredicate(ByVal parentId As Integer, ByVal accessLevelList As String, ByVal tableAlias As String)
        ' "*" means all levels and adds no predicate. A blank list adds "[ACCESS] IN (-1)", so
        ' only rows with access -1 match. Otherwise the list is inserted as given without
        ' parameters; for example, "1,2,5" gives "[ACCESS] IN (1,2,5)".
        If accessLevelList <> "*" Then
            Dim predicate As StringBuilder = New StringBuilder(256)
            If Not String.IsNullOrWhiteSpace(tableAlias) Then
                predicate.Append(tableAlias)
                predicate.Append(".")
            End If
            If Not String.IsNullOrWhiteSpace(accessLevelList) Then
                predicate.Append("[ACCESS] IN (")
                predicate.Append(accessLevelList)
                predicate.Append(")"c)
            Else
                predicate.Append("[ACCESS] IN (-1)")
            End If
            AddPredicate(parentId, "AND", predicate.ToString)
        End If
    End Sub
    Public Sub AddAccessListPredicate(ByVal parentId As Integer, ByVal accessLevelList As String)
        AddAccessListPredicate(parentId, accessLevelList, String.Empty)
    End Sub
    Public Sub AddAccessListPredicate(ByVal accessLevelList As String, ByVal tableAlias As String)
        AddAccessListPredicate(LastStmt, accessLevelList, tableAlias)
    End Sub
    Public Sub AddAccessListPredicate(ByVal accessLevelList As String)
        AddAccessListPredicate(LastStmt, accessLevelList, String.Empty)
    End Sub

    ''' <summary>
    ''' Add a record order expression to the query
    ''' </summary>
    ''' <param name="statementId">Statement ID that the order applies to</param>
    ''' <param name="field">Expression to order results by</param>
    ''' <param name="descending">False to sort results in ascending order, true to sort in descending order</param>
    ''' <param name="groupBy">True to add the expression to the GROUP BY clause instead</param>
    Public Sub AddOrder(ByVal statementId As Integer, ByVal field As String, ByVal descending As Boolean, ByVal groupBy As Boolean)
        Dim statementNode As XmlElement
        Dim newField As XmlElement

        ' Ordering and grouping apply only to SELECT; calls on other statement types or unknown
        ' ids are ignored. Elements render in the order they were added, with GROUP BY before
        ' ORDER BY.
        statementNode = FindElementById(statementId, StatementNodeTag)
        If statementNode IsNot Nothing Then
            If StatementType(statementNode) = TypeOfStatement.SelectStatement Then
                If groupBy Then
                    newField = NewTreeNode(GroupNodeTag, statementNode)
                Else
                    newField = NewTreeNode(OrderNodeTag, statementNode)
                End If
                newField.SetAttribute(FieldAttributeName, field)
                newField.SetAttribute(DescriptionAttributeName, descending.ToString(CultureInfo.InvariantCulture))
            End If
        End If
    End Sub
    Public Sub AddOrder(ByVal statementId As Integer, ByVal field As String, ByVal descending As Boolean)
        AddOrder(statementId, field, descending, False)
    End Sub
    Public Sub AddOrder(ByVal statementId As Integer, ByVal field As String)
        AddOrder(statementId, field, False, False)
    End Sub
    Public Sub AddOrder(ByVal field As String, ByVal descending As Boolean, ByVal groupBy As Boolean)
        AddOrder(LastStmt, field, descending, groupBy)
    End Sub
    Public Sub AddOrder(ByVal field As String, ByVal descending As Boolean)
        AddOrder(LastStmt, field, descending, False)
    End Sub
    Public Sub AddOrder(ByVal field As String)
        AddOrder(LastStmt, field, False, False)
    End Sub


    ''' <summary>
    ''' Add a field whose value is a sub-select statement to the specified select statement.
    ''' </summary>
    Public Function AddSelectedField(ByVal statementId As Integer, ByVal prefix As String, ByVal suffix As String, ByVal concatenate As Boolean) As Integer
        Dim parent As XmlElement
        Dim field As XmlElement

        ' Creates a field element holding a nested SELECT and returns the nested statement's id.
        ' _lastStatementId is not changed, so callers must pass the returned id to add tables and
        ' fields to the sub-select. For example, prefix "ISNULL(" and suffix ",0)" render as
        ' "ISNULL((SELECT ...),0)".
        parent = FindElementById(statementId, StatementNodeTag)
        If parent Is Nothing OrElse StatementType(parent) <> TypeOfStatement.SelectStatement Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2010), NameOf(statementId))
        End If

        field = NewTreeNode(FieldNodeTag, parent)
        field.SetAttribute(Text1AttributeName, prefix)
        field.SetAttribute(Text2AttributeName, suffix)
        field.SetAttribute(ExpressionAttributeName, "NULL")
        field.SetAttribute(ConcatenateAttributeName, concatenate.ToString(CultureInfo.InvariantCulture))

        Return AddStatement(field, TypeOfStatement.SelectStatement)
    End Function

    Public Function AddSelectedField(ByVal prefix As String, ByVal suffix As String, ByVal concatenate As Boolean) As Integer
        Return AddSelectedField(LastStmt, prefix, suffix, concatenate)
    End Function
    Public Function AddSelectedField(ByVal prefix As String, ByVal suffix As String) As Integer
        Return AddSelectedField(LastStmt, prefix, suffix, False)
    End Function
    Public Function AddSelectedField() As Integer
        Return AddSelectedField(LastStmt, String.Empty, String.Empty, False)
    End Function

    ''' <summary>
    ''' Add a predicate to the indicated predicate node which is a conditional SELECT statement
    ''' </summary>
    ''' <param name="link">linking operator (AND or OR)</param>
    ''' <param name="type">expression preceding the sub-select (eg. EXISTS or field IN)</param>
    Public Function AddSubSelect(ByVal link As String, ByVal type As String) As Integer
        ' Without a parent id, the predicate goes on the current statement's WHERE clause.
        Return AddSubSelect(LastStmt, link, type)
    End Function
    Public Function AddSubSelect(ByVal parentId As Integer, ByVal link As String, ByVal type As String) As Integer
        Dim parent As XmlElement
        Dim predicate As XmlElement

        parent = FindElementById(parentId)
        If parent Is Nothing Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2006), NameOf(parentId))
        End If
        If parent.Name <> StatementNodeTag AndAlso parent.Name <> PredicateNodeTag AndAlso parent.Name <> JoinNodeTag Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2008), NameOf(parentId))
        End If
        If parent.Name <> StatementNodeTag AndAlso StatementType(parent) = TypeOfStatement.InsertStatement Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2011), NameOf(parentId))
        End If
        ' The predicate's expression, such as "EXISTS" or "a.ID IN", is written directly before
        ' the parenthesised sub-select. The returned id belongs to the nested SELECT, not the
        ' predicate, and _lastStatementId is unchanged.
        predicate = NewTreeNode(PredicateNodeTag, parent)
        predicate.SetAttribute(LinkAttributeName, link)
        predicate.SetAttribute(ExpressionAttributeName, type)
        predicate.SetAttribute(SelectAttributeName, Boolean.TrueString)

        Return AddStatement(predicate, TypeOfStatement.SelectStatement)

    End Function

    ''' <summary>
    ''' Builds "link EXISTS(SELECT * FROM table alias ...)" under the given parent and returns the
    ''' sub-select id, so correlation predicates can be added with AddPredicate on that id.
    ''' </summary>
    Public Function AddExistsSubSelect(ByVal parentId As Integer, ByVal link As String, ByVal table As String, tableAlias As String) As Integer
        Dim statmentId As Integer

        statmentId = AddSubSelect(parentId, link, "EXISTS")
        AddTable(statmentId, table, tableAlias)
        AddField(statmentId, "*")
        Return statmentId
    End Function
    Public Function AddExistsSubSelect(ByVal link As String, ByVal table As String, tableAlias As String) As Integer
        Return AddExistsSubSelect(LastStmt, link, table, tableAlias)
    End Function
    Public Function AddExistsSubSelect(ByVal table As String, tableAlias As String) As Integer
        Return AddExistsSubSelect(LastStmt, "AND", table, tableAlias)
    End Function

    ''' <summary>
    ''' Builds "parentField IN(SELECT childField FROM table ...)". For example, parentField "o.ID"
    ''' and childField "l.ORDERID" give "o.ID IN(SELECT l.ORDERID FROM ...)".
    ''' </summary>
    Public Function AddFieldInSubSelect(ByVal parentId As Integer, ByVal link As String, ByVal parentField As String, ByVal childField As String,
                                             ByVal table As String, tableAlias As String) As Integer
        Dim statmentId As Integer

        statmentId = AddSubSelect(parentId, link, parentField & " IN")
        AddTable(statmentId, table, tableAlias)
        AddField(statmentId, childField, False)
        Return statmentId
    End Function

    Public Function AddFieldInSubSelect(ByVal link As String, ByVal parentField As String, ByVal childField As String,
                                             ByVal table As String, tableAlias As String) As Integer

        Return AddFieldInSubSelect(LastStmt, link, parentField, childField, table, tableAlias)
    End Function

    Public Function AddFieldInSubSelect(ByVal parentField As String, ByVal childField As String,
                                             ByVal table As String, tableAlias As String) As Integer

        Return AddFieldInSubSelect(LastStmt, "AND", parentField, childField, table, tableAlias)
    End Function

    ''' <summary>
    ''' Adds a field to be updated or inserted and assigns a value to the of that field.
    ''' </summary>
    ''' <param name="field">Name of field to be updated/inserted</param>
    ''' <param name="value">Value to insert into field</param>
    Public Sub AddValue(ByVal field As String, ByVal value As Decimal)
        ' With automatic parameters off, the number is written as invariant-culture text.
        ' Otherwise it becomes a parameter name, which the central AddValue leaves unchanged
        ' because it is not quoted.
        If _noAutoValueParams Then
            AddValue(LastStmt, field, value.ToString(CultureInfo.InvariantCulture))
        Else
            AddValue(LastStmt, field, AddParameter(value))
        End If
    End Sub
    Public Sub AddValue(ByVal field As String, ByVal value As Integer)
        If _noAutoValueParams Then
            AddValue(LastStmt, field, value.ToString(CultureInfo.InvariantCulture))
        Else
            AddValue(LastStmt, field, AddParameter(value))
        End If
    End Sub
    ''' <summary>
    ''' Add a DateTime value
    ''' </summary>
    Public Sub AddValue(ByVal field As String, ByVal value As DateTime, ByVal includeTime As Boolean)
        ' includeTime controls whether the time part is kept in the literal or parameter text; in
        ' the parameter path, DateTime.MinValue and MaxValue become NULL.
        If _noAutoValueParams Then
            AddValue(LastStmt, field, CUtils.SQLDate(value, includeTime))
        Else
            AddValue(LastStmt, field, AddParameter(value, includeTime))
        End If
    End Sub

    Public Sub AddValue(ByVal field As String, ByVal value As String, ignoreNull As Boolean)
        ' With ignoreNull, empty strings and the text NULL add no value element at all, so the
        ' column is left out of the INSERT or UPDATE.
        If ignoreNull AndAlso (String.IsNullOrEmpty(value) OrElse value = "NULL") Then
            Return
        End If
        AddValue(field, value)
    End Sub
    ''' <summary>
    ''' The string is taken as SQL text; the central overload may still turn a short quoted literal
    ''' into a parameter.
    ''' </summary>
    Public Sub AddValue(ByVal field As String, ByVal value As String)
        AddValue(LastStmt, field, value)
    End Sub

    Public Sub AddValue(ByVal field As String, ByVal value As Guid)
        If _noAutoValueParams Then
            AddValue(LastStmt, field, CUtils.QuoteForSQL(value.ToString))
        Else
            AddValue(LastStmt, field, AddParameter(value))
        End If
    End Sub
    ''' <summary>
    ''' Treats value as data rather than SQL text: it is quoted when literals are in use and passed
    ''' as a string parameter otherwise.
    ''' </summary>
    Public Sub AddValueString(ByVal field As String, value As String)
        If _noAutoValueParams Then
            AddValue(LastStmt, field, CUtils.QuoteForSQL(value))
        Else
            AddValue(LastStmt, field, AddParameter(value))
        End If
    End Sub
    Public Sub AddValue(ByVal statementId As Integer, ByVal field As String, ByVal value As String)
        Dim statementNode As XmlElement
        Dim newElement As XmlElement

        ' A blank field name silently adds nothing.
        If String.IsNullOrWhiteSpace(field) Then Exit Sub

        statementNode = FindElementById(statementId, StatementNodeTag)
        If statementNode Is Nothing Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2006), NameOf(statementId))
        End If

        ' Only UPDATE and INSERT statements take values.
        Select Case StatementType(statementNode)
            Case TypeOfStatement.UpdateStatement, TypeOfStatement.InsertStatement
            Case Else
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2012), NameOf(statementId))
        End Select

        ' With automatic parameters on, the literal NULL is kept and blank text becomes an
        ' empty-string parameter. A quoted literal ('...' or N'...') of at most 40 characters,
        ' quotes included, is unquoted and turned into a string parameter. Longer literals,
        ' numbers, expressions and existing parameter names pass through; for example, "'ABC'"
        ' becomes a name such as "@P1".
        If Not _noAutoValueParams AndAlso value <> "NULL" Then

            If String.IsNullOrWhiteSpace(value) Then
                value = AddParameter(String.Empty)
            ElseIf value.StartsWith("'", StringComparison.Ordinal) OrElse
                               value.StartsWith("N'", StringComparison.Ordinal) Then

                If value.Length <= 40 Then
                    value = AddParameter(CUtils.UnquoteForSQL(value))
                End If
            End If

        End If

        ' Column names are put in brackets unless they already start with "[", so "NAME" becomes
        ' "[NAME]".
        If Not field.StartsWith("[", StringComparison.Ordinal) Then
            field = String.Format("[{0}]", field)
        End If

        newElement = NewTreeNode(ValueNodeTag, statementNode)
        newElement.SetAttribute(FieldAttributeName, field)
        newElement.SetAttribute(ValueAttributeName, value)
    End Sub

    ''' <summary>
    ''' Adds a separate root SELECT SCOPE_IDENTITY() and makes it current; with the default "; "
    ''' delimiter it follows the INSERT in the same batch.
    ''' </summary>
    Public Sub SelectIdentity()
        AddStatement(TypeOfStatement.SelectStatement)
        AddField("SCOPE_IDENTITY()")
        _selectsIdentity = True
    End Sub
    ''' <summary>
    ''' Adds a table lock hint which will be applied when the statement is executed
    ''' </summary>
    ''' <param name="parentId">Statement/Table/Join ID to assign hint to</param>
    ''' <param name="hint">Hint string - use all caps and separate by spaces.  For example "NOLOCK READPAST"</param>
    Public Sub SetHint(ByVal parentId As Integer, ByVal hint As String)
        Dim parent As XmlElement

        ' Replaces any existing hint. On a statement element the hint renders as OPTION (...) for
        ' SELECT; on tables and joins it renders as WITH (...). Other element types and unknown
        ' ids are ignored.
        parent = Me.FindElementById(parentId)
        If parent IsNot Nothing Then
            If parent.Name = TableNodeTag OrElse parent.Name = SecondaryTableNodeTag OrElse parent.Name = JoinNodeTag OrElse parent.Name = StatementNodeTag Then
                parent.SetAttribute(HintAttributeName, hint)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Renders every root statement in document order, skips those that produce no text and joins
    ''' the rest with the delimiter. If parameters exist and NoParameters is off, the text is passed
    ''' to CUtils.QuoteForSQL with True and wrapped as exec sp_executesql
    ''' &lt;text&gt;,N'&lt;declarations&gt;',&lt;assignments&gt;.
    ''' </summary>
    Private Sub BuildQuery(delimiter As String, queryBuffer As StringBuilder)
        Dim stringBuilder As StringBuilder

        stringBuilder = New StringBuilder(256)
        ' The NoParameters flag is saved here and restored after each statement is rendered.
        Dim noP As Boolean = _noParameters
        Dim statementString As New StringBuilder(512)

        For Each childStatement As XmlElement In Me.XmlRoot.SelectNodes(StatementNodeTag)
            statementString.Length = 0
            Me.BuildQuery(childStatement, statementString)
            If statementString.Length > 0 Then
                If stringBuilder.Length > 0 Then stringBuilder.Append(delimiter)
                stringBuilder.Append(statementString)
            End If
            _noParameters = noP
        Next

        If Not NoParameters AndAlso stringBuilder.Length > 0 Then
            Dim paramNodes As XmlNodeList

            paramNodes = XmlRoot.SelectNodes(ParameterNodeTag)
            If paramNodes.Count > 0 Then
                CUtils.QuoteForSQL(stringBuilder, True)
                stringBuilder.Insert(0, "exec sp_executesql ")
                ' The declaration list uses each element's name, type and optional size, for
                ' example "@P1 int,@P2 nvarchar(3),@P3 decimal(28,6)".
                stringBuilder.Append(",N'")

                Dim first = True

                For Each configNode As XmlElement In paramNodes
                    If first Then
                        first = False
                    Else
                        stringBuilder.Append(","c)
                    End If
                    stringBuilder.Append(configNode.GetAttribute(NameAttributeName))
                    stringBuilder.Append(" "c)
                    stringBuilder.Append(configNode.GetAttribute(TypeAttributeName))
                    If Not String.IsNullOrWhiteSpace(configNode.GetAttribute(SizeAttributeName)) Then
                        stringBuilder.Append("(")
                        stringBuilder.Append(configNode.GetAttribute(SizeAttributeName))
                        stringBuilder.Append(")")
                    End If

                Next
                stringBuilder.Append("',")

                first = True
                ' The assignments follow in the same element order. Datetime values are
                ' re-rendered through CUtils.SQLDate with the time included; other values are
                ' written as stored, and string values were stored through CUtils.QuoteForSQL.
                For Each configNode As XmlElement In paramNodes
                    If first Then
                        first = False
                    Else
                        stringBuilder.Append(","c)
                    End If
                    stringBuilder.Append(configNode.GetAttribute(NameAttributeName))
                    stringBuilder.Append("=")
                    If configNode.GetAttribute(TypeAttributeName) = "datetime" Then
                        stringBuilder.Append(CUtils.SQLDate(CUtils.StrAsDate(configNode.GetAttribute(ValueAttributeName)), True))
                    Else
                        stringBuilder.Append(configNode.GetAttribute(ValueAttributeName))
                    End If
                Next
            End If
        End If

        queryBuffer.Append(stringBuilder)
    End Sub


    ''' <summary>
    ''' Works like ToStringBuilder on a fresh buffer. Each call renders the tree again and takes the
    ''' parameter list from the elements present at that moment.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim stringBuilder As StringBuilder

        stringBuilder = New StringBuilder(256)
        Me.ToStringBuilder(stringBuilder)

        Return stringBuilder.ToString
    End Function

    ''' <summary>
    ''' Overloaded version of ToString which appends the required SQL to the supplied StringBuilder
    ''' </summary>
    ''' <param name="queryString">An existing StringBuilder to add SQL to</param>
    Public Sub ToStringBuilder(ByVal queryString As StringBuilder)
        If queryString Is Nothing Then
            Exit Sub
        End If

        ' The supplied builder is cleared first, so its existing content is discarded rather than
        ' appended to.
        queryString.Length = 0
        ' UnionAll matters only when BuildUnion is on; UNION ALL is the default after Reset.
        If BuildUnion Then
            If UnionAll Then
                BuildQuery(" UNION ALL ", queryString)
            Else
                BuildQuery(" UNION ", queryString)
            End If
        Else
            BuildQuery("; ", queryString)

        End If
    End Sub

    ''' <summary>
    ''' Generate Named parameter value
    ''' </summary>
    Public Function AddParameter(ByVal value As Integer) As String
        ' With NoParameters the integer is inlined as text; otherwise an int parameter with no
        ' size is created or reused.
        Return If(NoParameters,
                  value.ToString(CultureInfo.InvariantCulture),
                  AddParameter("int", String.Empty, value.ToString(CultureInfo.InvariantCulture)))
    End Function
    ''' <summary>
    ''' Decimal parameters carry the size "28,6", are declared as decimal(28,6) and match the
    ''' precision and scale set by GetParameters.
    ''' </summary>
    Public Function AddParameter(ByVal value As Decimal) As String
        Return If(NoParameters,
                  value.ToString(CultureInfo.InvariantCulture),
                  AddParameter("decimal", "28,6", value.ToString(CultureInfo.InvariantCulture)))
    End Function
    Public Function AddParameter(ByVal value As String) As String
        ' A blank string becomes a parameter of size 1 holding the quoted empty string. The type
        ' is varchar when MELRETIXNetDal.SuppressNVarCharUsage is set and nvarchar otherwise. The
        ' size is the unquoted length, so "ABC" is declared nvarchar(3).
        If String.IsNullOrWhiteSpace(value) Then
            Return AddParameter(If(MELRETIXNetDal.SuppressNVarCharUsage, "varchar", "nvarchar"), "1", CUtils.QuoteForSQL(""))
        End If
        Return AddParameter(If(MELRETIXNetDal.SuppressNVarCharUsage, "varchar", "nvarchar"), value.Length.ToString(CultureInfo.InvariantCulture), CUtils.QuoteForSQL(value))
    End Function

    Public Function AddParameter(value As DateTime, includeTime As Boolean) As String
        ' MinValue and MaxValue act as null markers and are written as the literal NULL without
        ' creating a parameter.
        If value = DateTime.MinValue OrElse value = DateTime.MaxValue Then
            Return "NULL"
        ElseIf NoParameters Then
            Return CUtils.SQLDate(value, includeTime)
        Else
            Return AddParameter("datetime", String.Empty, CUtils.SQLDateRaw(value, includeTime))
        End If
    End Function
    Public Function AddParameter(ByVal value As DateTime) As String
        Return AddParameter(value, False)
    End Function

    ''' <summary>
    ''' Encode Guid for SQL Server
    ''' </summary>
    Public Function AddParameter(ByVal value As Guid) As String
        Return If(NoParameters, CUtils.QuoteForSQL(value.ToString), AddParameter("guid", String.Empty, value.ToString))
    End Function

    ''' <summary>
    ''' The same MinValue and MaxValue null markers apply; otherwise only the time part is passed as
    ''' a time parameter or literal.
    ''' </summary>
    Public Function AddParameterTime(ByVal value As DateTime) As String
        If value = DateTime.MinValue OrElse value = DateTime.MaxValue Then
            Return "NULL"
        End If
        If Me.NoParameters Then
            Return CUtils.SQLTime(value)
        Else
            Return AddParameter("time", String.Empty, CUtils.SQLTimeRaw(value))
        End If
    End Function

    ''' <summary>
    ''' Boolean flags are stored as text; the default overload passes "Y" or "N" as a string
    ''' parameter.
    ''' </summary>
    Public Function AddParameterYN(ByVal value As Boolean, trueValue As String, falseValue As String) As String
        If value Then
            Return AddParameter(trueValue)
        Else
            Return AddParameter(falseValue)
        End If
    End Function
    Public Function AddParameterYN(ByVal value As Boolean) As String
        Return AddParameterYN(value, "Y", "N")
    End Function
    ''' <summary>
    ''' Stored as int 1 or 0; with NoParameters, the central AddParameter returns the digit text
    ''' itself.
    ''' </summary>
    Public Function AddParameter10(ByVal value As Boolean) As String
        If value Then
            Return AddParameter("int", String.Empty, "1")
        Else
            Return AddParameter("int", String.Empty, "0")
        End If
    End Function
    ''' <summary>
    ''' Blank strings become the literal NULL instead of an empty-string parameter.
    ''' </summary>
    Public Function AddParameterN(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "NULL"
        Else
            Return AddParameter(value)
        End If
    End Function
    Public Function AddParameterN(ByVal value As Decimal, ByVal zeroAsNull As Boolean) As String
        ' Decimal.MinValue is a null marker; with zeroAsNull, 0 is also written as NULL.
        If value = Decimal.MinValue Then
            Return "NULL"
        ElseIf zeroAsNull AndAlso value = 0.0D Then
            Return "NULL"
        Else
            Return AddParameter(value)
        End If
    End Function
    Public Function AddParameterN(ByVal value As Decimal) As String
        Return AddParameterN(value, False)
    End Function
    Public Function AddParameterN(ByVal value As Integer, ByVal zeroAsNull As Boolean) As String
        ' Int32.MinValue is a null marker; with zeroAsNull, 0 is also written as NULL.
        If value = Int32.MinValue Then
            Return "NULL"
        ElseIf zeroAsNull AndAlso value = 0 Then
            Return "NULL"
        Else
            Return AddParameter(value)
        End If
    End Function
    Public Function AddParameterN(ByVal value As Integer) As String
        Return AddParameterN(value, False)
    End Function

    ''' <summary>
    '''  Create a quoted set of comma-separated list values or create a parameter element
    ''' </summary>
    ''' <param name="commaSeparatedList"></param>
    Public Function CSList(ByVal commaSeparatedList As String) As String
        ' Returns a comparison suffix that can follow a column: blank input gives "=" plus a
        ' quoted empty string, a single value gives "=@P1", and several values give " IN (...)".
        If String.IsNullOrWhiteSpace(commaSeparatedList) Then
            Return "=" & CUtils.QuoteForSQL(String.Empty)
        End If

        Dim listValues As String()

        ' Values are split on commas without trimming, so "A, B" yields a second value of " B"
        ' with its leading space.
        listValues = commaSeparatedList.Split(",".ToCharArray)
        If listValues.Length < 2 Then
            Return "=" & AddParameter(listValues(0))
        End If
        Dim stringBuffer As New StringBuilder(256)
        stringBuffer.Append(" IN (")
        For i As Integer = 0 To listValues.GetUpperBound(0)
            If i > 0 Then
                stringBuffer.Append(",")
            End If
            ' Lists of up to 8 values make each value a string parameter, while longer lists are
            ' inlined as quoted literals and add no parameters. With NoParameters, the
            ' AddParameter path also yields quoted text. Example: "A,B,C" gives " IN
            ' (@P1,@P2,@P3)".
            If listValues.Length <= 8 OrElse NoParameters Then
                stringBuffer.Append(AddParameter(listValues(i)))
            Else
                stringBuffer.Append(CUtils.QuoteForSQL(listValues(i)))
            End If
        Next

        stringBuffer.Append(")")
        Return stringBuffer.ToString
    End Function
End Class
