' Lists bank sheets by grouping D_BANKDETS rows into one entry per account and sheet number, with
' VALUE summed per entry. LoadData stores the three columns as key data for each entry, and
' CreateListItem later turns that key data into PSFCI_BankSheet items.
Imports NorriLiaPrivate

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_BankSheets
    Inherits MELRETIXDataListBase

#Region "Declarations"


    Private Shared ReadOnly Property TheItemType() As System.Type
        Get
            Return GetType(PSFCI_BankSheet)
        End Get
    End Property

#End Region

#Region "Object initialisation"
    Public Sub New()
        MyBase.New()
    End Sub


#End Region


#Region "Data Handling Functions"
    Protected Overrides Sub LoadData()

        If ListHasBeenLoaded Then Exit Sub

        Try

            ' Earlier entries are cleared before reloading; a MaxSize of 0 or less means no row
            ' limit.
            SetListSizeToZero()

            Using SqlBuilder As New MelretixSqlHelper(TheDatabase)
                SqlBuilder.AddStatement()

                SqlBuilder.NoTableLocks = True
                If MaxSize > 0 Then SqlBuilder.SetLimit(MaxSize)

                SqlBuilder.AddTable("[D_BANKDETS]")
                ' The column order (account, sheet, summed value) must match the cursor positions
                ' 0, 1 and 2 read below.
                SqlBuilder.AddField(String.Format("[{0}],[{1}],SUM([{2}]) {2}", PSFCI_BankSheet.GetFieldName(PSFCI_BankSheet.FieldIndices.ciBankAcct), PSFCI_BankSheet.GetFieldName(PSFCI_BankSheet.FieldIndices.ciSheetNum), PSFCI_BankSheet.GetFieldName(PSFCI_BankSheet.FieldIndices.ciValue)))

                ' Without a key, the sheets of every account are listed.
                If KeyHasBeenSet Then SqlBuilder.AddStatementPredicate(TheKey)

                ' Both order calls use the same account and sheet columns and differ only in the
                ' last flag; keep them in step with the non-summed columns selected above.
                SqlBuilder.AddOrder(String.Format("[{0}],[{1}]", PSFCI_BankSheet.GetFieldName(PSFCI_BankSheet.FieldIndices.ciBankAcct), PSFCI_BankSheet.GetFieldName(PSFCI_BankSheet.FieldIndices.ciSheetNum)), False, True) '1
                SqlBuilder.AddOrder(String.Format("[{0}],[{1}]", PSFCI_BankSheet.GetFieldName(PSFCI_BankSheet.FieldIndices.ciBankAcct), PSFCI_BankSheet.GetFieldName(PSFCI_BankSheet.FieldIndices.ciSheetNum)), False, False) '2

                Using TheMELRETIXDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using TheCursor = TheMELRETIXDal.GetReader(SqlBuilder)

                        ' The list is marked loaded here and again after the Try, so a failed
                        ' query leaves whatever was read and later calls do not reload it.
                        MarkListAsLoaded()

                        Do While TheCursor.HasRows AndAlso TheCursor.Read()
                            With AddNewItemToList()
                                .KeyData(PSFCI_BankSheet.FieldIndices.ciBankAcct) = TheCursor.GetValue(0)
                                .KeyData(PSFCI_BankSheet.FieldIndices.ciSheetNum) = TheCursor.GetValue(1)
                                .KeyData(PSFCI_BankSheet.FieldIndices.ciValue) = TheCursor.GetValue(2)
                            End With
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try

        MarkListAsLoaded()

    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim newItem As IPSFNetDataItem

        newItem = New PSFCI_BankSheet
        ' Each field is copied from the entry's stored key data at the same field index LoadData
        ' used.
        InitialiseItemKeyField(newItem, PSFCI_BankSheet.FieldIndices.ciBankAcct, index, PSFCI_BankSheet.FieldIndices.ciBankAcct)
        InitialiseItemKeyField(newItem, PSFCI_BankSheet.FieldIndices.ciSheetNum, index, PSFCI_BankSheet.FieldIndices.ciSheetNum)
        InitialiseItemKeyField(newItem, PSFCI_BankSheet.FieldIndices.ciValue, index, PSFCI_BankSheet.FieldIndices.ciValue)

        Return newItem

    End Function

#End Region

End Class
