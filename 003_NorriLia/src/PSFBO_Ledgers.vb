' Writes ledger definitions to the database inside a COM+ transaction, together with the ledger's
' user-field definitions and ledger-level payment-term profiles carried in the item's associated
' lists. A list or a single item enters through the public UpdateData overloads and passes access,
' null, state and validation checks. It is then dispatched on its DataState to an add, update or
' delete routine, and add and update go on to process the associated user-field and payment-term
' items the same way. Each routine brackets its work with Errors.BeginUse and Errors.EndUse in a
' Finally block, builds parameterised statements with MelretixSqlHelper, and returns a
' StatusUpdateResult; only an OK result resets an item's state. The single-item entry point
' reports each outcome to the transaction through CompleteTransaction.
Imports System.EnterpriseServices

''' --------------------------------------------------------------------------------------------------------
''' <summary>
''' Business Object that deals with M_LEDGER.
''' </summary>
''' --------------------------------------------------------------------------------------------------------
<System.Runtime.InteropServices.ComVisible(False)> _
<Transaction(TransactionOption.Required)> _
<MELRETIXContext()> _
Public Class PSFBO_Ledgers
    Inherits PSFBO_Ledgers_Base
    Implements IPSFBO_Ledgers

    ''' <summary>Message numbers this object logs (texts in MelretixErrors.resx).</summary>
    Friend Enum MISCCONSTANTS
        ''' <summary>
        ''' Each constant is a message number passed to Errors.LogError with the arguments its text
        ''' needs. For example, the ledger-exists refusal in Add_Ledger passes the ledger code, and
        ''' the user-field refusal in Add_LedgerUFD passes the ledger code and the user field ID.
        ''' </summary>
        PSFERR_MISCCONSTANTS_CANTADDTOLDLEDGER_SI = 3100
        PSFERR_MISCCONSTANTS_CANTADDTOLDPAYTERMSPROFILE_SS = 3101
        PSFERR_MISCCONSTANTS_CANTDELACCOUNTSFROMLEDGER_SS = 3102
        PSFERR_MISCCONSTANTS_CANTDELFROMOLDLEDGER_S = 3103
        ''' <summary>
        ''' Logged by the single-item InternalUpdateData when the item's data type is anything other
        ''' than PSFDT_LEDGER, with that data type as the argument.
        ''' </summary>
        PSFERR_MISCCONSTANTS_NOREADYUPDDATATYPE_I = 3104
        ''' <summary>
        ''' Used only by the list overload for a null list; the single-item overload logs a
        ''' different number for a null item.
        ''' </summary>
        PSFERR_MISCCONSTANTS_NULLDATAPARMSUPPLIED = 3105
        ''' <summary>
        ''' The delete and update security refusals are both logged with the word "Ledger" and the
        ''' ledger's original code.
        ''' </summary>
        PSFERR_MISCCONSTANTS_SECURITYFORDELETENOTVALID_SS = 3106
        PSFERR_MISCCONSTANTS_SECURITYFORUPDATENOTVALID_SS = 3107
        PSFERR_MISCCONSTANTS_UFDEFEXTSETFORLEDGER_SI = 3108
        ''' <summary>
        ''' Logged with the item's data type and state when the state is PSFDS_ERROR,
        ''' PSFDS_UNAVAILABLE or PSFDS_NOTSET.
        ''' </summary>
        PSFERR_MISCCONSTANTS_UNEXPECTEDSTATEFORUPDATE_IS = 3109
    End Enum

    Public Sub New()
        Mybase.New()

    End Sub

#Region "Ledger Update Methods"
    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Send data in a MELRETIXDataItem object to the database.
    ''' </summary>
    ''' <param name="ledgerDataItem">Must be a <see cref="DataTypes.PSFDT_LEDGER"/> type.</param>
    ''' <returns>How the update went.</returns>
    ''' --------------------------------------------------------------------------------------------------------
    Private Function UpdateData_Ledger(ByVal ledgerDataItem As IPSFNetDataItem) As StatusUpdateResult
        ' Dispatches a ledger item on its DataState. Only when the chosen routine leaves the
        ' status at OK is the item marked PSFDS_OK, its change tracking cleared and its cache
        ' entry removed, so a failed item keeps its state and modifications. A state matched by
        ' none of the three Case branches leaves the status at OK and is therefore reset as though
        ' it had been saved.
        Dim updatestatus As StatusUpdateResult = StatusUpdateResult.OK

        Try
            ' BeginUse is paired with EndUse in the Finally, so the early return for an unmodified
            ' item still ends the use.
            Errors.BeginUse()
            ' Unmodified items return OK without touching the database or resetting their state.
            If Not ledgerDataItem.Modified Then Return updatestatus

            Select Case ledgerDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(updatestatus, Add_Ledger(ledgerDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(updatestatus, Update_Ledger(ledgerDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(updatestatus, Delete_Ledger(ledgerDataItem))
            End Select
            If updatestatus = StatusUpdateResult.OK Then
                ' This also applies after a deletion: a deleted item ends up in PSFDS_OK too.
                ledgerDataItem.State = DataStates.PSFDS_OK
                ledgerDataItem.ResetAll()

                ' The cache entry is removed only on success, and only for the ledger item; the
                ' payment-term and user-field items are not passed here.
                ClearItemFromCache(ledgerDataItem)
            End If
        Finally
            Errors.EndUse()
        End Try

        Return updatestatus

    End Function
    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>Add new ledger.</summary>
    ''' <returns>How the processing went.</returns>
    ''' <remarks>Handles any data items found in the Assoc lists on the value item provided.</remarks>
    ''' --------------------------------------------------------------------------------------------------------
    Private Function Add_Ledger(ByVal ledgerDataItem As IPSFNetDataItem) As StatusUpdateResult
        ' Inserts one M_LEDGER row and then saves the associated user fields and payment-term
        ' profiles. The ledger code must be unknown to CheckLedger; otherwise the error is logged
        ' and nothing is written. The insert has to come first because its identity value becomes
        ' the ledger ID that the user-field rows are keyed on, and the insert event is raised
        ' before any child item is processed.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK
        Dim db As String
        Try
            Errors.BeginUse()
            db = CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciLedger)
            ' Type defaults to "S" when the item holds no value, and that defaulted value is also
            ' what decides whether ADDRESSFORMAT is written below.
            Dim ledgerType As String = CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciType, "S")

            ' Any answer other than DoesNotExist refuses the add with FatalError before comment
            ' data or any row is saved.
            If CheckLedger(db) <> IsInUse.DoesNotExist Then
                Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_CANTADDTOLDLEDGER_SI, db)
                SetUpdateResult(retVal, StatusUpdateResult.FatalError)
                Return retVal
            End If

            ' SaveCommentData is given the ciCommId field and runs before COMMID is read from that
            ' field for the insert, so any value it stores there is the one written; an empty
            ' field becomes 0.
            SaveCommentData(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciCommId)

            ' To prevent SQL injection checked data converted to integer, decimal or date values, and otherwise to string parameters:
            Dim ledgerID As Integer
            ' One helper builds a single INSERT. Every value goes in through one of the
            ' AddParameter variants, which return the placeholder text used in AddValue, rather
            ' than being concatenated into the SQL.
            Using sqlInsUpd As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sqlInsUpd.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sqlInsUpd.AddTable("[M_LEDGER]")
                sqlInsUpd.AddValue("[LEDGER]", sqlInsUpd.AddParameter(db))
                sqlInsUpd.AddValue("[TITLE]", sqlInsUpd.AddParameter(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciTitle)))
                sqlInsUpd.AddValue("[TYPE]", sqlInsUpd.AddParameter(ledgerType))
                sqlInsUpd.AddValue("[NOMINAL]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciNominal)), True)
                ' Defaults used when the item holds no value are ACCOUNTRANGE "O", VATDEFCTRYCODE
                ' "No", DETAILSTATUS "O", EXTERNALALLOC "N", zero for ACCESS, COMMID and FLAGS,
                ' and Decimal.Zero for WRITEOFFLIMIT.
                sqlInsUpd.AddValue("[ACCOUNTRANGE]", sqlInsUpd.AddParameter(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciAccountRange, "O")))
                sqlInsUpd.AddValue("[FROMACCOUNT]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciFromAccount)), True)
                sqlInsUpd.AddValue("[TOACCOUNT]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciToAccount)))
                sqlInsUpd.AddValue("[ACCESS]", sqlInsUpd.AddParameter(CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciAccess, 0)))
                sqlInsUpd.AddValue("[COMMID]", sqlInsUpd.AddParameter(CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciCommId, 0)))
                sqlInsUpd.AddValue("[VATDEFCTRYCODE]", sqlInsUpd.AddParameter(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciVatDefCtryCode, "No")))
                ' ADDRESSFORMAT is written only for types other than X and Y. For example, a type
                ' "S" ledger with no format gets "GB", while for type "X" the column is left out
                ' of the insert entirely.
                If Not ledgerType = "X" AndAlso Not ledgerType = "Y" Then
                    sqlInsUpd.AddValue("[ADDRESSFORMAT]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciAddressFormat, "GB")), True)
                End If
                ' CHANGEREF always starts at 0 for a new ledger, whatever the item holds.
                sqlInsUpd.AddValue("[CHANGEREF]", sqlInsUpd.AddParameter(0))
                sqlInsUpd.AddValue("[DETAILSTATUS]", sqlInsUpd.AddParameter(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciDetailStatus, "O")))
                sqlInsUpd.AddValue("[EXTERNALALLOC]", sqlInsUpd.AddParameter(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciExternalAlloc, "N")))
                sqlInsUpd.AddValue("[WRITEOFFLIMIT]", sqlInsUpd.AddParameter(CUtils.DataValueAsDecimal(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciWriteoffLimit, Decimal.Zero)))
                sqlInsUpd.AddValue("[WRITEOFFDOCTYPE]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciWriteoffDocType)), True)
                sqlInsUpd.AddValue("[CURRDIFFDOCTYPE]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciCurrDiffDocType)), True)
                sqlInsUpd.AddValue("[INPUTALLOWED]", sqlInsUpd.AddParameterYN(CUtils.DataValueAsBoolean(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciInputAllowed)))
                sqlInsUpd.AddValue("[ADVANCEDSEARCH]", sqlInsUpd.AddParameterYN(CUtils.DataValueAsBoolean(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciAdvancedSearch)))
                sqlInsUpd.AddValue("[FLAGS]", sqlInsUpd.AddParameter(CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciFlags, 0)))
                sqlInsUpd.AddValue("[VALIDATION]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciValidation)), True)
                sqlInsUpd.AddValue("[ACC_DEFAULT_TAB]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciAccDefaultTab)), True)
                sqlInsUpd.AddValue("[BANK_DETAILS_REQUIRED]", sqlInsUpd.AddParameter10(CUtils.DataValueAsBoolean(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciBankDetailsRequired)))
                sqlInsUpd.AddValue("[PAYMENT_TERMS_REQUIRED]", sqlInsUpd.AddParameter10(CUtils.DataValueAsBoolean(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciPaymentTermsRequired)))
                sqlInsUpd.AddValue("[ROLE_VIEW]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleView)), True)
                sqlInsUpd.AddValue("[ROLE_MODIFY]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleModify)), True)
                sqlInsUpd.AddValue("[ROLE_VIEW_ACCOUNT]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleViewAccount)), True)
                sqlInsUpd.AddValue("[ROLE_MODIFY_ACCOUNT]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleModifyAccount)), True)
                sqlInsUpd.AddValue("[ROLE_POST]", sqlInsUpd.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRolePost)), True)
                ' SelectIdentity makes ExecQuery return the identity of the inserted row. It is
                ' written back into ciId so the caller's item holds the new key, and the same
                ' value keys the insert event and the user-field rows below.
                sqlInsUpd.SelectIdentity()
                ledgerID = ExecQuery(sqlInsUpd)
                ledgerDataItem.ISV(PSFCI_Ledger.FieldIndices.ciId, ledgerID)
            End Using

            ' Do the event handling.

            Using pBOMisc As IPSFBO_Misc = New PSFBO_Misc
                ' The insert event carries only the new ledger ID, not the code.
                pBOMisc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Ledger, PSFBO_Misc_Base.MELRETIXEventType.Insert, ledgerID)
            End Using

            ' Now we can deal with the ledger userfields.

            For Each ledgerUserFieldItem As IPSFNetDataItem In ledgerDataItem.AssocList(DataTypes.PSFDT_LEDGERUFDEFN)
                ' Every user-field item in the associated list is passed on, modified or not, and
                ' UpdateData_LedgerUserfield skips the unmodified ones. Each result goes to
                ' SetUpdateResult with the running status, and the loop carries on after a failure
                ' rather than stopping.
                SetUpdateResult(retVal, Me.UpdateData_LedgerUserfield(ledgerID, db, ledgerUserFieldItem))
            Next

            ' And now the payment terms

            For Each AcctTermsItem As IPSFNetDataItem In ledgerDataItem.AssocList(DataTypes.PSFDT_ACCTTERMS)
                ' Payment-term profiles are keyed by ledger code rather than ID, so they receive
                ' db. They are processed after the user fields, and again a failure does not end
                ' the loop.
                SetUpdateResult(retVal, Me.UpdateData_PaymentTermProfile(db, AcctTermsItem))
            Next
        Finally
            Errors.EndUse()
        End Try

        Return retVal

    End Function
    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>Update the ledger.</summary>
    ''' <param name="ledgerDataItem">MELRETIXDataItem containing a ledger.</param>
    ''' <returns>How the processing went.</returns>
    ''' <remarks>Handles any data items found in the Assoc lists on the value item provided.</remarks>
    ''' --------------------------------------------------------------------------------------------------------
    Private Function Update_Ledger(ByVal ledgerDataItem As IPSFNetDataItem) As StatusUpdateResult
        ' Writes only the changed ledger columns, then processes the associated user-field and
        ' payment-term items whether or not the ledger row itself changed. A user outside the
        ' admin group is refused when ledger security is enabled and they lack the role held in
        ' the ledger's original ROLE_MODIFY value.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK
        Dim db As String
        Try
            Errors.BeginUse()
            ' The role is read with DataOriginalValueAsStr, so editing ROLE_MODIFY in the same
            ' item cannot change the outcome. If the stored role is R1 and the user lacks it,
            ' setting the item's role to one the user holds is still refused. Admin-group members,
            ' and sessions with ledger security off, skip the role test.
            If Not ContextUtilities.Session.UserIsInAdminGroup AndAlso _
                    ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) _
                    AndAlso Not ContextUtilities.Session.UserHasSecurityRole(CUtils.DataOriginalValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleModify)) Then

                ' The error names the ledger by its original code, matching what is stored.
                Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_SECURITYFORUPDATENOTVALID_SS, "Ledger", CUtils.DataOriginalValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciLedger))
                SetUpdateResult(retVal, StatusUpdateResult.FatalError)
                Return retVal

            End If

            ' Comment data is saved even when no ledger column changed, and whenever DataChanged
            ' is true COMMID is then written unconditionally in the UPDATE.
            SaveCommentData(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciCommId)

            ' DataChanged gates both the UPDATE and the change event. When it is false, both are
            ' skipped but the user-field and payment-term loops below still run.
            If ledgerDataItem.DataChanged Then
                Using sqlUpdate As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    sqlUpdate.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    sqlUpdate.AddTable("[M_LEDGER]")
                    sqlUpdate.AddValue("[COMMID]", sqlUpdate.AddParameter(CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciCommId, 0)))

                    ' Each column is added only when its field value has changed, so the UPDATE
                    ' sets COMMID plus the changed fields. LEDGER, TYPE, NOMINAL, ADDRESSFORMAT,
                    ' DETAILSTATUS, EXTERNALALLOC and CHANGEREF are not in this list, so changes
                    ' to them are not written by this method.
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciTitle) Then _
                    sqlUpdate.AddValue("[TITLE]", sqlUpdate.AddParameter(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciTitle)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciVatDefCtryCode) Then _
                    sqlUpdate.AddValue("[VATDEFCTRYCODE]", sqlUpdate.AddParameter(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciVatDefCtryCode, "No")))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciAccess) Then _
                    sqlUpdate.AddValue("[ACCESS]", sqlUpdate.AddParameter(CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciAccess, 0)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciAccountRange) Then _
                    sqlUpdate.AddValue("[ACCOUNTRANGE]", sqlUpdate.AddParameter(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciAccountRange, "O")))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciFromAccount) Then _
                    sqlUpdate.AddValue("[FROMACCOUNT]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciFromAccount)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciToAccount) Then _
                    sqlUpdate.AddValue("[TOACCOUNT]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciToAccount)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciWriteoffLimit) Then _
                    sqlUpdate.AddValue("[WRITEOFFLIMIT]", sqlUpdate.AddParameter(CUtils.DataValueAsDecimal(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciWriteoffLimit, Decimal.Zero)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciCurrDiffDocType) Then _
                    sqlUpdate.AddValue("[CURRDIFFDOCTYPE]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciCurrDiffDocType)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciInputAllowed) Then _
                    sqlUpdate.AddValue("[INPUTALLOWED]", sqlUpdate.AddParameterYN(CUtils.DataValueAsBoolean(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciInputAllowed)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciAdvancedSearch) Then _
                    sqlUpdate.AddValue("[ADVANCEDSEARCH]", sqlUpdate.AddParameterYN(CUtils.DataValueAsBoolean(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciAdvancedSearch)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciFlags) Then _
                    sqlUpdate.AddValue("[FLAGS]", sqlUpdate.AddParameter(CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciFlags, 0)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciWriteoffDocType) Then _
                    sqlUpdate.AddValue("[WRITEOFFDOCTYPE]", sqlUpdate.AddParameter(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciWriteoffDocType)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciValidation) Then _
                    sqlUpdate.AddValue("[VALIDATION]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciValidation)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciAccDefaultTab) Then _
                    sqlUpdate.AddValue("[ACC_DEFAULT_TAB]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciAccDefaultTab)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciBankDetailsRequired) Then _
                    sqlUpdate.AddValue("[BANK_DETAILS_REQUIRED]", sqlUpdate.AddParameter10(CUtils.DataValueAsBoolean(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciBankDetailsRequired)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciPaymentTermsRequired) Then _
                    sqlUpdate.AddValue("[PAYMENT_TERMS_REQUIRED]", sqlUpdate.AddParameter10(CUtils.DataValueAsBoolean(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciPaymentTermsRequired)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciRoleView) Then _
                    sqlUpdate.AddValue("[ROLE_VIEW]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleView)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciRoleModify) Then _
                    sqlUpdate.AddValue("[ROLE_MODIFY]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleModify)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciRoleViewAccount) Then _
                    sqlUpdate.AddValue("[ROLE_VIEW_ACCOUNT]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleViewAccount)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciRoleModifyAccount) Then _
                    sqlUpdate.AddValue("[ROLE_MODIFY_ACCOUNT]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleModifyAccount)))
                    If ledgerDataItem.ValueHasChanged(PSFCI_Ledger.FieldIndices.ciRolePost) Then _
                    sqlUpdate.AddValue("[ROLE_POST]", sqlUpdate.AddParameterN(CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRolePost)))

                    ' The row is located by the item's ciId, so the ledger must already carry the
                    ' ID it was given on insert.
                    sqlUpdate.AddStatementPredicate("[ID]=" + sqlUpdate.AddParameter(CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciId)))

                    ExecQuery(sqlUpdate)
                End Using

                ' Do the event handling.

                Using pBOMisc As IPSFBO_Misc = New PSFBO_Misc
                    ' The change event is raised only when an UPDATE was issued above.
                    pBOMisc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Ledger, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciId))
                End Using
            End If

            ' Deal with any ledger userfields.

            Dim ledgerID As Integer = CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciId)
            ' The code handed to the payment-term routines is the current value of ciLedger, not
            ' the original one.
            db = CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciLedger)

            ' User fields are processed after the ledger row and before the payment terms, the
            ' same order as in Add_Ledger.
            For Each ledgerUserFieldItem As IPSFNetDataItem In ledgerDataItem.AssocList(DataTypes.PSFDT_LEDGERUFDEFN)
                SetUpdateResult(retVal, Me.UpdateData_LedgerUserfield(ledgerID, db, ledgerUserFieldItem))
            Next

            ' And now the payment terms

            For Each AcctTermsItem As IPSFNetDataItem In ledgerDataItem.AssocList(DataTypes.PSFDT_ACCTTERMS)
                SetUpdateResult(retVal, Me.UpdateData_PaymentTermProfile(db, AcctTermsItem))
            Next
        Finally
            Errors.EndUse()
        End Try

        Return retVal

    End Function
    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes a ledger, which should have already been confirmed as not locked if it's ever issued.
    ''' </summary>
    ''' <param name="ledgerDataItem">MELRETIXDataItem containing a ledger.</param>
    ''' <returns>How the processing went.</returns>
    ''' <remarks>
    ''' Do not delete a ledger if an error is returned.
    ''' </remarks>
    ''' --------------------------------------------------------------------------------------------------------
    Private Function Delete_Ledger(ByVal ledgerDataItem As IPSFNetDataItem) As StatusUpdateResult
        ' Removes a ledger and the rows tied to it in one batch of statements run by a single
        ' ExecQuery. It refuses under the same security rule as Update_Ledger, when CheckLedger
        ' reports DoesNotExist, or when any M_NOMINAL row still names the ledger. In each refusal
        ' nothing is deleted and FatalError is returned.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK
        Dim db As String
        Dim ledgerID As Integer
        Try
            Errors.BeginUse()
            ' The original ROLE_MODIFY value guards deletion exactly as it guards update; no
            ' separate delete role is consulted.
            If Not ContextUtilities.Session.UserIsInAdminGroup AndAlso _
                    ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) _
                    AndAlso Not ContextUtilities.Session.UserHasSecurityRole(CUtils.DataOriginalValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciRoleModify)) Then

                Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_SECURITYFORDELETENOTVALID_SS, "Ledger", CUtils.DataOriginalValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciLedger))
                SetUpdateResult(retVal, StatusUpdateResult.FatalError)
                Return retVal
            End If

            ' Both values are current item values. The ID drives the deletions keyed on LEDGER_ID
            ' or ID, and the code drives those keyed on LEDGER.
            db = CUtils.DataValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciLedger)
            ledgerID = CUtils.DataValueAsInt(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciId)

            ' This test is the reverse of the one in Add_Ledger. Deletion goes on only when
            ' CheckLedger returns something other than DoesNotExist, the same result that makes
            ' Add_Ledger refuse the code.
            If CheckLedger(db) = IsInUse.DoesNotExist Then
                Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_CANTDELFROMOLDLEDGER_S, db)
                SetUpdateResult(retVal, StatusUpdateResult.FatalError)
                Return retVal
            End If

            ' The helper is first used as a SELECT limited to one row. If M_NOMINAL holds any row
            ' for this ledger code, its NOMINAL value is logged with the code and the delete is
            ' refused.
            Using sqlDelete As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sqlDelete.AddStatement()
                sqlDelete.AddTable("[M_NOMINAL]")
                sqlDelete.AddField("[NOMINAL]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))
                sqlDelete.SetLimit(1)
                Dim nomLink As String = QueryDataItemString(sqlDelete)
                ' IsNullOrWhiteSpace treats both a missing row and a blank NOMINAL value as no
                ' link, so deletion goes on.
                If Not String.IsNullOrWhiteSpace(nomLink) Then
                    Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_CANTDELACCOUNTSFROMLEDGER_SS, db, nomLink)
                    SetUpdateResult(retVal, StatusUpdateResult.FatalError)
                    Return retVal
                End If

                ' Reset discards the SELECT. Each AddStatement that follows starts another
                ' statement in the same batch, and the whole batch runs in the single ExecQuery at
                ' the end.
                sqlDelete.Reset()
                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[D_NAMETERMS]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_APBUDGET]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[D_NAMEBANKINFO]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_SUBCONTRACT]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[D_ACCOUNTUSERFIELDS]")
                ' Account user-field values are found through an EXISTS on M_ACCOUNT matching
                ' ACCOUNT_ID and the ledger ID, so this statement must run before the M_ACCOUNT
                ' rows are deleted further down.
                Dim accUFDs As Integer = sqlDelete.AddExistsSubSelect("[M_ACCOUNT]", String.Empty)
                sqlDelete.AddPredicate(accUFDs, "AND", "[M_ACCOUNT].[ID]=[ACCOUNT_ID] AND [M_ACCOUNT].[LEDGER_ID]=" + sqlDelete.AddParameter(ledgerID))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[D_ACCTKEYS]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_COMMENTS]")
                ' Account comments are found by a COMMID IN subselect on M_ACCOUNT for this ledger
                ' code, which is why this delete is also queued ahead of the M_ACCOUNT delete.
                Dim lssCommid As Integer = sqlDelete.AddSubSelect(String.Empty, "[COMMID] IN")
                sqlDelete.AddTable(lssCommid, "[M_ACCOUNT]")
                sqlDelete.AddField(lssCommid, "[M_ACCOUNT].[COMMID]")
                sqlDelete.AddPredicate(lssCommid, String.Empty, "[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_TAXACCOUNT]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_NAMEACCOUNT]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                ' Account rows are removed only after every statement above that reaches related
                ' rows through M_ACCOUNT.
                sqlDelete.AddTable("[M_ACCOUNT]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[D_KEYVALUES]")
                ' Key values are matched by KEYNAME through M_KEYS rows for this ledger, so they
                ' go before the M_KEYS delete that follows.
                Dim lssKeyname As Integer = sqlDelete.AddSubSelect(String.Empty, "[KEYNAME] IN")
                sqlDelete.AddTable(lssKeyname, "[M_KEYS]")
                sqlDelete.AddField(lssKeyname, "[M_KEYS].[KEYNAME]")
                sqlDelete.AddPredicate(lssKeyname, String.Empty, "[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_KEYS]")
                sqlDelete.AddStatementPredicate("[LEDGER]=" + sqlDelete.AddParameter(db))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_LEDGERUSERFIELDS]")
                ' User-field definitions and account HTML tabs are keyed by the numeric ledger ID
                ' rather than the code.
                sqlDelete.AddStatementPredicate("[LEDGER_ID]=" + sqlDelete.AddParameter(ledgerID))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_ACCOUNTHTMLTAB]")
                sqlDelete.AddStatementPredicate("[LEDGER_ID]=" + sqlDelete.AddParameter(ledgerID))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_COMMENTS]")
                ' The ledger's own comment is found with COMMID= against a subselect on M_LEDGER
                ' limited to one row. It therefore has to run while the M_LEDGER row still exists,
                ' just before that row is removed.
                lssCommid = sqlDelete.AddSubSelect(String.Empty, "[COMMID]=")
                sqlDelete.AddTable(lssCommid, "[M_LEDGER]")
                sqlDelete.AddField(lssCommid, "[M_LEDGER].[COMMID]")
                sqlDelete.AddPredicate(lssCommid, String.Empty, "[LEDGER]=" + sqlDelete.AddParameter(db))
                sqlDelete.SetLimit(lssCommid, 1, False)

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_LEDGER]")
                ' The ledger row itself is deleted last, by ID.
                sqlDelete.AddStatementPredicate("[ID]=" + sqlDelete.AddParameter(ledgerID))

                ' All queued statements execute in this one call, under the Required transaction
                ' declared on the class.
                ExecQuery(sqlDelete)

            End Using

            ' Now do the event handling.

            Using pBOMisc As IPSFBO_Misc = New PSFBO_Misc
                ' The delete event is given the original ledger code as well as the ID; the row
                ' itself is already gone at this point.
                pBOMisc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Ledger, PSFBO_Misc_Base.MELRETIXEventType.Delete, ledgerID, _
                                      CUtils.DataOriginalValueAsStr(ledgerDataItem, PSFCI_Ledger.FieldIndices.ciLedger))
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return retVal

    End Function

#End Region

#Region "Ledger User Value Update Methods"
    Private Function UpdateData_PaymentTermProfile(ByVal ledgerCode As String, ByVal termProfile As IPSFNetDataItem) As StatusUpdateResult
        ' Applies the same dispatch as UpdateData_Ledger to one payment-term item. Unmodified
        ' items return OK untouched, and only an OK result sets PSFDS_OK and resets the change
        ' tracking; unlike the ledger dispatcher, no cache entry is cleared.
        Dim updateStatus As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            If Not termProfile.Modified Then Return updateStatus

            Select Case termProfile.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(updateStatus, AddPaymentTermProfile(ledgerCode, termProfile))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(updateStatus, UpdatePaymentTermProfile(ledgerCode, termProfile))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(updateStatus, DeletePaymentTermProfile(ledgerCode, termProfile))
            End Select
            If updateStatus = StatusUpdateResult.OK Then
                termProfile.State = DataStates.PSFDS_OK
                termProfile.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try

        Return updateStatus

    End Function
    Private Function AddPaymentTermProfile(ByVal ledgerCode As String, ByVal termProfile As IPSFNetDataItem) As StatusUpdateResult
        ' Inserts one D_NAMETERMS row for the active company. A non-blank ledgerCode argument
        ' overrides the item's ciLedger and is written back into the item, while a blank one
        ' leaves the code to come from the item. For example, adding terms under ledger "SL"
        ' stamps "SL" onto each term item before its insert.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            If Not String.IsNullOrWhiteSpace(ledgerCode) Then
                termProfile.ISV(PSFCI_AccountTerm.FieldIndices.ciLedger, ledgerCode)
            Else
                ledgerCode = CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciLedger)
            End If
            Dim profile As String = CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciProfile)
            ' A profile already present at ledger level for this company and ledger fails the add
            ' with FatalError and skips the insert. With a blank code or profile, the check
            ' reports no duplicate.
            If PaymentTermsProfileExists(ledgerCode, profile) Then
                Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_CANTADDTOLDPAYTERMSPROFILE_SS, ledgerCode, profile)
                SetUpdateResult(retVal, StatusUpdateResult.FatalError)
            End If
            If retVal = StatusUpdateResult.OK Then
                Using sqlInsPaymentTerm As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    sqlInsPaymentTerm.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    sqlInsPaymentTerm.AddTable("[D_NAMETERMS]")
                    ' No ACCOUNT value is supplied in this insert, while the lookup and delete
                    ' routines pick ledger-level rows by [ACCOUNT] IS NULL.
                    sqlInsPaymentTerm.AddValue("[COMPANYCODE]", sqlInsPaymentTerm.AddParameter(ContextUtilities.Session.ActiveCompany))
                    sqlInsPaymentTerm.AddValue("[LEDGER]", sqlInsPaymentTerm.AddParameter(ledgerCode))
                    sqlInsPaymentTerm.AddValue("[TERMS]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciTerms)))
                    sqlInsPaymentTerm.AddValue("[TERMMONTHS]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsInt(termProfile, PSFCI_AccountTerm.FieldIndices.ciTermMonths, 0)))
                    sqlInsPaymentTerm.AddValue("[TERMDAYS]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsInt(termProfile, PSFCI_AccountTerm.FieldIndices.ciTermDays, 0)))
                    sqlInsPaymentTerm.AddValue("[TERMRATE]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsDecimal(termProfile, PSFCI_AccountTerm.FieldIndices.ciTermRate, Decimal.Zero)))
                    sqlInsPaymentTerm.AddValue("[TERMTYPE]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciTermType)))
                    sqlInsPaymentTerm.AddValue("[PROFILE]", sqlInsPaymentTerm.AddParameter(profile))
                    sqlInsPaymentTerm.AddValue("[TITLE]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciTitle)))
                    sqlInsPaymentTerm.AddValue("[GRACEPERIOD]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsInt(termProfile, PSFCI_AccountTerm.FieldIndices.ciGracePeriod, 0)))
                    sqlInsPaymentTerm.AddValue("[WRITEOFFTYPE]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciWriteoffType)))
                    sqlInsPaymentTerm.AddValue("[WRITEOFFVALUE]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsDecimal(termProfile, PSFCI_AccountTerm.FieldIndices.ciWriteoffValue, Decimal.Zero)))
                    sqlInsPaymentTerm.AddValue("[DISCOUNT_NOMINAL]", sqlInsPaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciDiscountNominal)))    'MELRETIX572.36

                    sqlInsPaymentTerm.SelectIdentity()
                    Dim apId As Integer = ExecQuery(sqlInsPaymentTerm)
                    ' The identity is stored only when it is non-zero, so an item whose insert
                    ' returned 0 keeps its previous ciId.
                    If apId <> 0 Then termProfile.ISV(PSFCI_AccountTerm.FieldIndices.ciId, apId)
                End Using
            End If
        Finally
            Errors.EndUse()
        End Try
        Return retVal
    End Function
    Protected Shared Function PaymentTermsProfileExists(ByVal ledgerCode As String, ByVal profile As String) As Boolean
        ' Reports whether a ledger-level row (ACCOUNT IS NULL) with this code and profile exists
        ' for the active company. Blank or null arguments return False without querying. The query
        ' selects the constant 1 limited to one row, so the answer is True only when the integer
        ' helper reads back 1. The lookup runs with NoTableLocks set.
        If String.IsNullOrWhiteSpace(ledgerCode) OrElse String.IsNullOrWhiteSpace(profile) Then Return False
        Using sqlQuery As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            sqlQuery.NoTableLocks = True
            sqlQuery.AddStatement()
            sqlQuery.AddTable("[D_NAMETERMS]")
            sqlQuery.AddField("1")
            sqlQuery.SetLimit(1)
            sqlQuery.AddStatementPredicate(String.Format("[LEDGER]={0} AND [ACCOUNT] IS NULL AND [PROFILE]={1}",
                                                    sqlQuery.AddParameter(ledgerCode), sqlQuery.AddParameter(profile)))
            sqlQuery.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
            Return QueryDataItemInteger(sqlQuery) = 1
        End Using
    End Function
    Private Function UpdatePaymentTermProfile(ByVal ledgerCode As String, ByVal termProfile As IPSFNetDataItem) As StatusUpdateResult
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK
        ' An unmodified item returns OK straight away, before BeginUse. The method only ever
        ' returns OK once the statement has run.
        If Not termProfile.Modified Then Return retVal
        Try
            Errors.BeginUse()
            Using sqlUpdatePaymentTerm As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sqlUpdatePaymentTerm.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sqlUpdatePaymentTerm.AddTable("[D_NAMETERMS]")
                ' Rows are located by the original profile, so a rename still finds the stored
                ' row: renaming "A" to "B" matches PROFILE = "A" and sets PROFILE to "B". The
                ' predicates carry no ACCOUNT condition, so account-level rows on this ledger with
                ' that profile are matched as well.
                Dim oldProfile As String = CUtils.DataOriginalValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciProfile)
                sqlUpdatePaymentTerm.AddStatementPredicate(String.Format("[LEDGER]={0}", sqlUpdatePaymentTerm.AddParameter(ledgerCode)))
                sqlUpdatePaymentTerm.AddStatementPredicate(String.Format("[PROFILE]={0}", sqlUpdatePaymentTerm.AddParameter(oldProfile)))
                sqlUpdatePaymentTerm.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                ' Only fields whose value changed are added as SET columns.
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciTerms) Then _
                    sqlUpdatePaymentTerm.AddValue("[TERMS]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciTerms)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciTermMonths) Then _
                    sqlUpdatePaymentTerm.AddValue("[TERMMONTHS]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsInt(termProfile, PSFCI_AccountTerm.FieldIndices.ciTermMonths, 0)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciTermDays) Then _
                    sqlUpdatePaymentTerm.AddValue("[TERMDAYS]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsInt(termProfile, PSFCI_AccountTerm.FieldIndices.ciTermDays, 0)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciTermRate) Then _
                    sqlUpdatePaymentTerm.AddValue("[TERMRATE]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsDecimal(termProfile, PSFCI_AccountTerm.FieldIndices.ciTermRate, Decimal.Zero)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciTermType) Then _
                    sqlUpdatePaymentTerm.AddValue("[TERMTYPE]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciTermType)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciProfile) Then _
                    sqlUpdatePaymentTerm.AddValue("[PROFILE]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciProfile)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciTitle) Then _
                    sqlUpdatePaymentTerm.AddValue("[TITLE]", sqlUpdatePaymentTerm.AddParameterN(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciTitle)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciGracePeriod) Then _
                    sqlUpdatePaymentTerm.AddValue("[GRACEPERIOD]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsInt(termProfile, PSFCI_AccountTerm.FieldIndices.ciGracePeriod, 0)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciWriteoffType) Then _
                    sqlUpdatePaymentTerm.AddValue("[WRITEOFFTYPE]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciWriteoffType)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciWriteoffValue) Then _
                    sqlUpdatePaymentTerm.AddValue("[WRITEOFFVALUE]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsDecimal(termProfile, PSFCI_AccountTerm.FieldIndices.ciWriteoffValue, Decimal.Zero)))
                If termProfile.ValueHasChanged(PSFCI_AccountTerm.FieldIndices.ciDiscountNominal) Then _
                    sqlUpdatePaymentTerm.AddValue("[DISCOUNT_NOMINAL]", sqlUpdatePaymentTerm.AddParameter(CUtils.DataValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciDiscountNominal))) 'MELRETIX572.36

                ExecQuery(sqlUpdatePaymentTerm)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return retVal
    End Function
    Private Function DeletePaymentTermProfile(ByVal ledgerCode As String, ByVal termProfile As IPSFNetDataItem) As StatusUpdateResult
        ' Runs two statements in one batch, both keyed on the original profile so that a profile
        ' renamed and deleted in the same item is still found. First, account-level rows on this
        ' ledger that use the profile have PROFILE and TITLE set to NULL while the rows themselves
        ' stay. Then the ledger-level row is deleted. OK is always returned.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            Using sqlDeletePaymentTerm As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                Dim profile As String = CUtils.DataOriginalValueAsStr(termProfile, PSFCI_AccountTerm.FieldIndices.ciProfile)

                ' Amend any account payment terms using the profile to be deleted.
                sqlDeletePaymentTerm.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sqlDeletePaymentTerm.AddTable("[D_NAMETERMS]")
                sqlDeletePaymentTerm.AddStatementPredicate(String.Format("[LEDGER]={0} AND ACCOUNT IS NOT NULL", sqlDeletePaymentTerm.AddParameter(ledgerCode)))
                sqlDeletePaymentTerm.AddStatementPredicate(String.Format("[PROFILE]={0}", sqlDeletePaymentTerm.AddParameter(profile)))
                sqlDeletePaymentTerm.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                ' NULL is passed as literal SQL text rather than through AddParameter, so the
                ' columns are cleared instead of being set to the word.
                sqlDeletePaymentTerm.AddValue("[PROFILE]", "NULL")
                sqlDeletePaymentTerm.AddValue("[TITLE]", "NULL")
                ' Delete the nameterms record for the ledger
                sqlDeletePaymentTerm.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDeletePaymentTerm.AddTable("[D_NAMETERMS]")
                ' The account has to be null otherwise terms specifically for an account could be deleted
                sqlDeletePaymentTerm.AddStatementPredicate(String.Format("[LEDGER]={0} AND [ACCOUNT] IS NULL", sqlDeletePaymentTerm.AddParameter(ledgerCode)))
                sqlDeletePaymentTerm.AddStatementPredicate(String.Format("[PROFILE]={0}", sqlDeletePaymentTerm.AddParameter(profile)))
                sqlDeletePaymentTerm.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)

                ExecQuery(sqlDeletePaymentTerm)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return retVal
    End Function
    Private Function UpdateData_LedgerUserfield(ByVal ledgerId As Integer, ByVal ledgerCode As String, _
                                    ByVal ledgerUserFieldItem As IPSFNetDataItem) As StatusUpdateResult
        ' Dispatches one user-field definition item like the ledger dispatcher. The parent ledger
        ' ID goes to every routine, and the ledger code goes only to the add, which uses it in its
        ' error message.
        Dim updatestatus As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            If Not ledgerUserFieldItem.Modified Then Return updatestatus

            Select Case ledgerUserFieldItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(updatestatus, Add_LedgerUFD(ledgerId, ledgerCode, ledgerUserFieldItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(updatestatus, Update_LedgerUFD(ledgerId, ledgerUserFieldItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(updatestatus, Delete_LedgerUFD(ledgerId, ledgerUserFieldItem))
            End Select

            If updatestatus = StatusUpdateResult.OK Then
                ledgerUserFieldItem.State = DataStates.PSFDS_OK
                ledgerUserFieldItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try

        Return updatestatus

    End Function
    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>Add data into the database as a new Ledger Userfield.</summary>
    ''' <param name="ledgerId">ID for the <see cref="LedgerUDefValue.LUDVDataTypes.PSFLUDT_LEDGERID"/> 
    ''' value to be added.</param>
    ''' <param name="ledgerCode">Ledger Code for use in error messages.</param>
    ''' <param name="ledgerUserFieldItem">Must contain an Ledger User Field.</param>
    ''' <returns>How the processing went.</returns>
    ''' ---------------------------------------------------------------------------------------------------------
    Private Function Add_LedgerUFD(ByVal ledgerId As Integer, ByVal ledgerCode As String, _
                                 ByVal ledgerUserFieldItem As IPSFNetDataItem) As StatusUpdateResult
        Dim updatestatus As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            Dim userFieldId As Integer = CUtils.DataValueAsInt(ledgerUserFieldItem, PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldId)

            ' Refused when CheckLedgerUserFieldDef reports anything but DoesNotExist for this ledger
            ' and user field pair, and the insert is then skipped.
            If CheckLedgerUserFieldDef(ledgerId, userFieldId) <> IsInUse.DoesNotExist Then
                Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_UFDEFEXTSETFORLEDGER_SI, ledgerCode, userFieldId)
                SetUpdateResult(updatestatus, StatusUpdateResult.FatalError)
                Return updatestatus
            End If

            ' The parent ID is stamped onto the item before the insert. This matters for a ledger
            ' added in the same call, whose ID was only just returned by its own insert.
            ledgerUserFieldItem.ISV(PSFCI_LedgerUFDefn.FieldIndices.ciLedgerId, ledgerId)

            ' To prevent SQL injection checked data converted to integer, decimal or date values, and otherwise to string parameters:

            Using sqlInsUserField As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sqlInsUserField.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sqlInsUserField.AddTable("[M_LEDGERUSERFIELDS]")
                sqlInsUserField.AddValue("[LEDGER_ID]", sqlInsUserField.AddParameter(ledgerId))
                sqlInsUserField.AddValue("[USERFIELD_ID]", sqlInsUserField.AddParameter(userFieldId))
                sqlInsUserField.AddValue("[USERFIELD_POSITION]", sqlInsUserField.AddParameter(CUtils.DataValueAsInt(ledgerUserFieldItem, PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldPos)))
                sqlInsUserField.AddValue("[MANDATORY]", sqlInsUserField.AddParameter10(CUtils.DataValueAsBoolean(ledgerUserFieldItem, PSFCI_LedgerUFDefn.FieldIndices.ciMandatory)))

                ' No identity is read back; the row is identified by its ledger ID and user field
                ' ID pair.
                ExecQuery(sqlInsUserField)
            End Using
        Finally
            Errors.EndUse()
        End Try

        Return updatestatus

    End Function
    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Update the database entry for the item provided. Assumes the item has been modified and contains a valid
    ''' <see cref="LedgerUDefValue.LUDVDataTypes.PSFLUDT_LEDGERID"/> value.
    ''' </summary>
    ''' <param name="ledgerId">Parent ID of the User Field to be updated.</param>
    ''' <param name="ledgerUserFieldItem">MELRETIXDataItem containing the possibly modified data.</param>
    ''' <returns>How the processing went.</returns>
    ''' --------------------------------------------------------------------------------------------------------
    Private Function Update_LedgerUFD(ByVal ledgerId As Integer, _
                                    ByVal ledgerUserFieldItem As IPSFNetDataItem) As StatusUpdateResult
        ' When DataChanged is true, rewrites the position and mandatory flag for the row matched
        ' by the ledger ID and the item's current user field ID; the user field ID itself is never
        ' changed here. Every path that reaches the end returns OK.
        Try
            Errors.BeginUse()
            ' Check there are any non-key changes to save
            If ledgerUserFieldItem.DataChanged Then

                Using sqlUpdate As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    sqlUpdate.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    sqlUpdate.AddTable("[M_LEDGERUSERFIELDS]")
                    sqlUpdate.AddStatementPredicate(String.Format("[LEDGER_ID]={0} AND [USERFIELD_ID]={1}",
                            sqlUpdate.AddParameter(ledgerId), sqlUpdate.AddParameter(CUtils.DataValueAsInt(ledgerUserFieldItem, PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldId))))

                    sqlUpdate.AddValue("[USERFIELD_POSITION]", sqlUpdate.AddParameter(CUtils.DataValueAsInt(ledgerUserFieldItem, PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldPos)))
                    sqlUpdate.AddValue("[MANDATORY]", sqlUpdate.AddParameter10(CUtils.DataValueAsBoolean(ledgerUserFieldItem, PSFCI_LedgerUFDefn.FieldIndices.ciMandatory)))

                    ExecQuery(sqlUpdate)
                End Using
            End If

        Finally
            Errors.EndUse()
        End Try

        Return MELRETIXBusinessObjectBase.StatusUpdateResult.OK

    End Function
    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Delete a Ledger User Field Value from the database. Assumes the item has a 
    ''' <see cref="LedgerUDefValue.LUDVDataTypes.PSFLUDT_LEDGERID"/> which is still valid.
    ''' </summary>
    ''' <param name="ledgerId">Parent ID of the User Field to be deleted.</param>
    ''' <param name="ledgerUserFieldItem">Must contain a Ledger User Field.</param>
    ''' <returns>How the processing went.</returns>
    ''' --------------------------------------------------------------------------------------------------------
    Private Function Delete_LedgerUFD(ByVal ledgerId As Integer, _
                                ByVal ledgerUserFieldItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()
            ' Deletes the definition and then, in the same batch, each account's value for that
            ' user field on accounts of this ledger, found through an EXISTS on M_ACCOUNT by
            ' ACCOUNT_ID and LEDGER_ID. Values for the same user field on other ledgers' accounts
            ' remain. Like the update, it returns OK at the end.
            Using sqlDelete As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[M_LEDGERUSERFIELDS]")
                sqlDelete.AddStatementPredicate(String.Format("[LEDGER_ID]={0} AND [USERFIELD_ID]={1}",
                        sqlDelete.AddParameter(ledgerId), sqlDelete.AddParameter(CUtils.DataValueAsInt(ledgerUserFieldItem, PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldId))))

                sqlDelete.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlDelete.AddTable("[D_ACCOUNTUSERFIELDS]")
                sqlDelete.AddStatementPredicate("[USERFIELD_ID]=" + sqlDelete.AddParameter(CUtils.DataValueAsInt(ledgerUserFieldItem, PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldId)))
                Dim uDefPredicate As Integer = sqlDelete.AddExistsSubSelect("[M_ACCOUNT]", String.Empty)
                sqlDelete.AddPredicate(uDefPredicate, "AND", "[ID]=[ACCOUNT_ID] AND [LEDGER_ID]=" + sqlDelete.AddParameter(ledgerId))

                ExecQuery(sqlDelete)
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    End Function

#End Region

#Region "Implementation of IPSFBO_Ledgers business object interface"

    ''' --------------------------------------------------------------------------------------------------------
    ''' <see cref="PSFBO_Ledgers_Base.UpdateData(NorriLia.IPSFNetDataList)"/>
    ''' <remarks>This method is just a wrapper to ensure the correct Transaction approach.
    ''' <para>The validation check in base class is done outside of the transaction scope on purpose.</para></remarks>
    ''' --------------------------------------------------------------------------------------------------------
    <AutoComplete()> _
    Public Shadows Function UpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Ledgers.UpdateData
        ' Shadows hides the base member with this signature, so callers reach this version through
        ' a reference typed as this class or as IPSFBO_Ledgers.
        Return Me.InternalUpdateData(dataList)
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <see cref="PSFBO_Ledgers_Base.InternalUpdateData(NorriLia.IPSFNetDataList)"/>
    ''' <remarks>Runs inside the Transaction.</remarks>
    ''' --------------------------------------------------------------------------------------------------------
    <AutoComplete()> _
    Protected Overrides Function InternalUpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
        ' Runs the access check, rejects a null list, and returns OK for an empty one. It then
        ' validates the whole list before saving any item, and saves items in order, stopping at
        ' the first non-OK result. For example, with three items where the second fails, the first
        ' has been processed, the third is never attempted, and the second's status is returned.
        Dim updatestatus As StatusUpdateResult

        Errors.BeginUse()
        Try

            ' Access is checked before the null test, so a caller without update access gets
            ' FatalError even for a null list.
            If Not CheckUpdateAccess("PSFBO_Ledgers.UpdateData(List)") Then Return StatusUpdateResult.FatalError

            ' Check data supplied
            If dataList Is Nothing Then
                Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_NULLDATAPARMSUPPLIED)
                Return StatusUpdateResult.FatalError
            End If

            ' If there is no data to process just return
            If dataList.Count = 0 Then Return StatusUpdateResult.OK

            ' Validate data before attempting to UpdateData.
            updatestatus = Me.ValidateData(dataList)
            ' A validation failure on the list means no item is passed on, and that validation
            ' status is returned.
            If updatestatus = StatusUpdateResult.OK Then
                updatestatus = StatusUpdateResult.OK
                For i As Integer = 0 To dataList.Count - 1
                    ' With an item argument, this is the single-item UpdateData overload, so
                    ' per-item access, state and validation checks and CompleteTransaction run
                    ' again for each item.
                    updatestatus = UpdateData(dataList.Item(i))
                    ' Exit update process if we encounter an error.
                    If updatestatus <> StatusUpdateResult.OK Then Exit For
                Next
            End If

        Finally
            Errors.EndUse()
        End Try

        Return updatestatus

    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <see cref="PSFBO_Ledgers_Base.InternalUpdateData(NorriLia.IPSFNetDataItem)"/>
    ''' <remarks>This method only calls the protected version as it provides the AutoComplete attribute.</remarks>
    ''' --------------------------------------------------------------------------------------------------------
    <AutoComplete()> _
    Public Shadows Function UpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Ledgers.UpdateData
        Return Me.InternalUpdateData(dataItem)
    End Function


    ''' --------------------------------------------------------------------------------------------------------
    ''' <see cref="PSFBO_Ledgers_Base.InternalUpdateData(NorriLia.IPSFNetDataItem)"/>
    ''' --------------------------------------------------------------------------------------------------------
    <AutoComplete()> _
    Protected Overrides Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
        ' The status starts at FatalError and nextPhase at True, and the Finally passes
        ' CompleteTransaction the value nextPhase AndAlso status is OK. A null item therefore
        ' completes with False, an item without a session clears nextPhase and throws, an
        ' unmodified item sets OK and completes with True, and a failed validation clears
        ' nextPhase and completes with False.
        Dim updatestatus As StatusUpdateResult = StatusUpdateResult.FatalError
        Dim nextPhase As Boolean = True

        Try
            Errors.BeginUse()

            If dataItem Is Nothing Then
                ' A null item logs a numbered error directly rather than one of the MISCCONSTANTS
                ' entries.
                Errors.LogError(1043)
                Return StatusUpdateResult.FatalError
            End If

            ' nextPhase is cleared before the throw so that the Finally hands CompleteTransaction
            ' a False value.
            If Not dataItem.HasSession Then
                nextPhase = False
                Throw New MelretixNullSessionStateException(TypeName(dataItem))
            End If

            ' Check State value.
            If dataItem.State = DataStates.PSFDS_ERROR OrElse _
                    dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse _
                            dataItem.State = DataStates.PSFDS_NOTSET Then
                Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_UNEXPECTEDSTATEFORUPDATE_IS, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            End If

            ' If this call throws, the status is still its initial FatalError, so the Finally
            ' completes with False.
            MELRETIXBusinessObjectBase.CheckObjectUpdateableState(dataItem)

            ' Don't attempt an update if no changes have been made.
            If Not dataItem.Modified Then
                updatestatus = StatusUpdateResult.OK
                Return updatestatus
            End If

            ' Access is checked only for modified items, so an unmodified item returns OK even for
            ' a user without update access.
            If Not CheckUpdateAccess("PSFBO_Ledgers.UpdateData(Item)") Then Return StatusUpdateResult.FatalError

            updatestatus = ValidateData(dataItem)
            If updatestatus <> StatusUpdateResult.OK Then
                nextPhase = False
            End If

            If nextPhase Then
                updatestatus = StatusUpdateResult.OK

                ' Only PSFDT_LEDGER items are handled; any other data type is logged and fails.
                Select Case dataItem.DataType
                    Case DataTypes.PSFDT_LEDGER
                        updatestatus = Me.UpdateData_Ledger(dataItem)
                    Case Else
                        Errors.LogError(MISCCONSTANTS.PSFERR_MISCCONSTANTS_NOREADYUPDDATATYPE_I, dataItem.DataType)
                        updatestatus = StatusUpdateResult.FatalError
                End Select

            End If

        Finally
            Errors.EndUse()
            ' Runs after EndUse on every path out of the Try, including exceptions and early
            ' returns.
            MELRETIXBusinessObjectBase.CompleteTransaction(nextPhase AndAlso updatestatus = StatusUpdateResult.OK)
        End Try

        Return updatestatus

    End Function

#End Region

End Class
