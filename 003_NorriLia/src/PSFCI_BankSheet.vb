' Represents one bank sheet: the D_BANKDETS rows that share an account and sheet number. VALUE is
' summed over those rows, and OPENING is the sum of the earlier sheets on the same account.
' LoadData fetches fields on demand with a one-row query built from the key that SetKeyFromData
' produces. The detail rows sit in a child list that is built lazily and keyed like the sheet, and
' deletion, clearing, modification checks and XML output go through that list.
Imports NorriLiaPrivate

''' <summary>
''' Bank sheet information
''' </summary>
''' <remarks>
''' Note - line items do not have unique keys so care must be taken when changing this.
''' </remarks>

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_BankSheet
    Inherits MELRETIXDataItemBase

#Region "Declarations"


    ''' <summary>
    ''' The data type that this item implements
    ''' </summary>

    Friend Const MyType As NorriLia.DataTypes = NorriLia.DataTypes.PSFDT_BANKSHEET

    ''' <summary>
    ''' Constants that define the fields in this item
    ''' </summary>

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ''' <summary>
        ''' The order must match MyFieldDefinitions because these values index that array, and
        ''' FieldCount stays last so the shared FieldCount property (names minus one) gives 4.
        ''' </summary>
        ciBankAcct
        ciSheetNum
        ciValue
        ciOpening
        FieldCount
    End Enum

    ''' <summary>
    ''' Collection of field definitions. 
    ''' </summary>

    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
     {New DataItemFieldDefinition("BANKACCT", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, True), _
      New DataItemFieldDefinition("SHEETNUM", ItemDataTypes.dtInteger, "", "", "", 0, False, 0, True, False), _
      New DataItemFieldDefinition("VALUE", ItemDataTypes.dtDecimal, "SUM(VALUE) VALUE", "SUM(VALUE) VALUE", "SUM(VALUE) VALUE", 1, True, 0, False, True), _
      New DataItemFieldDefinition("OPENING", ItemDataTypes.dtDecimal, "DYN", "DYN", "DYN", 2, True, 0, False, True)}


    ''' <summary>
    ''' Child list of this sheet's detail rows; it is Nothing until __GetDetails first builds it and
    ''' again after DataCleared frees it.
    ''' </summary>
    Private m_Details As IPSFNetDataList

#End Region

#Region "Object initialisation"
    Public Sub New()
    End Sub

#End Region

#Region "Data Handling Functions"

    ''' <summary>
    ''' custom data load
    ''' </summary>
    ''' <param name="index">The index to use</param>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        ' New or unavailable items have nothing to fetch, and an item without a key cannot be
        ' located, so it is treated as new.
        If TheCurrentState = NorriLia.DataStates.PSFDS_NEW OrElse TheCurrentState = NorriLia.DataStates.PSFDS_UNAVAILABLE Then
            Exit Sub
        End If
        If Not KeyHasBeenSet Then
            TheCurrentState = NorriLia.DataStates.PSFDS_NEW
            Exit Sub
        End If

        Try
            ' Fields with the same query number load together; the key fields have query 0, so
            ' they trigger a load with the VALUE query (1) only while the state is untested.
            Dim nQueryType As Integer = MyFieldDefinitions(index).Query
            If nQueryType <= 0 Then
                If TheStateHasBeenTested Then Exit Sub
                nQueryType = 1
            End If

            Using SqlBuilder As New MelretixSqlHelper(TheDatabase)
                SqlBuilder.AddStatement()

                SqlBuilder.NoTableLocks = True
                SqlBuilder.AddTable("[D_BANKDETS]")
                SqlBuilder.SetLimit(1)

                SqlBuilder.AddStatementPredicate(TheKey)
                SqlBuilder.AddOrder("[BANKACCT],[SHEETNUM]", False, True)

                OnLoadData(nQueryType, SqlBuilder)

            End Using

        Catch ex As Exception
            ' A failed load is traced and leaves the item in the error state instead of throwing.
            CUtils.TraceException(ex)
            TheCurrentState = NorriLia.DataStates.PSFDS_ERROR
        End Try

    End Sub


    ''' <summary>
    ''' Work out key as string
    ''' </summary>
    Protected Overrides Sub SetKeyFromData()

        ' A sheet is identified by the account and sheet number together, e.g. account ABC sheet 3
        ' gives [BANKACCT]= quoted ABC AND [SHEETNUM]=3; if either is missing the key is empty.
        If FieldHasValue(FieldIndices.ciBankAcct) AndAlso _
            FieldHasValue(FieldIndices.ciSheetNum) Then

            TheKey = String.Format("[BANKACCT]={0} AND [SHEETNUM]={1}", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciBankAcct)), FieldValueAsInteger(FieldIndices.ciSheetNum))

        Else
            TheKey = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Deleting a sheet marks every row in its detail list deleted, building the list first if
    ''' needed.
    ''' </summary>
    Private Sub PSFCI_BankSheet_OnMarkDeleted(ByVal Sender As Object, ByVal e As System.EventArgs) Handles Me.MarkedAsDeleted
        __GetDetails().MarkAllDeleted()
    End Sub

    ''' <summary>
    ''' Stops watching the child list before freeing it, so the next __GetDetails call rebuilds it
    ''' from the current key.
    ''' </summary>
    Private Sub PSFCI_BankSheet_OnClearData(ByVal Sender As Object, ByVal e As System.EventArgs) Handles Me.DataCleared
        MonitorChildPropertyChanged(m_Details, False)
        FreeObject(m_Details)
    End Sub

    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get

            ' Unsaved detail changes count as changes to the sheet, but an unbuilt detail list is
            ' not loaded just to check.
            If MyBase.IsModified Then Return True
            If m_Details IsNot Nothing AndAlso m_Details.Modified Then Return True

            Return False

        End Get
    End Property

    Protected Overrides Function AssocList(ByVal typeOfData As NorriLia.DataTypes) As NorriLia.IPSFNetDataList
        Select Case typeOfData
            Case DataTypes.PSFDT_BANKDETAIL
                Return __GetDetails()
            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function

    Protected Overrides Function GetDatabaseFieldSql(ByVal fieldIndex As Integer) As String
        Select Case fieldIndex
            ' OPENING is a correlated subquery that sums VALUE over the rows of the same account
            ' with a lower sheet number, and ISNULL makes it 0 when there are none; e.g. sheets 1
            ' and 2 totalling 100 and 50 give sheet 3 an opening of 150 and sheet 1 an opening of
            ' 0.
            Case FieldIndices.ciOpening
                Return String.Format("ISNULL((SELECT SUM([X].[VALUE]) FROM [{0}]..[D_BANKDETS] [X] WITH (NOLOCK) WHERE [X].[BANKACCT]=[D_BANKDETS].[BANKACCT] AND [X].[SHEETNUM]<[D_BANKDETS].[SHEETNUM]),0) [OPENING]", TheDatabase)
            Case Else
                Return MyBase.GetDatabaseFieldSql(fieldIndex)
        End Select
    End Function

    Protected Overrides Sub GetChildXmlData(ByVal xmlParent As System.Xml.XmlElement, ByVal forTemplate As Boolean)
        ' Goes through AssocList so the detail list is built before its XML is embedded under this
        ' sheet's element.
        CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_BANKDETAIL), IPSFSerialiseXml).XmlData(forTemplate))
    End Sub

#End Region

#Region "Assoc lists and Sub objects"
    Private Function __GetDetails() As IPSFNetDataList

        If m_Details IsNot Nothing Then Return m_Details

        Try
            m_Details = NewDataList(GetType(PSFCL_BankDetails))
            m_Details.PreCache = True

            ' A sheet not yet in the database gets the always-false predicate 1=0, so its detail
            ' list starts empty.
            If Not IsDataExisting Then
                m_Details.Key = "1=0"
            Else
                ' The sheet number may not be loaded yet, and loading through the account field
                ' (query 0) fetches it before the key, which mirrors SetKeyFromData, is built.
                If Not FieldHasValue(FieldIndices.ciSheetNum) Then LoadData(FieldIndices.ciBankAcct)
                m_Details.Key = String.Format("[BANKACCT]={0} AND [SHEETNUM]={1}", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciBankAcct)), FieldValueAsInteger(FieldIndices.ciSheetNum))
            End If
        Catch ex As Exception
            ' On failure the list is dropped and Nothing is returned; because m_Details stays
            ' Nothing, the next call tries to build it again.
            CUtils.TraceException(ex)
            m_Details = Nothing
        Finally
            MonitorChildPropertyChanged(m_Details, True)
        End Try

        Return m_Details

    End Function
#End Region

#Region "Scanned property handlers"

    ''' <summary>
    ''' Object's count of fields
    ''' </summary>
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            ' Subtracts the trailing FieldCount enum member, giving 4 for the four defined fields.
            Return [Enum].GetNames(GetType(FieldIndices)).Length - 1
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    ''' <summary>
    ''' Return a field's name by index
    ''' </summary>
    ''' <param name="fieldIndex">index</param>
    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return "??"
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    ''' <summary>
    ''' Return a field's index by name
    ''' </summary>
    ''' <param name="fieldName">name to request index of</param>
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        ' The name match ignores case, e.g. value finds VALUE at index 2, and unknown names give
        ' -1.
        For index As Integer = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(index).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return index
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Is the field identified by its index readonly?
    ''' </summary>
    ''' <param name="fieldIndex">The index</param>
    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Out-of-range indices are treated as read-only.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    ''' <summary>
    ''' Return a data item defined datatype
    ''' </summary>
    ''' <param name="fieldIndex">The index of the field you are interested in</param>
    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    ''' <summary>
    ''' Scanned property from DataItemBase class
    ''' </summary>
    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return DataTypes.PSFDT_BANKSHEET
        End Get
    End Property


#End Region

End Class
