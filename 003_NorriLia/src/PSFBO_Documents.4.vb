' Keeps the cross-reference ledger and account columns on a saved document's detail rows in step
' with its lines, and only acts on a document in the OK state while the session is in the ACC app
' mode. It first looks for a detail line carrying both a cross-reference ledger and account, and
' does nothing if no account turns up. With cross-referencing switched off in the options, it
' clears both columns on all of the document's detail rows. Otherwise it rewrites them only when
' the line that matched the pair has had its account or nominal changed.
Imports MELRETIXLicenceClient.Licence
Imports System.Numerics

Partial Public Class PSFBO_Documents
  Inherits PSFBO_Documents_Base
  Implements IPSFBO_Authorisation, IPSFBO_Documents

  Private Sub FixXAccount(ByVal documentItem As IPSFNetDataItem)

    If documentItem.State = DataStates.PSFDS_OK AndAlso ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then

      Dim sLedger As String = String.Empty
      Dim sAcc As String = String.Empty
      'See if we have an matching ledger and account on any detail line...
      For Each detailItem As IPSFNetDataItem In documentItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
        sLedger = CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciXLedger)
        sAcc = CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciXAccount)
        ' If no line has both values, the last line's values are left behind, so sAcc can be set
        ' while sLedger is blank.
        If Not String.IsNullOrWhiteSpace(sLedger) AndAlso Not String.IsNullOrWhiteSpace(sAcc) Then Exit For
      Next
      'If we have an account...
      If Not String.IsNullOrWhiteSpace(sAcc) Then
        If Options.XRefMode = MELRETIXOpts_Documents.optXRefMode.None Then
          Using updt As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            updt.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
            updt.AddTable(PSFBO_Documents_Base.DetailTable)
            ' Rows are matched on the document's originally loaded Id, with Integer.MinValue used
            ' when there is none.
            updt.AddStatementPredicate("[DOC_ID]=" & updt.AddParameter(CUtils.DataOriginalValueAsInt(documentItem, PSFCI_Document.FieldIndices.ciId, Integer.MinValue)))
            ' The NULL literal is passed as the value itself, not as a parameter, so both columns
            ' are set to SQL NULL.
            updt.AddValue("[XLEDGER]", "NULL")
            updt.AddValue("[XACCOUNT]", "NULL")
            MELRETIXBusinessObjectBase.ExecQuery(updt)
          End Using
        Else
          'See if the account or nominal has changed on the matching line...
          Dim xAccHasChanged As Boolean = False
          For Each detailItem As IPSFNetDataItem In documentItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
            If detailItem.State = DataStates.PSFDS_OK Then
              ' Only lines in the OK state whose stored account and ledger equal the found pair
              ' are checked, and the first such line decides.
              If CUtils.DataOriginalValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciAccount) = sAcc AndAlso _
                CUtils.DataOriginalValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciLedger) = sLedger Then
                xAccHasChanged = detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciAccount) OrElse detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciNominal)
                Exit For
              End If
            End If
          Next

          If xAccHasChanged Then
            Trace.WriteLine("Nominal/account on line used for XAccount has changed...")
            'In which case find the nominal/account (or that could be used), and get the ledger (most likely case)...
            Using nomBo As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
              ' The ledger is reset so that the update below is skipped when no line qualifies.
              sLedger = String.Empty
              For Each detailItem As IPSFNetDataItem In documentItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
                Dim sThisAcc As String = CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciNominal)
                sAcc = CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciAccount)

                ' The first line whose nominal and account could serve as a cross-reference wins,
                ' and the ledger is taken from that nominal.
                If nomBo.CouldBeUsedAsXRef(sThisAcc, sAcc) Then
                  sLedger = nomBo.Ledger(sThisAcc)
                  Exit For
                End If

              Next
            End Using

            If Not String.IsNullOrWhiteSpace(sLedger) Then
              Using updt As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                updt.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                updt.AddTable(PSFBO_Documents_Base.DetailTable)
                updt.AddStatementPredicate("[DOC_ID]=" & updt.AddParameter(CUtils.DataOriginalValueAsInt(documentItem, PSFCI_Document.FieldIndices.ciId, Integer.MinValue)))
                updt.AddValue("[XLEDGER]", updt.AddParameter(sLedger))
                ' sAcc still holds the winning line's account because the loop exited on it.
                updt.AddValue("[XACCOUNT]", updt.AddParameter(sAcc))
                MELRETIXBusinessObjectBase.ExecQuery(updt)
              End Using
            End If

          End If
        End If
      End If
    End If

  End Sub

End Class
