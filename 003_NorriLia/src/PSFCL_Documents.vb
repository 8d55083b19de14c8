' Loads a list of document headers from the live or hold documents table, filtered by company and
' the list key. Each list entry stores the document's ID, type and number. CreateListItem turns
' those three values into a keyed PSFCI_Document when an item is needed. When PreCache is on,
' LoadData also reads columns chosen by the application mode and writes them into each item, so
' those fields need no later query.
Option Explicit On
Option Strict On

'********************************************************************
'Description:   Document List object
'Path:          $/V6/Components/MELRETIXNetDataObjects
'$NoKeywords: $
'********************************************************************
Imports System.ComponentModel
Imports MELRETIXNetSystem

<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_Documents
    Inherits MELRETIXDataListBase

#Region "Private Methods"

    ''' <summary>
    ''' Runs the query only once per load state. The list is emptied first, then filled in the key
    ''' order given by ListOrderSql, or by type and number when that is blank.
    ''' </summary>
    Protected Overrides Sub LoadData()
        If Me.LoadingSuspended Then Exit Sub
        If Me.ListHasBeenLoaded = False Then
            Try
                Me.SetListSizeToZero()
                Using listSql As New MelretixSqlHelper(TheDatabase)
                    listSql.AddStatement()
                    listSql.NoTableLocks = True
                    ' A MaxSize of zero or less leaves the query unlimited.
                    If MaxSize > 0 Then listSql.SetLimit(MaxSize)
                    If FromHold Then
                        listSql.AddTable(TableName(TableNames.TBL_DOCS_HOLD), "[D]")
                    Else
                        listSql.AddTable(TableName(TableNames.TBL_DOCS), "[D]")
                    End If
                    listSql.AddField("[D].[ID],[D].[DOCTYPE],[D].[DOCNUM]")
                    listSql.AddCompanyPredicate(TheCompany, "[D]")
                    If Me.KeyHasBeenSet Then listSql.AddStatementPredicate(TheKey)
                    If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                        listSql.AddOrder(ListOrderSql)
                    Else
                        listSql.AddOrder("[D].[DOCTYPE],[D].[DOCNUM]")
                    End If
                    ' Reader ordinals follow the AddField order. Positions 0 to 2 hold the key, 3
                    ' to 6 the common columns, and 7 onward the mode-specific ones. In purchase
                    ' mode, for example, 7 to 11 are nominal, account, amount, POPSTATUS and
                    ' UPCOUNT.
                    If PreCache Then
                        listSql.AddField("[D].[DOCDATE],[D].[INPUTDATE],[D].[INPUTTIME],[D].[USERID]")
                        Select Case TheAppMode
                            Case AppModes.APPMODE_ACC
                                listSql.AddField("[D].[YEARCODE],[D].[PERIOD],[D].[CURRENCY]")                                   ' ACCOUNTS

                            Case AppModes.APPMODE_DIST
                                listSql.AddField("[D].[NOMINAL],[D].[ACCOUNT],[D].[SOPSTATUS],[D].[UPCOUNT]")                   ' DISTRIBUTION

                            Case AppModes.APPMODE_PURCH
                                listSql.AddField("[D].[NOMINAL],[D].[ACCOUNT],[D].[AMOUNT],[D].[POPSTATUS],[D].[UPCOUNT]")      ' PURCHASES

                        End Select
                    End If
                    Using melretixDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using dr As IDalDataReader = melretixDal.GetReader(listSql)
                            ' Marking the list loaded before reading means the loop's
                            ' AddNewItemToList and LastItemInList calls do not start a nested
                            ' reload.
                            Me.MarkListAsLoaded()
                            While dr.HasRows AndAlso dr.Read
                                Dim newItem As DataListItem = Me.AddNewItemToList()
                                ' Slots 0, 1 and 2 are the same ones CreateListItem reads back for
                                ' the ID, type and number.
                                newItem(0) = dr.GetValue(0)
                                newItem(1) = dr.GetValue(1)
                                newItem(2) = dr.GetValue(2)
                                If PreCache Then
                                    With LastItemInList()
                                        .InitValue(PSFCI_Document.FieldIndices.ciDocDate, dr.GetValue(3))
                                        .InitValue(PSFCI_Document.FieldIndices.ciInputDate, dr.GetValue(4))
                                        .InitValue(PSFCI_Document.FieldIndices.ciInputTime, dr.GetValue(5))
                                        .InitValue(PSFCI_Document.FieldIndices.ciUserId, dr.GetValue(6))
                                        Select Case TheAppMode
                                            Case AppModes.APPMODE_ACC
                                                .InitValue(PSFCI_Document.FieldIndices.ciDocYear, dr.GetValue(7))
                                                .InitValue(PSFCI_Document.FieldIndices.ciDocPeriod, dr.GetValue(8))
                                                .InitValue(PSFCI_Document.FieldIndices.ciCurrency, dr.GetValue(9))

                                            Case AppModes.APPMODE_DIST
                                                .InitValue(PSFCI_Document.FieldIndices.ciNominal, dr.GetValue(7))
                                                .InitValue(PSFCI_Document.FieldIndices.ciAccount, dr.GetValue(8))
                                                .InitValue(PSFCI_Document.FieldIndices.ciOpStatus, dr.GetValue(9))
                                                .InitValue(PSFCI_Document.FieldIndices.ciUpCount, dr.GetValue(10))

                                            Case AppModes.APPMODE_PURCH
                                                .InitValue(PSFCI_Document.FieldIndices.ciNominal, dr.GetValue(7))
                                                .InitValue(PSFCI_Document.FieldIndices.ciAccount, dr.GetValue(8))
                                                .InitValue(PSFCI_Document.FieldIndices.ciAmount, dr.GetValue(9))
                                                .InitValue(PSFCI_Document.FieldIndices.ciOpStatus, dr.GetValue(10))
                                                .InitValue(PSFCI_Document.FieldIndices.ciUpCount, dr.GetValue(11))

                                        End Select
                                    End With
                                End If
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' Errors are traced and swallowed. The list keeps any rows already read and is
                ' still marked loaded below, so a failed load is not retried.
                Call CUtils.TraceException(ex)
            End Try

            ' Have completed the loading of data for this list
            Call Me.MarkListAsLoaded()
        End If
    End Sub

    ''' <summary>
    ''' Creates the document item for a list position and seeds its ID, type and number from slots 0
    ''' to 2 of that entry. This gives the item enough for SetKeyFromData to build its key. Hold
    ''' lists produce hold items.
    ''' </summary>
    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim di As IPSFNetDataItem = New PSFCI_Document()
        If FromHold Then di.FromHold = True
        Me.InitialiseItemKeyField(di, _
         PSFCI_Document.FieldIndices.ciId, _
         index, _
         0)
        Me.InitialiseItemKeyField(di, _
         PSFCI_Document.FieldIndices.ciDocType, _
         index, _
         1)
        Me.InitialiseItemKeyField(di, _
         PSFCI_Document.FieldIndices.ciDocNum, _
         index, _
         2)
        Return di
    End Function

#End Region

#Region " Shared methods and properties "

    Private Shared ReadOnly Property TheItemType() As System.Type
        Get
            Return GetType(PSFCI_Document)
        End Get
    End Property

#End Region

#Region " Private Event Handlers "

    Private Shared Sub PSFCL_Documents_OnSetItemDefaults(ByVal sender As Object, ByVal e As SetItemDefaultsEventArgs) Handles MyClass.SetItemDefaults
        ' New items start with field 1, the document number, set to -1.
        e.DataItem.InitValue(1, -1)
    End Sub

#End Region


End Class
