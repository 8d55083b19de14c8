' Loads a list of M_KEYS rows in one query and builds a PSFCI_Index for an entry on request.
' LoadData always reads ID, KEYNAME and TITLE into entry slots 0 to 2. It adds the remaining key
' columns when PreCache is set, filters by TheKey when one is set, and orders by ListOrderSql or
' else by KEYNAME. CreateListItem fills a new item's key fields from those same slots, and the
' SetItemDefaults handler gives new items fixed starting values for three fields.
Imports MELRETIXNetDal
Imports System.Numerics


<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCL_Indices
  Inherits MELRETIXDataListBase


  Public Sub New()
    MyBase.New()
  End Sub


  Private Shared ReadOnly Property TheItemType As Type
    Get
      Return GetType(PSFCI_Index)
    End Get
  End Property


  Protected Overrides Sub LoadData()


    ' Once the list is marked loaded it is not read again; the mark after the Try runs even after
    ' a caught error, so a failed read is not retried.
    If ListHasBeenLoaded Then
      Exit Sub
    End If


    Try


      SetListSizeToZero()


      Using hlp = New MelretixSqlHelper(TheDatabase)


        hlp.AddStatement()

        hlp.NoTableLocks = True


        ' A MaxSize of 0 or less means no row limit.
        If MaxSize > 0 Then
          hlp.SetLimit(MaxSize)
        End If


        hlp.AddTable("[M_KEYS]")


        hlp.AddField("[ID],[KEYNAME],[TITLE]")


        If KeyHasBeenSet() Then
          hlp.AddStatementPredicate(TheKey)
        End If


        If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
          hlp.AddOrder(ListOrderSql)
        Else
          hlp.AddOrder("[KEYNAME]")
        End If


        If PreCache Then
          ' These columns come after the first three in the select, which is why they are read at
          ' reader positions 3 to 6.
          hlp.AddField("[KEYLEDGER],[KEYVALUE],[KEYENTRIES],[KEYSTATE]")
        End If


        Using melretixDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)


          Using theReader = melretixDal.GetReader(hlp)


            MarkListAsLoaded()


            ' HasRows guards Read on an empty result; each row becomes one entry holding the three
            ' key columns.
            Do While theReader.HasRows AndAlso theReader.Read()

              Dim listItem As MELRETIXDataListBase.DataListItem = AddNewItemToList()

              listItem(0) = theReader.GetValue(0)
              listItem(1) = theReader.GetValue(1)
              listItem(2) = theReader.GetValue(2)

              If PreCache Then
                With LastItemInList()
                  .InitValue(PSFCI_Index.FieldIndices.ciKeyLedger, theReader.GetValue(3))
                  .InitValue(PSFCI_Index.FieldIndices.ciKeyValue, theReader.GetValue(4))
                  .InitValue(PSFCI_Index.FieldIndices.ciKeyEntries, theReader.GetValue(5))
                  .InitValue(PSFCI_Index.FieldIndices.ciKeyState, theReader.GetValue(6))
                End With
              End If


            Loop


          End Using


        End Using


      End Using


    Catch ex As Exception
      CUtils.TraceException(ex)
    End Try


    MarkListAsLoaded()


  End Sub


  Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem


    Dim retVal As IPSFNetDataItem


    retVal = New PSFCI_Index


    ' The last argument is the entry slot filled in LoadData: 0 for ID, 1 for KEYNAME and 2 for
    ' TITLE.
    InitialiseItemKeyField(retVal, PSFCI_Index.FieldIndices.ciId, index, 0)
    InitialiseItemKeyField(retVal, PSFCI_Index.FieldIndices.ciKeyName, index, 1)
    InitialiseItemKeyField(retVal, PSFCI_Index.FieldIndices.ciTitle, index, 2)


    Return retVal


  End Function


  ''' <summary>
  ''' New items start with KEYVALUE, KEYENTRIES and KEYSTATE set to these literal values.
  ''' </summary>
  Private Shared Sub PSFCL_Indices_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults


    With e.DataItem
      .InitValue(PSFCI_Index.FieldIndices.ciKeyValue, "C")
      .InitValue(PSFCI_Index.FieldIndices.ciKeyEntries, "M")
      .InitValue(PSFCI_Index.FieldIndices.ciKeyState, "O")
    End With


  End Sub


End Class
