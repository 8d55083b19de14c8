''' <summary>
''' Represents one row of a document-analysis values table as a data item with ID, detail ID,
''' userfield ID and value fields. FromHold selects the hold or live table by name. LoadData marks
''' the item UNAVAILABLE outside the ACC and PURCH app modes. Otherwise it queries the single row
''' matching the "[ID]=n" key that SetKeyFromData builds. AssocItem serves the related userfield
''' definition through the m_UserFieldDefinition cache. That cache is freed whenever data is cleared
''' or the userfield ID is set, so the definition can be looked up again for the current row. The
''' shared helpers read the field table in the same way as the other data items.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_DAUserfieldValue
    Inherits MELRETIXDataItemBase

    Friend Const MyType As DataTypes = DataTypes.PSFDT_DA_USERFIELD_VALUE

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ciId = 0
        ciDetailId
        ciUserfieldId
        ciValue
        FieldCount
    End Enum

    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
    { _
            New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True), _
            New DataItemFieldDefinition("DETAIL_ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True), _
            New DataItemFieldDefinition("USERFIELD_ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True), _
            New DataItemFieldDefinition("VALUE", ItemDataTypes.dtString, "USERFIELD_VALUE", "USERFIELD_VALUE", "USERFIELD_VALUE", 1, False, 256, False, False) _
    }

    ''' <summary>
    ''' Cached userfield definition item. It is passed to GetUserfieldDefinitionDataItem by
    ''' AssocItem and released by the DataCleared and ValueSet handlers.
    ''' </summary>
    Private m_UserFieldDefinition As IPSFNetDataItem

    Protected Overrides Sub LoadData(ByVal index As Integer)
        Dim qryNumber As Integer

        If Me.TheCurrentState <> DataStates.PSFDS_NEW AndAlso Me.TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then

            ' Normally checks on appmode can be done before loading a list 
            ' - we check in the data item as well, because these data items 
            ' might be used to update DocAnalysis in UIS where we know we 
            ' have a document to update.

            If (Me.TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC) AndAlso (Me.TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_PURCH) Then
                Me.TheCurrentState = DataStates.PSFDS_UNAVAILABLE
                Return
            End If


            If Me.KeyHasBeenSet Then

                Try

                    ' If the requested field's definition has no query, loading stops once the
                    ' state has been tested. Otherwise query 1 runs so the first load still
                    ' happens.
                    qryNumber = MyFieldDefinitions(index).Query
                    If (qryNumber <= 0) Then
                        If (Me.TheStateHasBeenTested) Then
                            Return
                        Else
                            qryNumber = 1
                        End If
                    End If

                    ' For this, we can always use a query as the index
                    ' because by definition it is the unique key of the
                    ' row, so cannot match any other row, so no need to
                    ' check anything else is valid.

                    Using mySqlHelper As New MelretixSqlHelper(TheDatabase)

                        mySqlHelper.AddStatement()
                        mySqlHelper.NoTableLocks = True

                        ' The list class uses the same FromHold choice, so list rows and their
                        ' items read the same table.
                        If Me.FromHold Then
                            mySqlHelper.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DA_VALUES_HOLD))
                        Else
                            mySqlHelper.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DA_VALUES))
                        End If
                        ' With the key predicate, at most the one row for this ID is returned.
                        mySqlHelper.SetLimit(1)

                        mySqlHelper.AddStatementPredicate(Me.TheKey)

                        ' Run the query
                        MyBase.OnLoadData(qryNumber, mySqlHelper)

                    End Using

                Catch myException As Exception

                    ' Exceptions are traced and surface only as the ERROR state.
                    CUtils.TraceException(myException)
                    Me.TheCurrentState = DataStates.PSFDS_ERROR

                End Try

            Else
                ' No key means no row to read, so the item is treated as new.
                Me.TheCurrentState = DataStates.PSFDS_NEW
            End If
        End If

    End Sub

    Protected Overrides Sub SetKeyFromData()
        If Me.FieldHasValue(CInt(PSFCI_DAUserfieldValue.FieldIndices.ciId)) Then
            ' For example, an ID of 7 gives "[ID]=7"; without an ID the key is empty.
            Me.TheKey = "[ID]=" & MyBase.FieldValueAsString(CInt(PSFCI_DAUserfieldValue.FieldIndices.ciId))
        Else
            Me.TheKey = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Clearing the data drops the cached definition so it is not reused for a different row.
    ''' </summary>
    Private Sub PSFCI_DAUserfieldValue_OnClearData(Sender As Object, e As EventArgs) Handles MyBase.DataCleared
        MELRETIXDataItemBase.FreeObject(Me.m_UserFieldDefinition)
    End Sub

    Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
        Dim myItem As IPSFNetDataItem

        ' Only PSFDT_USERFIELDDEF is handled here; every other type is delegated to the base
        ' class.
        Select Case typeOfData

            Case DataTypes.PSFDT_USERFIELDDEF
                ' The definition is found from this item's ciUserfieldId value, and the cache
                ' field is passed in with it.
                myItem = Me.GetUserfieldDefinitionDataItem(Me.m_UserFieldDefinition, PSFCI_DAUserfieldValue.FieldIndices.ciUserfieldId)

            Case Else
                myItem = MyBase.AssocItem(typeOfData)

        End Select

        Return myItem
    End Function
    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles MyBase.ValueSet
        Select Case e.FieldIndex
            Case FieldIndices.ciUserfieldId
                ' A new userfield ID frees the cached definition so the one for the previous ID is
                ' not kept.
                MELRETIXDataItemBase.FreeObject(Me.m_UserFieldDefinition)
        End Select
    End Sub

    Public Shared ReadOnly Property FieldCount As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String

        Dim OutStr As String
        ' Out-of-range indices return "??" instead of throwing.
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            OutStr = "??"
        Else
            OutStr = MyFieldDefinitions(fieldIndex).Field
        End If

        Return OutStr
    End Function

    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        Dim Idx As Integer
        ' Case-insensitive ordinal match, so "userfield_id" returns 2; unmatched names return -1.
        For Idx = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(Idx).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return Idx
            End If
        Next Idx

        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Unknown indices count as read-only.
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            Return True
        Else
            Return MyFieldDefinitions(fieldIndex).Readonly
        End If
    End Function


    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        ' Unknown indices are reported as strings.
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            Return ItemDataTypes.dtString
        Else
            Return MyFieldDefinitions(fieldIndex).Type
        End If
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property

End Class
