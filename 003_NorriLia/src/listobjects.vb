Imports NorriLia.MELRETIXNetSystem
Imports MELRETIXLicenceClient


<System.Runtime.InteropServices.ComVisibleAttribute(false)>
Public Class PSFCI_Period
    Inherits MELRETIXDataItemBase
    ' ********************************************************************************
    ' PSFCI_Period
    ' 
    ' DESCRIPTION           : IPSFNetDataItem Implementation
    '                         Code for class corresponding to a single item in 
    '                         table M_PERIOD
    ' 
    Friend Const MyType As DataTypes = DataTypes.PSFDT_PERIOD
    ''' <summary>
    ''' Entries must stay in FieldIndices order, because the enum values are used directly as
    ''' indices into this array. For example, ciAccess = 5 selects "ACCESS".
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition =
        {
            New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True),
            New DataItemFieldDefinition("YEARCODE", ItemDataTypes.dtString, "", "", "", 0, True, -10, True, False),
            New DataItemFieldDefinition("PERIOD", ItemDataTypes.dtString, "", "", "", 0, True, -4, True, False),
            New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False),
            New DataItemFieldDefinition("PERIODEND", ItemDataTypes.dtDate, "", "", "", 1, False, 0, False, False),
            New DataItemFieldDefinition("ACCESS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False),
            New DataItemFieldDefinition("MNEMONIC", ItemDataTypes.dtString, "", "", "", 1, False, 6, False, False)
            }

    ''' <summary>
    '''  Populates a <see cref="PSFCI_Period"/> item or series of items from the appropriate table in the database. 
    ''' </summary>
    ''' <param name="index">The index in the <see cref="MyFieldDefinitions">field definitions table</see> to the first field to be loaded. 
    ''' Subsequent fields will be bound to the members of the <see cref="MELRETIXDataItemBase.ValueArray">data value array</see> inside this call until the
    ''' table data runs out</param>
    ''' <remarks>
    ''' Corresponds to <see cref="MELRETIXDataItemBase.LoadData" />
    ''' </remarks>
    Protected Overrides Sub LoadData(ByVal index As Integer)

        Dim QueryIndex As Integer

        With Me

            ' Only if state addressing the required read action has not been tested
            If TheCurrentState <> DataStates.PSFDS_NEW AndAlso
               TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then

                ' With no key there is nothing to read, so the item is treated as a new record
                ' rather than an error.
                If Not KeyHasBeenSet Then
                    TheCurrentState = DataStates.PSFDS_NEW
                    Exit Sub
                End If

                Try

                    ' A field whose Query is zero or less has no query of its own. Query 1 is run
                    ' for it only until the record state has been tested, and afterwards nothing
                    ' more is read.
                    QueryIndex = MyFieldDefinitions(index).Query
                    If QueryIndex <= 0 Then
                        If TheStateHasBeenTested Then Exit Sub
                        QueryIndex = 1
                    End If

                    Using SearchHelper = New MelretixSqlHelper(TheDatabase)

                        SearchHelper.AddStatement()
                        SearchHelper.NoTableLocks = True
                        SearchHelper.AddTable("[M_PERIOD]", "[M_PERIOD]")
                        SearchHelper.SetLimit(1)
                        ' The company predicate is added only when periods are kept per company.
                        ' Otherwise one period table is shared by every company.
                        If TheSession.PeriodsByCompany() Then SearchHelper.AddCompanyPredicate(TheCompany)
                        ' TheKey is added with "AND" alongside the company predicate, so an ID or
                        ' YEARCODE key from another company finds no row.
                        SearchHelper.AddStatementPredicate("AND", TheKey)

                        OnLoadData(QueryIndex, SearchHelper)

                    End Using

                Catch ex As Exception
                    ' The exception is traced and not rethrown. Callers learn of the failure only
                    ' through the PSFDS_ERROR state.
                    CUtils.TraceException(ex)
                    TheCurrentState = DataStates.PSFDS_ERROR
                End Try

            End If


        End With
    End Sub

    ''' <summary>
    ''' Sets the <see cref="MELRETIXDataItemBase.TheKey">internal key setting</see> using data already loaded into the object.
    ''' </summary>
    ''' <remarks>
    '''   Corresponds to <see cref="MELRETIXDataItemBase.SetKeyFromData" />
    ''' </remarks>
    Protected Overrides Sub SetKeyFromData()
        ' Called when key is not explicitly set
        ' -------------------------------------
        With Me
            If .FieldHasValue(0) Then
                ' ID is an integer field, so it goes into the predicate unquoted, while YEARCODE
                ' and PERIOD always pass through QuoteForSQL.
                TheKey = "[M_PERIOD].[ID]=" & FieldValueAsString(0)
                Exit Sub
            ' The ID key wins whenever ID has a value. The YEARCODE plus PERIOD key is used only
            ' when ID is empty, and with neither value the key is left empty.
            ElseIf .FieldHasValue(1) Then
                Dim Period = FieldValueAsString(2)
                If Not String.IsNullOrWhiteSpace(Period) AndAlso
                    Period <> "**" Then
                    TheKey = String.Format("[M_PERIOD].[YEARCODE]={0} AND [M_PERIOD].[PERIOD]={1}", CUtils.QuoteForSQL(FieldValueAsString(1)), CUtils.QuoteForSQL(Period))
                Else
                    TheKey = String.Format("[M_PERIOD].[YEARCODE]={0} AND [M_PERIOD].[PERIOD] IS NULL", CUtils.QuoteForSQL(FieldValueAsString(1)))
                End If
                Exit Sub
            End If
            TheKey = String.Empty

        End With
    End Sub
    ' Each object expositor should include an FieldIndices enumeration to define
    ' properties.  
    ' Note FieldCount is defined last in order
    ' Add aliases in this enum if required
    ''' <summary>
    '''   Defines the indexes for the fields in <see cref="MyFieldDefinitions"/>. These index
    '''   values are used by the <see cref="ItemData">ItemData indexed property</see>, the 
    '''   <see cref="AssocItem">AssocItem function</see>, and for fast access to the 
    '''   <see cref="FieldDefinitions">FieldDefinitions</see> array.
    ''' </summary>
    ''' <remarks>
    '''   All classes which describe MELRETIX.NET disciplined objects will include a <b>FieldIndices</b>
    '''   enumeration which defines the indices into the FieldDefinitions/MyFieldDefinitions table.
    '''   The definition of index values in the enumeration must match the values in the 
    '''   MyFieldDefinitions table. <br/>
    '''   <br/>
    '''   The last member in the enumeration should be named <b>FieldCount</b> and should equate 
    '''   to the number of members in the FieldIndices enumeration.
    ''' </remarks>
    <System.Runtime.InteropServices.ComVisibleAttribute(false)>
    Public Enum FieldIndices
        ciId
        ciYearCode
        ciPeriod
        ciTitle
        ciPeriodEnd
        ciAccess
        ciMnemonic
        ''' <summary>
        ''' FieldCount bounds every index check and the name search below, so it must equal the
        ''' number of entries in MyFieldDefinitions.
        ''' </summary>
        FieldCount
    End Enum
    Private Sub PSFCI_Period_OnValueSet(ByVal sender As System.Object, ByVal e As ValueSetEventArgs) Handles MyBase.ValueSet
        With Me
            Select Case e.FieldIndex
                Case FieldIndices.ciAccess
                    ' ACCESS is forced into the range 0 to 9 whenever it is set, whatever value or
                    ' type was assigned.
                    .ValueArray(e.FieldIndex) = CUtils.AdjustValueRange(CUtils.VarAsInt(.ValueArray(e.FieldIndex)), 0, 9)
            End Select
        End With
    End Sub
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        ''' <summary>
        '''   Returns an array containing field definitions for the object.
        ''' </summary>
        ''' <value>An array of such definitions for the fields associated with a single
        ''' class instance</value>
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' Returns name of a field with given index
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return "??"

        Dim fldName = MyFieldDefinitions(fieldIndex).Field

        Return fldName

    End Function

    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        ' Returns index of a field if found from given name
        For Index = 0 To FieldCount - 1
            ' Names are matched case-insensitively. The first match wins, and -1 means no field
            ' has that name.
            If String.Compare(MyFieldDefinitions(Index).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return Index
            End If
        Next

        Return -1

    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Returns readonly status of a field with given index
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function
    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        ' Returns data type of a field with given index
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function
    Public Shared Shadows ReadOnly Property ItemDataType() As DataTypes
        ''' <summary>
        '''   Returns the type of the defined object
        ''' </summary>
        ''' <value>A value from <see cref="DataTypes"/> enumeration</value>
        Get
            Return MyType
        End Get
    End Property
End Class
''' <summary>
'''   PSFCL_Periods  is a collection of  PSFCI_Periods  items.
''' </summary>
''' <remarks>
'''   Inherits behaviour from <see cref="MELRETIXDataListBase"/>.<br/>
'''   <br/>
'''   Call <see cref="MELRETIXDataListBase.LoadData">LoadData()</see> to read a collection
'''   of  PSFCI_Periods  items from the database, or Call <see cref="MELRETIXDataListBase.ListItem">ListItem(nnn)</see>
'''   to return a specific object. Note that the Member Item() is the default
'''   member of all collection classes.<br/>
'''   <br/>
'''   For most objects, the <see cref="MELRETIXDataListBase.LoadData"/> code is 
'''   auto-generated. For objects that include specialist list functionality,
'''   the <see cref="MELRETIXDataListBase.LoadData"/> code may need to be hand-crafted.
'''   See individual class documentation for details of such implementations.
''' </remarks>
<System.Runtime.InteropServices.ComVisibleAttribute(false)>
Public Class PSFCL_Periods
    Inherits MELRETIXDataListBase


    Private Shared ReadOnly Property TheItemType() As System.Type
        ' Returns the .Net type corresponding to the items for this list
        Get
            Return GetType(PSFCI_Period)
        End Get

    End Property

    Protected Overrides Sub LoadData()
        ' -------------------------------------------------------------------
        ' Internal procedure which populates the list from the database
        ' -------------------------------------------------------------------
        With Me

            ' A list that is already loaded is never re-read here, so reloading depends on
            ' whatever resets the loaded flag.
            If .ListHasBeenLoaded Then Exit Sub

            Try
                ' --------------------------------------------------------------------
                ' Reset collection to zero
                ' --------------------------------------------------------------------
                SetListSizeToZero()

                ' --------------------------------------------------------------------
                ' Build SQL statement in SearchHelper
                ' --------------------------------------------------------------------

                Using SQL = New MelretixSqlHelper(TheDatabase)

                    SQL.AddStatement()

                    ' We do not use table locks in this statement
                    SQL.NoTableLocks = True

                    ' Setup possible length limitation....
                    If .MaxSize > 0 Then
                        ' A MaxSize of zero or less means no row limit is applied.
                        SQL.SetLimit(.MaxSize)
                    End If
                    ' ....and table(s)
                    SQL.AddTable("[M_PERIOD]")

                    ' Set the base field list
                    SQL.AddField("[ID],[YEARCODE],[PERIOD],[TITLE],[MNEMONIC]")

                    ' Add optimised company predicates  or other list statement predicates here
                    If TheSession.PeriodsByCompany() Then SQL.AddCompanyPredicate(TheCompany)

                    ' Add access predicate if SecurityFilter set
                    If (.SecurityFilter = SecurityAccessFilter.PostOnly) Then SQL.AddAccessPredicate(TheSession.GroupAccessLevel, "[M_PERIOD]")

                    ' Add statement predicate based on TheStatement
                    If .KeyHasBeenSet Then SQL.AddStatementPredicate(.TheKey)

                    ' Add ORDER option from ListOrderSql
                    If Not String.IsNullOrWhiteSpace(.ListOrderSql) Then SQL.AddOrder(.ListOrderSql)

                    ' Apply default ordering if required
                    If Not .ApplyDefaultOrder(SQL) Then
                        ' Or add default ordering if defined here
                        SQL.AddOrder("[PERIODEND]", True)
                        ' Rows with a NULL PERIOD get the sort key 'XX', so they take a fixed
                        ' place among rows sharing the same PERIODEND instead of wherever the
                        ' database orders NULLs.
                        SQL.AddOrder("ISNULL([PERIOD],'XX')", True)
                    End If

                    ' Add extra fields for cache if requested
                    If .PreCache Then

                        ' Add fields required for cache to field list
                        SQL.AddField("[PERIODEND],[ACCESS]")

                    End If

                    ' --------------------------------------------------------------------
                    ' Retrieve data to list
                    ' --------------------------------------------------------------------
                    Using DB = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)

                        Using Rdr = DB.GetReader(SQL)

                            ' Mark list as loaded (avoids recursive call!)
                            .MarkListAsLoaded()

                            ' Add one item to the list for each line read
                            While Rdr.HasRows AndAlso Rdr.Read

                                With .AddNewItemToList

                                    ' These indices are list cache columns, not FieldIndices
                                    ' values. They must match the order of the base AddField list
                                    ' and the column numbers bound in CreateListItem. Column 4 is
                                    ' MNEMONIC even though ciMnemonic is 6.
                                    .KeyData(0) = Rdr.GetValue(0) ' ID
                                    .KeyData(1) = Rdr.GetValue(1) ' YEARCODE
                                    .KeyData(2) = Rdr.GetValue(2) ' PERIOD
                                    .KeyData(3) = Rdr.GetValue(3) ' TITLE
                                    .KeyData(4) = Rdr.GetValue(4) ' MNEMONIC

                                    If PreCache Then
                                        ' LastItemInList is the item just added by
                                        ' AddNewItemToList, so the precached values go to the same
                                        ' row.
                                        Dim PeriodItem = LastItemInList()
                                        With PeriodItem
                                            ' Reader columns 5 and 6 exist only because PreCache
                                            ' appended PERIODEND and ACCESS after the five base
                                            ' fields. Any field added to the base list shifts
                                            ' these ordinals.
                                            .InitValue(PSFCI_Period.FieldIndices.ciPeriodEnd, Rdr.GetValue(5))
                                            .InitValue(PSFCI_Period.FieldIndices.ciAccess, Rdr.GetValue(6))
                                        End With
                                    End If

                                End With

                            End While

                        End Using

                    End Using

                End Using


            Catch ex As Exception
                CUtils.TraceException(ex)
            End Try

            ' Mark list as loaded
            .MarkListAsLoaded()

        End With
    End Sub
    Protected Overrides Function CreateListItem(ByVal index As Integer) As NorriLia.IPSFNetDataItem


        ' Create a new item
        Dim NewItem As IPSFNetDataItem = New PSFCI_Period

        ' The last argument is the list cache column, matching the SELECT order ID, YEARCODE,
        ' PERIOD, TITLE, MNEMONIC. Reordering the AddField list without changing these bindings
        ' puts values in the wrong fields.
        InitialiseItemKeyField(NewItem, PSFCI_Period.FieldIndices.ciId, index, 0)            ' Bind ID...
        InitialiseItemKeyField(NewItem, PSFCI_Period.FieldIndices.ciYearCode, index, 1)    ' ....and Period to key
        InitialiseItemKeyField(NewItem, PSFCI_Period.FieldIndices.ciPeriod, index, 2)
        InitialiseItemKeyField(NewItem, PSFCI_Period.FieldIndices.ciTitle, index, 3)
        InitialiseItemKeyField(NewItem, PSFCI_Period.FieldIndices.ciMnemonic, index, 4)
        Return NewItem


    End Function
End Class
''' <summary>
'''   PSFCI_RecurringDocument  is a data item class defined to work
'''   with data in table M_DOCRECUR
''' </summary>
''' <remarks>
'''   Inherits properties, methods, and events from <see cref="MELRETIXDataItemBase"/>.<br/>
'''   <br/>
'''   Some primary procedures which implement specific features of this object 
'''   are listed below:<br/>
'''   <br/>
'''   - <see cref="LoadData">LoadData()</see>  - loads a set of data into this object's
'''     data fields from the database<br/>
'''   The behaviour of these functions is controlled by settings in the object's data-
'''   dictionary (available through its properties).
''' </remarks>
<System.Runtime.InteropServices.ComVisibleAttribute(false)>
Public Class PSFCI_RecurringDocument
    Inherits MELRETIXDataItemBase


#Region "Private members"

    ' The following declaration is a private member reference to a related
    ' class we need to access through the AssocItem function. We Dim the member
    ' reference here, minimum instantiation occurs in AssocItem, but the object
    ' is liable to persist for a long time
    ' ------------------------------------------------------------------------
    Private m_SrcDoc As IPSFNetDataItem  ' Associated document in  PSFCI_RecurringDocument 

#End Region

    Friend Const MyType As DataTypes = DataTypes.PSFDT_DOCRECUR
    ''' <summary>
    ''' Entries must stay in FieldIndices order. For example, ciSourceType = 8 selects "SOURCETYPE"
    ''' and ciTitle = 12 selects "TITLE".
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition =
        {
            New DataItemFieldDefinition("NAME", ItemDataTypes.dtString, Nothing, "", Nothing, 0, True, 18, True, False),
            New DataItemFieldDefinition("DOCNUM", ItemDataTypes.dtInteger, Nothing, "", Nothing, 1, False, 0, True, False),
            New DataItemFieldDefinition("ENDDATE", ItemDataTypes.dtDate, Nothing, "", Nothing, 1, False, 0, False, False),
            New DataItemFieldDefinition("INTERVAL", ItemDataTypes.dtInteger, Nothing, "", Nothing, 1, False, 0, False, False),
            New DataItemFieldDefinition("INTERVALTYPE", ItemDataTypes.dtString, Nothing, "", Nothing, 1, False, 1, False, False),
            New DataItemFieldDefinition("MONTHEND", ItemDataTypes.dtString, Nothing, "", Nothing, 1, False, 1, False, False),
            New DataItemFieldDefinition("NUMOCCUR", ItemDataTypes.dtInteger, Nothing, "", Nothing, 1, False, 0, False, False),
            New DataItemFieldDefinition("PERIODTYPE", ItemDataTypes.dtInteger, Nothing, "", Nothing, 1, False, 0, False, False),
            New DataItemFieldDefinition("SOURCETYPE", ItemDataTypes.dtString, Nothing, "", Nothing, 1, False, 4, False, False),
            New DataItemFieldDefinition("STARTDATE", ItemDataTypes.dtDate, Nothing, "", Nothing, 1, False, 0, False, False),
            New DataItemFieldDefinition("TARGETSTATUS", ItemDataTypes.dtString, Nothing, "", Nothing, 1, False, 10, False, False),
            New DataItemFieldDefinition("TARGETTYPE", ItemDataTypes.dtString, Nothing, "", Nothing, 1, False, 4, False, False),
            New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, Nothing, "", Nothing, 1, False, 40, True, False)
            }

    ' Each object expositor should include an appropriate LoadData procedure
    Protected Overrides Sub LoadData(ByVal index As Integer)

        ' -------------------------------------------------------------------
        ' Loads values from table into internal storage
        ' -------------------------------------------------------------------
        Dim QueryIndex As Integer

        With Me

            ' Only if state addressing the required read action has not been tested
            If TheCurrentState <> DataStates.PSFDS_NEW AndAlso
               TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then

                ' A recurring document with no key is treated as new, and no database read is
                ' attempted.
                If Not KeyHasBeenSet Then
                    TheCurrentState = DataStates.PSFDS_NEW
                    Exit Sub
                End If

                Try

                    ' Fields with Query zero or less trigger query 1 only until the state has been
                    ' tested, as in the period item.
                    QueryIndex = MyFieldDefinitions(index).Query
                    If QueryIndex <= 0 Then
                        If TheStateHasBeenTested Then Exit Sub
                        QueryIndex = 1
                    End If

                    Using SearchHelper = New MelretixSqlHelper(TheDatabase)

                        SearchHelper.AddStatement()
                        SearchHelper.NoTableLocks = True
                        SearchHelper.AddTable("[M_DOCRECUR]")
                        SearchHelper.SetLimit(1)
                        SearchHelper.AddStatementPredicate(TheKey)

                        OnLoadData(QueryIndex, SearchHelper)

                    End Using

                Catch ex As Exception
                    ' Failures are traced and recorded as PSFDS_ERROR instead of propagating to
                    ' the caller.
                    CUtils.TraceException(ex)
                    TheCurrentState = DataStates.PSFDS_ERROR
                End Try

            End If

        End With
    End Sub

    ' Each object expositor should include an appropriate procedure to set the
    ' internal key, based on the predicates (i.e. fields and values) in the 
    ' search helper
    Protected Overrides Sub SetKeyFromData()
        ' Called when key is not explicitly set
        ' -------------------------------------
        With Me
            If .FieldHasValue(0) Then
                ' NAME is the only key field for M_DOCRECUR. With NAME empty the key is cleared
                ' and LoadData treats the item as new.
                TheKey = "[NAME]=" & CUtils.QuoteForSQL(.FieldValueAsString(0))
                Exit Sub
            End If
            TheKey = String.Empty
        End With

    End Sub

    ' Use the relevant associated object property to return the associated
    ' object.
    Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
        ' Returns Associated MELRETIX.NET Item for specified data type
        Select Case typeOfData
            Case DataTypes.PSFDT_DOCUMENT
                ' The source document is cached in m_SrcDoc and looked up by its type (SOURCETYPE)
                ' and number (DOCNUM). It is released when DOCNUM, SOURCETYPE or the item data
                ' changes.
                Return GetDocumentDataItem(m_SrcDoc, PSFCI_RecurringDocument.FieldIndices.ciSourceType, FieldIndices.ciDocNum, Integer.MinValue)
        End Select

        Return MyBase.AssocItem(typeOfData)

    End Function
    Private Sub PSFCI_RecurringDocument_OnClearData(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.DataCleared
        ' Releasing the cached source document here stops it from outliving the data it was looked
        ' up from.
        FreeObject(m_SrcDoc)
    End Sub
    ' Each object expositor should include an FieldIndices enumeration to define
    ' properties.  
    ' Note FieldCount is defined last in order
    ' Add aliases in this enum if required

    <System.Runtime.InteropServices.ComVisibleAttribute(false)>
    Public Enum FieldIndices
        ciName
        ciDocNum
        ciEndDate
        ciInterval
        ciIntervalType
        ciMonthEnd
        ciNumOccur
        ciPeriodType
        ciSourceType
        ciStartDate
        ciTargetStatus
        ciTargetType
        ciTitle
        ''' <summary>
        ''' FieldCount must equal the 13 entries in MyFieldDefinitions, because the static helpers
        ''' use it as their bound.
        ''' </summary>
        FieldCount
    End Enum
    ''' <summary>
    '''  OnValueSet - Handled in this item class to ensure implicit behaviours
    ''' </summary>
    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles MyBase.ValueSet
        With Me
            Select Case e.FieldIndex
                Case FieldIndices.ciDocNum
                    ' The cached source document was found using DOCNUM, so it is released here
                    ' and AssocItem fetches it again with the new number.
                    FreeObject(m_SrcDoc)

                Case FieldIndices.ciIntervalType
                    ' INTERVALTYPE is limited to one of the letters in "DWMY", with "M" used when
                    ' the value is not one of them.
                    .ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(.ValueArray(e.FieldIndex), "DWMY", "M")

                Case FieldIndices.ciMonthEnd
                    ' MONTHEND is always stored as "Y" or "N". Any value that converts to True
                    ' becomes "Y" and everything else becomes "N".
                    .ValueArray(e.FieldIndex) = If(CUtils.VarAsBool(.ValueArray(e.FieldIndex)), "Y", "N")

                Case FieldIndices.ciEndDate, FieldIndices.ciInterval

                Case FieldIndices.ciSourceType
                    ' SOURCETYPE selects the document type used by AssocItem, so the cached source
                    ' document is released here as well.
                    FreeObject(m_SrcDoc)

            End Select
        End With

    End Sub

    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        ''' <summary>
        '''   Returns an array containing field definitions for the object.
        ''' </summary><value>An array of such definitions for the fields associated with a single
        ''' class instance</value>
        ''' 
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' Returns name of a field with given index
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return "??"

        Dim fldName = MyFieldDefinitions(fieldIndex).Field

        Return fldName
    End Function

    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        ' Returns index of a field if found from given name
        For Index = 0 To FieldCount - 1
            ' Matching ignores case. A name that matches no field returns -1.
            If String.Compare(MyFieldDefinitions(Index).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return Index
            End If
        Next

        Return -1

    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Returns readonly status of a field with given index
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function
    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        ' Returns data type of a field with given index
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function
    Public Shared Shadows ReadOnly Property ItemDataType() As DataTypes
        ''' <summary>
        '''   Returns the type of the defined object
        ''' </summary>
        ''' <value>A value from <see cref="DataTypes"/> enumeration</value>
        Get
            Return MyType
        End Get
    End Property
End Class
''' <summary>
'''   PSFCL_RecurringDocuments  is a collection of  PSFCI_RecurringDocument  items.
''' </summary>
''' <remarks>
'''   Inherits behaviour from <see cref="MELRETIXDataListBase"/>.<br/>
'''   <br/>
'''   Call <see cref="MELRETIXDataListBase.LoadData">LoadData()</see> to read a collection
'''   of  PSFCI_RecurringDocument  items from the database, or Call <see cref="MELRETIXDataListBase.ListItem">ListItem(nnn)</see>
'''   to return a specific object. Note that the Member Item() is the default
'''   member of all collection classes.<br/>
'''   <br/>
'''   For most objects, the <see cref="MELRETIXDataListBase.LoadData"/> code is 
'''   auto-generated. For objects that include specialist list functionality,
'''   the <see cref="MELRETIXDataListBase.LoadData"/> code may need to be hand-crafted.
'''   See individual class documentation for details of such implementations.
''' </remarks>
<System.Runtime.InteropServices.ComVisibleAttribute(false)>
Public Class PSFCL_RecurringDocuments
    Inherits MELRETIXDataListBase


    Private Shared ReadOnly Property TheItemType() As System.Type
        Get
            Return GetType(PSFCI_RecurringDocument)
        End Get

    End Property

    Protected Overrides Sub LoadData()
        With Me
            If .ListHasBeenLoaded Then Exit Sub

            ' Outside APPMODE_DIST the list is always empty but marked loaded, so callers see zero
            ' items and LoadData never queries the table.
            If TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                ' Object spawned causes too many problems in Report/Sales, REP4SG etc.
                .SetListSizeToZero()
                .MarkListAsLoaded()
                Exit Sub
            End If

            Try
                ' --------------------------------------------------------------------
                ' Reset collection to zero
                ' --------------------------------------------------------------------
                .SetListSizeToZero()

                ' --------------------------------------------------------------------
                ' Build SQL statement in SearchHelper
                ' --------------------------------------------------------------------

                Using SQL = New MelretixSqlHelper(.TheDatabase)

                    SQL.AddStatement()

                    ' We do not use table locks in this statement
                    SQL.NoTableLocks = True

                    ' Set length limitation....
                    If .MaxSize > 0 Then
                        ' A MaxSize of zero or less leaves the result unlimited.
                        SQL.SetLimit(.MaxSize)
                    End If
                    SQL.AddTable("[M_DOCRECUR]")

                    ' Set the base field list
                    SQL.AddField("[NAME],[TITLE],[TARGETTYPE],[DOCNUM]")

                    ' Add statement predicate based on TheStatement
                    If .KeyHasBeenSet Then SQL.AddStatementPredicate(.TheKey)

                    ' Add ORDER option from ListOrderSql
                    If Not String.IsNullOrWhiteSpace(.ListOrderSql) Then SQL.AddOrder(.ListOrderSql)

                    ' Apply default ordering if required
                    If Not .ApplyDefaultOrder(SQL) Then
                        ' Or add default ordering if defined here
                        SQL.AddOrder("[NAME]")
                    End If

                    ' Add extra fields for cache if requested
                    If .PreCache Then

                        ' Add fields required for cache to field list
                        SQL.AddField("[ENDDATE],[INTERVAL],[INTERVALTYPE],[MONTHEND],[NUMOCCUR],[PERIODTYPE],[SOURCETYPE],[STARTDATE],[TARGETSTATUS]")

                    End If

                    ' --------------------------------------------------------------------
                    ' Retrieve records
                    ' --------------------------------------------------------------------
                    Using DB = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)

                        Using Rdr = DB.GetReader(SQL)

                            .MarkListAsLoaded()

                            While Rdr.HasRows AndAlso Rdr.Read

                                ' Add to the list
                                With .AddNewItemToList

                                    ' --------------------------------------------------------------------
                                    ' Populate cached values.  This code should be copied for each cache value 
                                    ' to be loaded from the database
                                    ' --------------------------------------------------------------------
                                    .KeyData(0) = Rdr.GetValue(0) ' NAME
                                    ' Cache columns 1 to 3 must stay in the same order as the base
                                    ' AddField list and the bindings in CreateListItem.
                                    .KeyData(1) = Rdr.GetValue(1) ' TITLE
                                    .KeyData(2) = Rdr.GetValue(2) ' TARGETTYPE
                                    .KeyData(3) = Rdr.GetValue(3) ' DOCNUM

                                    ' --------------------------------------------------------------------
                                    ' Pre-Cache loading or merging with rep. fields
                                    ' --------------------------------------------------------------------
                                    If PreCache Then

                                        ' Add extra fields for cache if requested
                                        Dim DocItem = LastItemInList()
                                        With DocItem
                                            ' Reader columns 4 to 12 exist only when PreCache
                                            ' appended them after the four base fields. Their
                                            ' order must match that AddField string.
                                            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciEndDate, Rdr.GetValue(4))        ' ENDDATE
                                            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciInterval, Rdr.GetValue(5))       ' INTERVAL
                                            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciIntervalType, Rdr.GetValue(6))   ' INTERVALTYPE
                                            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciMonthEnd, Rdr.GetValue(7))       ' MONTHEND
                                            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciNumOccur, Rdr.GetValue(8))       ' NUMOCCUR
                                            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciPeriodType, Rdr.GetValue(9))     ' PERIODTYPE
                                            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciSourceType, Rdr.GetValue(10))    ' SOURCETYPE
                                            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciStartDate, Rdr.GetValue(11))     ' STARTDATE
                                            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciTargetStatus, Rdr.GetValue(12))  ' TARGETSTATUS
                                        End With

                                    End If

                                End With
                            End While
                        End Using
                    End Using

                End Using

            Catch ex As Exception
                CUtils.TraceException(ex)
            End Try

            ' This runs even after a failed read, so ListHasBeenLoaded blocks any retry until the
            ' list is reset.
            .MarkListAsLoaded()

        End With
    End Sub
    Protected Overrides Function CreateListItem(ByVal index As Integer) As NorriLia.IPSFNetDataItem

        ' Create a new item
        Dim NewItem As IPSFNetDataItem = New PSFCI_RecurringDocument

        ' Columns 0 to 3 follow the SELECT order NAME, TITLE, TARGETTYPE, DOCNUM, not the field
        ' definition order in which DOCNUM is field 1 and TITLE is field 12.
        InitialiseItemKeyField(NewItem, PSFCI_RecurringDocument.FieldIndices.ciName, index, 0)
        InitialiseItemKeyField(NewItem, PSFCI_RecurringDocument.FieldIndices.ciTitle, index, 1)
        InitialiseItemKeyField(NewItem, PSFCI_RecurringDocument.FieldIndices.ciTargetType, index, 2)
        InitialiseItemKeyField(NewItem, PSFCI_RecurringDocument.FieldIndices.ciDocNum, index, 3)
        Return NewItem


    End Function
    ''' <summary>
    ''' Provides default values for a new recurring entry.
    ''' Used in <see cref="MELRETIXDataListBase.AddNewItemToList"/>
    ''' </summary>
    ''' <param name="sender">A <see cref="PSFCL_RecurringDocuments"/> collection object</param>
    ''' <param name="e">The <see cref="MELRETIXDataItemBase"/> object being created</param>
    Private Shared Sub PSFCL_RecurringDocuments_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults

        With e.DataItem

            ' These defaults apply to every new item added through AddNewItemToList, whatever
            ' control created it.
            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciTitle, "New RI")
            ' "N" is one of the only two values _OnValueSet ever stores for MONTHEND.
            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciMonthEnd, "N")                'DEFAULT is not applied when field wasn't created through a PSFMX control (e.g. memo entries)
            ' "M" is also the value _OnValueSet falls back to for an INTERVALTYPE outside "DWMY",
            ' so a new item starts in the same state an invalid entry would be reset to.
            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciIntervalType, "M")            'DEFAULT is not applied when field wasn't created through a PSFMX control (e.g. memo entries)
            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciPeriodType, 0)
            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciTargetType, "SINV")
            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciSourceType, "QUOT")
            ' An INTERVAL of 1 together with INTERVALTYPE "M" gives a new entry a one-step
            ' monthly-type interval unless changed.
            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciInterval, 1)                  'DEFAULT is not applied when field wasn't created through a PSFMX control (e.g. memo entries)
            .InitValue(PSFCI_RecurringDocument.FieldIndices.ciNumOccur, 0)                  'DEFAULT is not applied when field wasn't created through a PSFMX control (e.g. memo entries)

        End With

    End Sub
End Class
