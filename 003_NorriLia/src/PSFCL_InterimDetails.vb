' Loads a list of D_INTERIMDET rows in one query and builds a PSFCI_InterimDetail for an entry on
' request. LoadData always reads ID and DOC_ID into entry slots 0 and 1. With PreCache it also
' reads twelve detail columns and stores them on each new item by field index. Rows are filtered
' by TheKey when one is set, capped by MaxSize when positive, and ordered by ListOrderSql or else
' by ID. CreateListItem fills a new item's two key fields from the slots LoadData filled.
Imports MELRETIXNetDal
Imports System.Numerics


<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCL_InterimDetails
  Inherits MELRETIXDataListBase

  Public Sub New()
    MyBase.New()
  End Sub

  Private Shared ReadOnly Property TheItemType As Type
    Get
      Return GetType(PSFCI_InterimDetail)
    End Get
  End Property
  Protected Overrides Sub LoadData()


    ' Once marked loaded the list is not read again, even if the earlier read failed.
    If ListHasBeenLoaded Then
      Exit Sub
    End If


    Try

      SetListSizeToZero()


      Using hlp = New MelretixSqlHelper(TheDatabase)


        hlp.AddStatement()

        hlp.NoTableLocks = True


        If MaxSize > 0 Then
          hlp.SetLimit(MaxSize)
        End If


        hlp.AddTable("[D_INTERIMDET]")


        ' ID and DOC_ID always come first in the select, as slots 0 and 1, which CreateListItem
        ' reads back.
        hlp.AddField("[ID],[DOC_ID]")


        If KeyHasBeenSet() Then
          hlp.AddStatementPredicate(TheKey)
        End If


        If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
          hlp.AddOrder(ListOrderSql)
        Else
          ' Without a caller-supplied order, rows come back in ID order.
          hlp.AddOrder("[ID]")
        End If

        If PreCache Then
          ' This column order, not the enum order, sets the reader positions 2 to 13 used below;
          ' for example, NOMINAL_ID is reader column 3 although ciNominalId is 13. COMMID is not
          ' pre-cached.
          hlp.AddField("[DETAILDATE],[NOMINAL_ID],[ACCOUNT_ID],[INFO1],[INFO2],[INFO3],[INFO4],[QUANTITY],[ITEMVALUE],[VATRATE],[LINETYPE],[TAXTYPE]")
        End If


        Using melretixDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)


          Using theReader = melretixDal.GetReader(hlp)


            MarkListAsLoaded()


            ' Each row adds an entry with its two key values; with PreCache the remaining columns
            ' are stored on the last added item by field index.
            Do While theReader.HasRows AndAlso theReader.Read()

              Dim listItem As MELRETIXDataListBase.DataListItem = AddNewItemToList()

              listItem(0) = theReader.GetValue(0)
              listItem(1) = theReader.GetValue(1)

              If PreCache Then
                With LastItemInList()
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciDetailDate, theReader.GetValue(2))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciNominalId, theReader.GetValue(3))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciAccountId, theReader.GetValue(4))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciInfo1, theReader.GetValue(5))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciInfo2, theReader.GetValue(6))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciInfo3, theReader.GetValue(7))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciInfo4, theReader.GetValue(8))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciQuantity, theReader.GetValue(9))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciItemValue, theReader.GetValue(10))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciVatRate, theReader.GetValue(11))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciLineType, theReader.GetValue(12))
                  .ISV(PSFCI_InterimDetail.FieldIndices.ciTaxType, theReader.GetValue(13))
                End With
              End If


            Loop


          End Using


        End Using


      End Using

    Catch ex As Exception
      CUtils.TraceException(ex)
    End Try

    ' Marks the list loaded even when the read failed and the exception was only traced.
    MarkListAsLoaded()


  End Sub


  Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem


    Dim retVal As IPSFNetDataItem

    retVal = New PSFCI_InterimDetail

    ' Slots 0 and 1 hold ID and DOC_ID as read in LoadData.
    InitialiseItemKeyField(retVal, PSFCI_InterimDetail.FieldIndices.ciId, index, 0)
    InitialiseItemKeyField(retVal, PSFCI_InterimDetail.FieldIndices.ciDocId, index, 1)

    Return retVal


  End Function


End Class
