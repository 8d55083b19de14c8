' Saves account, payment-terms and bank-account data items to the database inside a COM+
' transaction, sending each item first by its data type and then by its state (new, OK or for
' deletion) to an add, update or delete routine. Most routines queue parameterised statements on a
' MelretixSqlHelper and run them with ExecQuery. Child lists reached through AssocList (user
' codes, payment terms, user field values, statement sheets and their lines) are saved by further
' dispatchers after their parent. On success a dispatcher sets the item back to PSFDS_OK and
' resets it; on failure it returns early so the item keeps its pending changes. The public
' UpdateData entry points check access and validate before saving, then commit or roll back
' through CompleteTransaction.
Option Strict Off
Option Explicit On
Imports System.EnterpriseServices
Imports MELRETIXNetDataObjects

''' <summary>
''' The Transaction attribute makes each call run inside a COM+ transaction, joining one already
''' open or starting a new one. The two InternalUpdateData methods decide commit or abort through
''' CompleteTransaction. ComVisible(False) keeps the class out of COM type exposure.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
<Transaction(TransactionOption.Required)>
<MELRETIXContext>
Public Class PSFBO_Accounts
    Inherits PSFBO_Accounts_Base
    Implements IPSFBO_Accounts


#Region "Update data methods"

    ''' <summary>
    ''' Update an account item in the database
    ''' </summary>
    ''' <param name="accountDataItem"></param>
    Private Function __UpdateData_Account(accountDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Only SetUpdateResult changes _result. A state outside the three cases below therefore
        ' leaves it at OK, and the item is still set to PSFDS_OK and reset further down.
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            ' BeginUse is paired with EndUse in the Finally block, so the pairing holds on every
            ' early Return and on exceptions too. The routines below all follow the same pattern.
            Errors.BeginUse()

            'Don't do anything if the data item hasn't been modified
            If Not accountDataItem.Modified Then Return _result

            ' The item's state picks the routine. PSFDS_NEW inserts the account and its dependent
            ' rows, PSFDS_OK writes only the changed columns, and PSFDS_FORDELETION removes the
            ' account and everything keyed to it.
            Select Case accountDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(_result, __Add_Account(accountDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(_result, __Update_Account(accountDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(_result, __Delete_Account(accountDataItem))
            End Select
            ' Set flag to "OK" if update successful
            If Not _result = StatusUpdateResult.OK Then Return _result
            ' This line is reached only on success; a failure has already returned and left the
            ' item's state and changes in place. A deleted account also ends in PSFDS_OK here.
            ' ResetAll follows so the same changes are not written again on a later save.
            accountDataItem.State = DataStates.PSFDS_OK
            accountDataItem.ResetAll()

            ' Clear data object from cache
            ClearItemFromCache(accountDataItem)

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Add account details to the database
    ''' </summary>
    ''' <param name="accountDataItem"></param>
    Private Function __Add_Account(accountDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Adds the M_ACCOUNT row and, depending on the account type, its name, bank, tax and
        ' subcontract rows, bumping the ledger's CHANGEREF in the same batch. It then saves the
        ' associated user codes, payment terms and user field values and raises an Insert event.
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Get variables used in many different places from the data item object
            Dim _ledgerCode As String = CUtils.DataValueAsStr(accountDataItem, 1)
            ' Field 1 is the ledger code and field 2 the account code. Both are reused by every
            ' child insert and are passed down to the associated-list dispatchers.
            Dim _accountCode As String = CUtils.DataValueAsStr(accountDataItem, 2)

            ' Check access is allowed then exit
            If Not CanModifyAccountsInLedger(_ledgerCode, True) Then
                ' CanModifyAccountsInLedger gets True as its second argument here, while the
                ' update and delete routines pass False. A refusal logs error 1267 with the ledger
                ' code and returns before anything is written.
                Errors.LogError(1267, New Object() {_ledgerCode})
                SetUpdateResult(_result, StatusUpdateResult.FatalError)
                Return _result
            End If

            ' Check that the account doesn't already exist
            If CheckAccount(_ledgerCode, _accountCode) <> IsInUse.DoesNotExist Then
                ' Any answer other than DoesNotExist blocks the insert.
                Errors.LogError(1240, New Object() {_ledgerCode, _accountCode})
                ' The duplicate check runs before any SQL is queued, so a refused insert leaves
                ' both the database and the item untouched.
                SetUpdateResult(_result, StatusUpdateResult.FatalError)
                Return _result
            End If

            ' Field 5 drives the branches below. It is written to M_ACCOUNT.[TYPE] and tested
            ' against NameAccountTypes, TaxAccountTypes and "C" to decide which extra tables get a
            ' row. Field 7, not field 5, goes to [DETAILSTATUS].
            Dim _accountDetailStatus As String = CUtils.DataValueAsStr(accountDataItem, 5)
            ' Receives the value ExecQuery returns for the whole batch, which the code treats as
            ' the new account id.
            Dim _accountdataitemID As Integer

            ' Insert new account
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' Every insert for this account, plus the CHANGEREF update, is queued on this one
                ' helper and sent by the single ExecQuery further down, so they all run together
                ' inside the component's transaction.
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                _sqlhelper.AddTable("[M_ACCOUNT]")
                _sqlhelper.AddValue("[LEDGER]", _sqlhelper.AddParameter(_ledgerCode))
                ' LEDGER_ID is written only when field 3 holds 1 or more. For 0 or a negative
                ' value the column is left out of the insert, so it gets the column default or
                ' NULL.
                If CUtils.DataValueAsInt(accountDataItem, 3) >= 1 Then
                    _sqlhelper.AddValue("[LEDGER_ID]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(accountDataItem, 3)))
                End If
                _sqlhelper.AddValue("[ACCOUNT]", _sqlhelper.AddParameter(_accountCode))
                _sqlhelper.AddValue("[TITLE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 4)))
                _sqlhelper.AddValue("[TYPE]", _sqlhelper.AddParameter(_accountDetailStatus))
                ' ALLOCATION is always inserted as 0, whatever the item holds.
                _sqlhelper.AddValue("[ALLOCATION]", _sqlhelper.AddParameter(0))
                _sqlhelper.AddValue("[DETAILSTATUS]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 7)))
                _sqlhelper.AddValue("[EXTERNALALLOC]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 8)))
                _sqlhelper.AddValue("[CURRENCY]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 9)), True)
                ' ACCESS uses 3 as the fallback passed to DataValueAsInt when field 10 has no
                ' value. The update path passes no fallback for the same field.
                _sqlhelper.AddValue("[ACCESS]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(accountDataItem, 10, 3)))
                _sqlhelper.AddValue("[INPUTALLOWED]", _sqlhelper.AddParameterYN(CUtils.DataValueAsBoolean(accountDataItem, 11)))
                _sqlhelper.AddValue("[ROLE_VIEW]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 40)), True)
                _sqlhelper.AddValue("[ROLE_MODIFY]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 41)), True)
                _sqlhelper.AddValue("[ROLE_POST]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 42)), True)

                ' SaveCommentData runs before field 12 is read for [COMMID] on the next line, so
                ' whatever it leaves in field 12 is what gets inserted. An empty field falls back
                ' to 0.
                SaveCommentData(accountDataItem, 12)
                _sqlhelper.AddValue("[COMMID]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(accountDataItem, 12, 0)))

                ' SelectIdentity is requested straight after the M_ACCOUNT insert and before any
                ' child insert is queued. The integer ExecQuery later returns is then stored as
                ' the account id.
                _sqlhelper.SelectIdentity()
                ' NameAccountTypes is searched for the type code with a case-insensitive ordinal
                ' IndexOf, so this is a substring test: any code found inside it, in either case,
                ' adds the M_NAMEACCOUNT and D_NAMEBANKINFO rows. Because IndexOf of an empty
                ' string returns 0, an empty type code also matches.
                If NameAccountTypes.IndexOf(_accountDetailStatus, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    _sqlhelper.AddTable("[M_NAMEACCOUNT]")
                    _sqlhelper.AddValue("[LEDGER]", _sqlhelper.AddParameter(_ledgerCode))
                    _sqlhelper.AddValue("[ACCOUNT]", _sqlhelper.AddParameter(_accountCode))
                    ' M_NAMEACCOUNT and the other child tables are keyed by ledger and account
                    ' codes, not by the new id, so their inserts do not depend on the identity
                    ' value.
                    _sqlhelper.AddValue("[PRENAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 13)), True)
                    _sqlhelper.AddValue("[ADDRESSNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 14)))
                    _sqlhelper.AddValue("[ADDRESS1]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 15)))
                    _sqlhelper.AddValue("[ADDRESS2]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 16)))
                    _sqlhelper.AddValue("[ADDRESS3]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 17)))
                    _sqlhelper.AddValue("[POSTTOWN]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 18)), True)
                    _sqlhelper.AddValue("[COUNTY]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 19)), True)
                    _sqlhelper.AddValue("[POSTCODE1]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 20)), True)
                    _sqlhelper.AddValue("[POSTCODE2]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 21)), True)
                    _sqlhelper.AddValue("[COUNTRY]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 22)), True)
                    _sqlhelper.AddValue("[TELEPHONE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 23)), True)
                    _sqlhelper.AddValue("[FAXNO]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 24)), True)
                    _sqlhelper.AddValue("[TAXNUMBER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 25)), True)
                    _sqlhelper.AddValue("[CONTACT]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 26)), True)
                    _sqlhelper.AddValue("[SALUTATION]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 27)), True)
                    _sqlhelper.AddValue("[RSCOMMENT]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 28)), True)
                    _sqlhelper.AddValue("[FACTORLEDGER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 29)), True)
                    _sqlhelper.AddValue("[FACTORACCOUNT]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 30)), True)
                    ' Decimal fields 31 and 34 fall back to 0. Fields 32 and 33 fall back to the
                    ' strings "No" and "GB" when they are empty.
                    _sqlhelper.AddValue("[CREDITLIMIT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 31, 0D)))
                    _sqlhelper.AddValue("[TAXCTRYCODE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 32, "No")))
                    _sqlhelper.AddValue("[ADDRESSFORMAT]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 33, "GB")))
                    _sqlhelper.AddValue("[TURNOVERLIMIT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 34, 0D)))
                    _sqlhelper.AddValue("[EMAIL_ADDRESS]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 35)), True)

                    ' D_NAMEBANKINFO gets its row in the same branch, so a name-type account is
                    ' inserted with both a name row and a bank-info row, even when every bank
                    ' field is empty.
                    _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    _sqlhelper.AddTable("[D_NAMEBANKINFO]")
                    _sqlhelper.AddValue("[LEDGER]", _sqlhelper.AddParameter(_ledgerCode))
                    _sqlhelper.AddValue("[ACCOUNT]", _sqlhelper.AddParameter(_accountCode))
                    _sqlhelper.AddValue("[BANKNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 43)), True)
                    _sqlhelper.AddValue("[SORTCODE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 44)), True)
                    _sqlhelper.AddValue("[BANKTYPE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 45)), True)
                    _sqlhelper.AddValue("[ACCOUNTTYPE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 46)), True)
                    _sqlhelper.AddValue("[ACCOUNTNUMBER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 47)), True)
                    _sqlhelper.AddValue("[TITLE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 48)), True)
                    _sqlhelper.AddValue("[USERREF]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 49)), True)
                End If
                ' If tax account then add to M_TAXACCOUNT table
                If TaxAccountTypes.IndexOf(_accountDetailStatus, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' Tax rows default TAXSTATUS to "O" and AUTOMATIC to False. STARTDATE and
                    ' ENDDATE come from fields 36 and 37 with no fallback.
                    _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    _sqlhelper.AddTable("[M_TAXACCOUNT]")
                    _sqlhelper.AddValue("[LEDGER]", _sqlhelper.AddParameter(_ledgerCode))
                    _sqlhelper.AddValue("[ACCOUNT]", _sqlhelper.AddParameter(_accountCode))
                    _sqlhelper.AddValue("[STARTDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 36)))
                    _sqlhelper.AddValue("[ENDDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 37)))
                    _sqlhelper.AddValue("[TAXSTATUS]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 38, "O")))
                    _sqlhelper.AddValue("[AUTOMATIC]", _sqlhelper.AddParameterYN(CUtils.DataValueAsBoolean(accountDataItem, 39, False)))
                End If
                ' If a subcontractor type account then create subcontract record too
                If "C".IndexOf(_accountDetailStatus, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' The subcontract test searches the one-character string "C" for the type
                    ' code. Only "C", "c" or an empty code match; a longer code such as "CX" gives
                    ' -1 and adds no subcontract row.
                    _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    _sqlhelper.AddTable("[M_SUBCONTRACT]")
                    _sqlhelper.AddValue("[LEDGER]", _sqlhelper.AddParameter(_ledgerCode))
                    _sqlhelper.AddValue("[ACCOUNT]", _sqlhelper.AddParameter(_accountCode))
                    ' Fields 50 to 71 fill the subcontract columns. Fields 52, 53, 57 and 62 go
                    ' through DataValueAsDate, and the amount and rate fields fall back to 0.
                    _sqlhelper.AddValue("[CERTTYPE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 50)))
                    _sqlhelper.AddValue("[CERTNUM]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 51)), True)
                    _sqlhelper.AddValue("[CERTSTARTDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 52)))
                    _sqlhelper.AddValue("[CERTEXPDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 53)))
                    _sqlhelper.AddValue("[PLINSCOMPNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 54)), True)
                    _sqlhelper.AddValue("[PLINSPOLICYNUM]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 55)), True)
                    _sqlhelper.AddValue("[PLINSAMOUNT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 56, 0D)))
                    _sqlhelper.AddValue("[PLINSEXPDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 57)))
                    _sqlhelper.AddValue("[PLINSEVIDENCE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 58)))
                    _sqlhelper.AddValue("[ELINSCOMPNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 59)), True)
                    _sqlhelper.AddValue("[ELINSPOLICYNUM]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 60)), True)
                    _sqlhelper.AddValue("[ELINSAMOUNT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 61, 0D)))
                    _sqlhelper.AddValue("[ELINSEXPDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 62)))
                    _sqlhelper.AddValue("[ELINSEVIDENCE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 63)))
                    _sqlhelper.AddValue("[RETMETHOD]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 64)))
                    _sqlhelper.AddValue("[RETRATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 65, 0D)))
                    _sqlhelper.AddValue("[RETLIMIT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 66, 0D)))
                    _sqlhelper.AddValue("[CERTUSER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 67)), True)
                    _sqlhelper.AddValue("[CERTNINUMBER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 68)), True)
                    _sqlhelper.AddValue("[CERTCMPYREG]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 69, 0D)))
                    _sqlhelper.AddValue("[CERTTRADINGNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 70)), True)
                    _sqlhelper.AddValue("[CERTACTINGFOR]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 71)), True)
                End If

                ' Update M_LEDGER.CHANGEREF
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                ' [CHANGEREF]+1 is passed as SQL text rather than as a parameter, so the server
                ' increments the stored value in place. Each add, each delete and each update that
                ' changes account data bumps its ledger's counter this way.
                _sqlhelper.AddTable("[M_LEDGER]")
                _sqlhelper.AddValue("[CHANGEREF]", "[CHANGEREF]+1")
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_ledgerCode))

                ' One round trip runs every queued statement. Its return value is taken as the
                ' identity selected after the M_ACCOUNT insert.
                _accountdataitemID = ExecQuery(_sqlhelper)

            End Using

            ' Save Id of new record
            accountDataItem.ISV(0, _accountdataitemID)
            ' The id is stored in field 0 before it is checked. A value below 1 logs error 1049
            ' and marks the result FatalError.
            If _accountdataitemID < 1 Then
                Errors.LogError(1049)
                SetUpdateResult(_result, StatusUpdateResult.FatalError)
            End If

            ' Update all associated User codes
            For Each _associtem As IPSFNetDataItem In accountDataItem.AssocList(DataTypes.PSFDT_ACCTINDEX)
                ' The codes read above are handed to each user code item; only that item's add
                ' path uses them.
                SetUpdateResult(_result, __UpdateData_AcctIndex(_associtem, _ledgerCode, _accountCode))
            Next

            ' Update all associated PaymentTerms
            For Each _associtem As IPSFNetDataItem In accountDataItem.AssocList(DataTypes.PSFDT_ACCTTERMS)
                ' Payment terms added here take the parent's ledger and account codes instead of
                ' reading fields 1 and 2 of the terms item.
                SetUpdateResult(_result, __UpdateData_Terms(_associtem, _ledgerCode, _accountCode))
            Next

            ' Update all associated userfield values
            For Each _userfieldItem As IPSFNetDataItem In accountDataItem.AssocList(DataTypes.PSFDT_ACCTUF)
                ' User field values need the account id, which is why this loop runs after the id
                ' was stored in field 0. The parent is still PSFDS_NEW at this point, a state
                ' __UpdateData_AcctUFValue accepts.
                SetUpdateResult(_result, __UpdateData_AcctUFValue(accountDataItem, _userfieldItem))
            Next

            ' Raise MELRETIX Event
            Using _miscObj As IPSFBO_Misc = New PSFBO_Misc
                ' The Insert event carries the new account id. The misc object is disposed by
                ' Using once the event is raised.
                _miscObj.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Account, PSFBO_Misc_Base.MELRETIXEventType.Insert, _accountdataitemID)
            End Using

            ' The whole cache is reset after an insert. __UpdateData_Account additionally runs
            ' ClearItemFromCache for this item once the add returns.
            ResetCache()

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Update account details in the database
    ''' </summary>
    ''' <param name="accountDataItem"></param>
    Private Function __Update_Account(accountDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Writes only the columns whose values changed, matched by the codes and id the account
        ' had when loaded. It then saves the associated lists whether or not the account's own
        ' fields changed.
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Get variables used in many different places from the data item object
            Dim _originalLedger As String = CUtils.DataOriginalValueAsStr(accountDataItem, 1)
            ' Original values are used for ledger and account so the WHERE clauses match the rows
            ' as they are stored. The codes themselves are never updated by this routine.
            Dim _originalAcc As String = CUtils.DataOriginalValueAsStr(accountDataItem, 2)

            ' Check access is allowed then exit
            If Not CanModifyAccountsInLedger(_originalLedger, False) Then
                ' Same ledger permission check as the add path, but with False as the second
                ' argument.
                Errors.LogError(1267, New Object() {_originalLedger})
                SetUpdateResult(_result, StatusUpdateResult.FatalError)
                Return _result
            End If

            ' Check user is allowed to update account definitions (user must have both the modify and view roles)
            If Not ContextUtilities.Session.UserIsInAdminGroup Then
                ' The role check is skipped for admin group members and whenever security is not
                ' enabled for accounts. Otherwise the user must hold both the role in field 41 and
                ' the one in field 40. Original values are used, so role edits made in this same
                ' save do not change the outcome.
                If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Accounts) Then
                    If Not ContextUtilities.Session.UserHasSecurityRole(CUtils.DataOriginalValueAsStr(accountDataItem, 41)) OrElse
                                Not ContextUtilities.Session.UserHasSecurityRole(CUtils.DataOriginalValueAsStr(accountDataItem, 40)) Then
                        ' Error 1055 is logged with the label "Account" and a ledger/account key;
                        ' for example ledger L1 and account A100 give "L1/A100".
                        Errors.LogError(1055, New Object() {"Account", _originalLedger & "/" & _originalAcc})
                        SetUpdateResult(_result, StatusUpdateResult.FatalError)
                    End If
                End If
            End If

            ' Comment data is saved before the DataChanged test, so it runs on every update. Field
            ' 12 is then compared below to decide whether [COMMID] is written.
            SaveCommentData(accountDataItem, 12)

            ' Update M_ACCOUNT item
            If accountDataItem.DataChanged Then
                ' The original type code in field 5 chooses which extra tables to update, so the
                ' branches follow the type the account was loaded with. [TYPE] itself is not
                ' written by this routine.
                Dim _accountDetailStatus As String = CUtils.DataOriginalValueAsStr(accountDataItem, 5)
                Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    _sqlhelper.AddTable("[M_ACCOUNT]")
                    ' The row is matched by the original id in field 0. Each column is added only
                    ' when ValueHasChanged reports its field changed; for example, if only field 4
                    ' changed, this statement sets just [TITLE].
                    _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(CUtils.DataOriginalValueAsInt(accountDataItem, 0)))
                    If accountDataItem.ValueHasChanged(4) Then _sqlhelper.AddValue("[TITLE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 4)))
                    If accountDataItem.ValueHasChanged(10) Then _sqlhelper.AddValue("[ACCESS]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(accountDataItem, 10)))
                    If accountDataItem.ValueHasChanged(11) Then _sqlhelper.AddValue("[INPUTALLOWED]", _sqlhelper.AddParameterYN(CUtils.DataValueAsBoolean(accountDataItem, 11)))
                    If accountDataItem.ValueHasChanged(7) Then _sqlhelper.AddValue("[DETAILSTATUS]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 7)))
                    If accountDataItem.ValueHasChanged(8) Then _sqlhelper.AddValue("[EXTERNALALLOC]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 8)))
                    If accountDataItem.ValueHasChanged(12) Then _sqlhelper.AddValue("[COMMID]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(accountDataItem, 12, 0)))
                    If accountDataItem.ValueHasChanged(9) Then _sqlhelper.AddValue("[CURRENCY]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 9)))
                    If accountDataItem.ValueHasChanged(40) Then _sqlhelper.AddValue("[ROLE_VIEW]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 40)))
                    If accountDataItem.ValueHasChanged(41) Then _sqlhelper.AddValue("[ROLE_MODIFY]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 41)))
                    If accountDataItem.ValueHasChanged(42) Then _sqlhelper.AddValue("[ROLE_POST]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 42)))

                    If NameAccountTypes.IndexOf(_accountDetailStatus, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        _sqlhelper.AddTable("[M_NAMEACCOUNT]")
                        ' Child tables are matched on the original ledger and account codes rather
                        ' than on the id, since the add path inserted them with those codes.
                        _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))
                        If accountDataItem.ValueHasChanged(13) Then _sqlhelper.AddValue("[PRENAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 13)))
                        If accountDataItem.ValueHasChanged(14) Then _sqlhelper.AddValue("[ADDRESSNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 14)))
                        If accountDataItem.ValueHasChanged(15) Then _sqlhelper.AddValue("[ADDRESS1]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 15)))
                        If accountDataItem.ValueHasChanged(16) Then _sqlhelper.AddValue("[ADDRESS2]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 16)))
                        If accountDataItem.ValueHasChanged(17) Then _sqlhelper.AddValue("[ADDRESS3]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 17)))
                        If accountDataItem.ValueHasChanged(18) Then _sqlhelper.AddValue("[POSTTOWN]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 18)))
                        If accountDataItem.ValueHasChanged(19) Then _sqlhelper.AddValue("[COUNTY]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 19)))
                        If accountDataItem.ValueHasChanged(20) Then _sqlhelper.AddValue("[POSTCODE1]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 20)))
                        If accountDataItem.ValueHasChanged(21) Then _sqlhelper.AddValue("[POSTCODE2]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 21)))
                        If accountDataItem.ValueHasChanged(22) Then _sqlhelper.AddValue("[COUNTRY]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 22)))
                        If accountDataItem.ValueHasChanged(23) Then _sqlhelper.AddValue("[TELEPHONE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 23)))
                        If accountDataItem.ValueHasChanged(24) Then _sqlhelper.AddValue("[FAXNO]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 24)))
                        If accountDataItem.ValueHasChanged(25) Then _sqlhelper.AddValue("[TAXNUMBER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 25)))
                        If accountDataItem.ValueHasChanged(26) Then _sqlhelper.AddValue("[CONTACT]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 26)))
                        If accountDataItem.ValueHasChanged(27) Then _sqlhelper.AddValue("[SALUTATION]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 27)))
                        If accountDataItem.ValueHasChanged(28) Then _sqlhelper.AddValue("[RSCOMMENT]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 28)))
                        If accountDataItem.ValueHasChanged(29) Then _sqlhelper.AddValue("[FACTORLEDGER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 29)))
                        If accountDataItem.ValueHasChanged(30) Then _sqlhelper.AddValue("[FACTORACCOUNT]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 30)))
                        If accountDataItem.ValueHasChanged(31) Then _sqlhelper.AddValue("[CREDITLIMIT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 31, 0D)))
                        ' The fallbacks mirror the insert: "No" and "GB" for fields 32 and 33, and
                        ' 0 for the decimal limits.
                        If accountDataItem.ValueHasChanged(32) Then _sqlhelper.AddValue("[TAXCTRYCODE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 32, "No")))
                        If accountDataItem.ValueHasChanged(33) Then _sqlhelper.AddValue("[ADDRESSFORMAT]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 33, "GB")))
                        If accountDataItem.ValueHasChanged(34) Then _sqlhelper.AddValue("[TURNOVERLIMIT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 34, 0D)))
                        If accountDataItem.ValueHasChanged(35) Then _sqlhelper.AddValue("[EMAIL_ADDRESS]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 35)))

                        _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        _sqlhelper.AddTable("[D_NAMEBANKINFO]")
                        _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))
                        If accountDataItem.ValueHasChanged(43) Then _sqlhelper.AddValue("[BANKNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 43)))
                        If accountDataItem.ValueHasChanged(44) Then _sqlhelper.AddValue("[SORTCODE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 44)))
                        If accountDataItem.ValueHasChanged(45) Then _sqlhelper.AddValue("[BANKTYPE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 45)))
                        If accountDataItem.ValueHasChanged(46) Then _sqlhelper.AddValue("[ACCOUNTTYPE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 46)))
                        If accountDataItem.ValueHasChanged(47) Then _sqlhelper.AddValue("[ACCOUNTNUMBER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 47)))
                        If accountDataItem.ValueHasChanged(48) Then _sqlhelper.AddValue("[TITLE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 48)))
                        If accountDataItem.ValueHasChanged(49) Then _sqlhelper.AddValue("[USERREF]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 49)))
                    End If

                    If TaxAccountTypes.IndexOf(_accountDetailStatus, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        _sqlhelper.AddTable("[M_TAXACCOUNT]")
                        _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))
                        If accountDataItem.ValueHasChanged(36) Then _sqlhelper.AddValue("[STARTDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 36)))
                        If accountDataItem.ValueHasChanged(37) Then _sqlhelper.AddValue("[ENDDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 37)))
                        If accountDataItem.ValueHasChanged(38) Then _sqlhelper.AddValue("[TAXSTATUS]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 38, "O")))
                        If accountDataItem.ValueHasChanged(39) Then _sqlhelper.AddValue("[AUTOMATIC]", _sqlhelper.AddParameterYN(CUtils.DataValueAsBoolean(accountDataItem, 39, False)))
                    End If

                    ' Same one-character "C" test as the insert, applied to the original type
                    ' code.
                    If "C".IndexOf(_accountDetailStatus, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        _sqlhelper.AddTable("[M_SUBCONTRACT]")
                        _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))
                        If accountDataItem.ValueHasChanged(50) Then _sqlhelper.AddValue("[CERTTYPE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 50)))
                        If accountDataItem.ValueHasChanged(51) Then _sqlhelper.AddValue("[CERTNUM]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 51)))
                        If accountDataItem.ValueHasChanged(52) Then _sqlhelper.AddValue("[CERTSTARTDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 52)))
                        If accountDataItem.ValueHasChanged(53) Then _sqlhelper.AddValue("[CERTEXPDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 53)))
                        If accountDataItem.ValueHasChanged(54) Then _sqlhelper.AddValue("[PLINSCOMPNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 54)))
                        If accountDataItem.ValueHasChanged(55) Then _sqlhelper.AddValue("[PLINSPOLICYNUM]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 55)))
                        If accountDataItem.ValueHasChanged(56) Then _sqlhelper.AddValue("[PLINSAMOUNT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 56, 0D)))
                        If accountDataItem.ValueHasChanged(57) Then _sqlhelper.AddValue("[PLINSEXPDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 57)))
                        If accountDataItem.ValueHasChanged(58) Then _sqlhelper.AddValue("[PLINSEVIDENCE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 58)))
                        If accountDataItem.ValueHasChanged(59) Then _sqlhelper.AddValue("[ELINSCOMPNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 59)))
                        If accountDataItem.ValueHasChanged(60) Then _sqlhelper.AddValue("[ELINSPOLICYNUM]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 60)))
                        If accountDataItem.ValueHasChanged(61) Then _sqlhelper.AddValue("[ELINSAMOUNT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 61, 0D)))
                        If accountDataItem.ValueHasChanged(62) Then _sqlhelper.AddValue("[ELINSEXPDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(accountDataItem, 62)))
                        If accountDataItem.ValueHasChanged(63) Then _sqlhelper.AddValue("[ELINSEVIDENCE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 63)))
                        If accountDataItem.ValueHasChanged(64) Then _sqlhelper.AddValue("[RETMETHOD]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountDataItem, 64)))
                        If accountDataItem.ValueHasChanged(65) Then _sqlhelper.AddValue("[RETRATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 65, 0D)))
                        If accountDataItem.ValueHasChanged(66) Then _sqlhelper.AddValue("[RETLIMIT]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 66, 0D)))
                        If accountDataItem.ValueHasChanged(67) Then _sqlhelper.AddValue("[CERTUSER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 67)))
                        If accountDataItem.ValueHasChanged(68) Then _sqlhelper.AddValue("[CERTNINUMBER]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 68)))
                        If accountDataItem.ValueHasChanged(69) Then _sqlhelper.AddValue("[CERTCMPYREG]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(accountDataItem, 69, 0D)))
                        If accountDataItem.ValueHasChanged(70) Then _sqlhelper.AddValue("[CERTTRADINGNAME]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 70)))
                        If accountDataItem.ValueHasChanged(71) Then _sqlhelper.AddValue("[CERTACTINGFOR]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(accountDataItem, 71)))
                    End If

                    ' Update M_LEDGER.CHANGEREF
                    _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    _sqlhelper.AddTable("[M_LEDGER]")
                    _sqlhelper.AddValue("[CHANGEREF]", "[CHANGEREF]+1")
                    ' The ledger's CHANGEREF is bumped only on this DataChanged path. Changes
                    ' confined to the associated lists do not touch it.
                    _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger))

                    ' The return value is ignored here; only the insert path uses it as an id.
                    ExecQuery(_sqlhelper)

                End Using

                ' Raise MELRETIX Event
                Using _miscObj As IPSFBO_Misc = New PSFBO_Misc
                    ' The Change event takes field 0 as currently held, whereas the WHERE clause
                    ' above used its original value.
                    _miscObj.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Account, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(accountDataItem, 0))
                End Using
            End If

            ' Update all associated User codes
            For Each _associtem As IPSFNetDataItem In accountDataItem.AssocList(DataTypes.PSFDT_ACCTINDEX)
                ' The associated lists are saved outside the DataChanged block. A save where only
                ' user codes, terms or user field values changed still reaches them.
                SetUpdateResult(_result, __UpdateData_AcctIndex(_associtem, _originalLedger, _originalAcc))
            Next

            ' Update all associated PaymentTerms
            For Each _associtem As IPSFNetDataItem In accountDataItem.AssocList(DataTypes.PSFDT_ACCTTERMS)
                SetUpdateResult(_result, __UpdateData_Terms(_associtem, _originalLedger, _originalAcc))
            Next

            ' Update all associated userfield values
            For Each _userfieldItem As IPSFNetDataItem In accountDataItem.AssocList(DataTypes.PSFDT_ACCTUF)
                SetUpdateResult(_result, __UpdateData_AcctUFValue(accountDataItem, _userfieldItem))
            Next

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Delete a account detail from the database
    ''' </summary>
    ''' <param name="accountDataItem"></param>
    Private Function __Delete_Account(accountDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Deletes the account only after the ledger permission, role and in-use checks. Dependent
        ' rows are removed first and M_ACCOUNT last, all in one batch.
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Get variables used in many different places from the data item object
            Dim _originalLedger As String = CUtils.DataOriginalValueAsStr(accountDataItem, 1)
            Dim _originalAcc As String = CUtils.DataOriginalValueAsStr(accountDataItem, 2)
            ' The original id keys the D_ACCOUNTUSERFIELDS delete, the comment lookup and the
            ' M_ACCOUNT delete. The other tables are keyed by the original codes.
            Dim _accid As Integer = CUtils.DataOriginalValueAsInt(accountDataItem, 0)

            ' Check access is allowed then exit
            If Not CanModifyAccountsInLedger(_originalLedger, False) Then
                Errors.LogError(1267, New Object() {_originalLedger})
                SetUpdateResult(_result, StatusUpdateResult.FatalError)
                Return _result
            End If

            ' Check user is allowed to update account definitions (user must have both the modify and view roles)
            If Not ContextUtilities.Session.UserIsInAdminGroup Then
                If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Accounts) Then
                    If Not ContextUtilities.Session.UserHasSecurityRole(CUtils.DataOriginalValueAsStr(accountDataItem, 41)) OrElse
                                Not ContextUtilities.Session.UserHasSecurityRole(CUtils.DataOriginalValueAsStr(accountDataItem, 40)) Then
                        Errors.LogError(1055, New Object() {"Account", _originalLedger & "/" & _originalAcc})
                        SetUpdateResult(_result, StatusUpdateResult.FatalError)
                    End If
                End If
            End If

            ' Check that the account is not in use
            If IsAccountInUse(_originalLedger, _originalAcc, _accid) Then
                ' An account still in use is refused with error 1269 before any delete is queued.
                Errors.LogError(1269, New Object() {_originalLedger, _originalAcc})
                SetUpdateResult(_result, StatusUpdateResult.FatalError)
                Return _result
            End If

            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' Delete associated records (D_ACCOUNTUSERFIELDS, D_NAMETERMS, D_ACCTKEYS, M_TAXACCOUNT,
                ' M_NAMEACCOUNT, D_NAMEBANKINFO, M_SUBCONTRACT, M_COMMENTS), then M_ACCOUNT, updating M_LEDGER.CHANGEREF

                ' D_ACCOUNTUSERFIELDS
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[D_ACCOUNTUSERFIELDS]")
                ' User field values reference the account by id, unlike the other dependent
                ' tables.
                _sqlhelper.AddStatementPredicate("[ACCOUNT_ID]=" & _sqlhelper.AddParameter(_accid))

                ' D_NAMETERMS
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[D_NAMETERMS]")
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))

                ' D_ACCTKEYS
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[D_ACCTKEYS]")
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))

                ' M_TAXACCOUNT
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[M_TAXACCOUNT]")
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))

                ' M_NAMEACCOUNT
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[M_NAMEACCOUNT]")
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))

                ' D_NAMEBANKINFO
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[D_NAMEBANKINFO]")
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))

                ' M_SUBCONTRACT
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[M_SUBCONTRACT]")
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger) & " AND [ACCOUNT]=" & _sqlhelper.AddParameter(_originalAcc))

                ' M_COMMENTS
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[M_COMMENTS]")
                ' The comment row is found through a subselect on M_ACCOUNT.[COMMID] for this id,
                ' so this statement must be queued before the M_ACCOUNT delete. Once that row is
                ' gone the subselect finds nothing and the comment row would stay.
                Dim _idx As Integer = _sqlhelper.AddSubSelect(String.Empty, "[COMMID]=")
                _sqlhelper.AddTable(_idx, "[M_ACCOUNT]")
                _sqlhelper.AddField(_idx, New String() {"[M_ACCOUNT].[COMMID]"})
                _sqlhelper.AddPredicate(_idx, String.Empty, "[ID]=" & _sqlhelper.AddParameter(_accid))
                ' The subselect is limited to one row so the [COMMID]= comparison receives a
                ' single value.
                _sqlhelper.SetLimit(_idx, 1, False)

                ' M_ACCOUNT
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[M_ACCOUNT]")
                _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(_accid))

                ' Update M_LEDGER.CHANGEREF
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                _sqlhelper.AddTable("[M_LEDGER]")
                _sqlhelper.AddValue("[CHANGEREF]", "[CHANGEREF]+1")
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_originalLedger))

                ' Every delete plus the CHANGEREF update runs in this one call, inside the
                ' component's transaction.
                ExecQuery(_sqlhelper)
            End Using


            ' Raise MELRETIX Event
            Using _miscObj As IPSFBO_Misc = New PSFBO_Misc
                ' The Delete event carries the original id, because the row no longer exists.
                _miscObj.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Account, PSFBO_Misc_Base.MELRETIXEventType.Delete, _accid)
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Update account payment terms in the database
    ''' </summary>
    ''' <remarks>
    ''' Ledger and Account codes are not always included in the set of values. When they are not
    ''' the details of this routine pass in those values. When the values are included in the dataitem
    ''' then these values will be empty
    ''' </remarks>
    ''' <param name="paymentTermsItem"></param>
    Private Function __UpdateData_Terms(paymentTermsItem As IPSFNetDataItem, ledgerCode As String, accountCode As String) As StatusUpdateResult

        ' Dispatcher for payment terms. It is reached from the account routines with the parent's
        ' codes, and from InternalUpdateData through the one-argument overload.
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Don't do anything if the data item hasn't been modified
            If Not paymentTermsItem.Modified Then Return _result

            ' Get the data item state and perform updates/inserts/deletes from the database
            Select Case paymentTermsItem.State
                Case DataStates.PSFDS_NEW
                    ' Only the add path takes the codes; update and delete work by the terms row
                    ' id.
                    SetUpdateResult(_result, __Add_Terms(paymentTermsItem, ledgerCode, accountCode))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(_result, __Update_Terms(paymentTermsItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(_result, __Delete_Terms(paymentTermsItem))
            End Select

            ' Set flag to "OK" if update successful
            If Not _result = StatusUpdateResult.OK Then Return _result
            ' On success the terms item is set to PSFDS_OK and reset, the same pattern as the
            ' account dispatcher. A failure returns first and leaves the item pending.
            paymentTermsItem.State = DataStates.PSFDS_OK
            paymentTermsItem.ResetAll()

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    Private Function __UpdateData_Terms(paymentTermsItem As IPSFNetDataItem) As StatusUpdateResult
        ' Top-level terms items carry their own ledger and account. Passing empty strings makes
        ' __Add_Terms read them from fields 1 and 2.
        Return __UpdateData_Terms(paymentTermsItem, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Add account payment terms to the database
    ''' </summary>
    ''' <remarks>
    ''' Ledger and Account codes are not always included in the set of values. When they are not
    ''' the details of this routine pass in those values. When the values are included in the dataitem
    ''' then these values will be empty
    ''' </remarks>
    ''' <param name="paymentTermsItem"></param>
    Private Function __Add_Terms(paymentTermsItem As IPSFNetDataItem, ledgerCode As String, accountCode As String) As StatusUpdateResult

        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' If no ledger and account have been supplied in the method call then
            ' get the values from the data item.
            If Not String.IsNullOrWhiteSpace(ledgerCode) Then
                ' Only the ledger code decides which source is used. A non-blank ledger writes
                ' both passed codes into fields 1 and 2 of the item, even if the account code
                ' passed is blank.
                paymentTermsItem.ISV(1, ledgerCode)
                paymentTermsItem.ISV(2, accountCode)
            Else
                ' With a blank ledger passed in, both codes come from the item itself.
                ledgerCode = CUtils.DataValueAsStr(paymentTermsItem, 1)
                accountCode = CUtils.DataValueAsStr(paymentTermsItem, 2)
            End If
            ' Field 3 is written to [PROFILE] and field 4 to [TERMS]. Both take part in the
            ' duplicate check.
            Dim _terms As String = CUtils.DataValueAsStr(paymentTermsItem, 3)
            Dim _termsCode As String = CUtils.DataValueAsStr(paymentTermsItem, 4)

            ' Check terms doesn't already exist
            If CheckAccountPaymentTerms(ledgerCode, accountCode, _terms, _termsCode) <> IsInUse.DoesNotExist Then
                ' The error depends on whether an account code is present. With one, error 1249
                ' names ledger, account and terms; without one, error 1248 names only ledger and
                ' terms.
                If Not String.IsNullOrWhiteSpace(accountCode) Then
                    Errors.LogError(1249, New Object() {ledgerCode, accountCode, _terms})
                Else
                    Errors.LogError(1248, New Object() {ledgerCode, _terms})
                End If
                SetUpdateResult(_result, StatusUpdateResult.FatalError)
            End If
            ' Returns before any SQL is built when the duplicate check failed.
            If Not _result = StatusUpdateResult.OK Then Return _result

            ' Insert new account payment terms
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                _sqlhelper.AddTable("[D_NAMETERMS]")
                ' [COMPANYCODE] comes from the session's active company, not from the item.
                _sqlhelper.AddValue("[COMPANYCODE]", _sqlhelper.AddParameter(ContextUtilities.Session.ActiveCompany))
                _sqlhelper.AddValue("[LEDGER]", _sqlhelper.AddParameter(ledgerCode))
                _sqlhelper.AddValue("[ACCOUNT]", _sqlhelper.AddParameter(accountCode))
                _sqlhelper.AddValue("[TERMS]", _sqlhelper.AddParameter(_termsCode))
                ' Month and day counts, the rate, the grace period and the write-off value all
                ' fall back to 0 when empty.
                _sqlhelper.AddValue("[TERMMONTHS]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(paymentTermsItem, 7, 0)))
                _sqlhelper.AddValue("[TERMDAYS]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(paymentTermsItem, 8, 0)))
                _sqlhelper.AddValue("[TERMRATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(paymentTermsItem, 9, 0D)))
                _sqlhelper.AddValue("[TERMTYPE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(paymentTermsItem, 6)))
                _sqlhelper.AddValue("[PROFILE]", _sqlhelper.AddParameter(_terms))
                _sqlhelper.AddValue("[TITLE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(paymentTermsItem, 5)), True)
                _sqlhelper.AddValue("[GRACEPERIOD]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(paymentTermsItem, 10, 0)))
                _sqlhelper.AddValue("[WRITEOFFTYPE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(paymentTermsItem, 11)))
                _sqlhelper.AddValue("[WRITEOFFVALUE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(paymentTermsItem, 12, 0D)))
                _sqlhelper.AddValue("[DISCOUNT_NOMINAL]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(paymentTermsItem, 13)))
                ExecQuery(_sqlhelper)
            End Using


        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Update account payment terms details in the database
    ''' </summary>
    ''' <param name="paymentTermsItem"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' LedgerCode and AccountCode are not updatable
    ''' </remarks>
    Private Function __Update_Terms(paymentTermsItem As IPSFNetDataItem) As StatusUpdateResult

        ' This Modified test repeats the dispatcher's, so the routine also does nothing when
        ' called directly with an unmodified item.
        If Not paymentTermsItem.Modified Then Return StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Update D_NAMETERMS item
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' The terms row is matched by the original id in field 0. Fields 1, 2 and 4
                ' (ledger, account and terms code) are never written here.
                Dim _id As Integer = CUtils.DataOriginalValueAsInt(paymentTermsItem, 0)
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                _sqlhelper.AddTable("[D_NAMETERMS]")
                _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(_id))
                If paymentTermsItem.ValueHasChanged(7) Then _sqlhelper.AddValue("[TERMMONTHS]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(paymentTermsItem, 7, 0)))
                If paymentTermsItem.ValueHasChanged(8) Then _sqlhelper.AddValue("[TERMDAYS]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(paymentTermsItem, 8, 0)))
                If paymentTermsItem.ValueHasChanged(9) Then _sqlhelper.AddValue("[TERMRATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(paymentTermsItem, 9, 0D)))
                If paymentTermsItem.ValueHasChanged(6) Then _sqlhelper.AddValue("[TERMTYPE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(paymentTermsItem, 6)))
                ' [PROFILE] is taken from field 3, the same field the insert uses for it.
                If paymentTermsItem.ValueHasChanged(3) Then _sqlhelper.AddValue("[PROFILE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(paymentTermsItem, 3)))
                If paymentTermsItem.ValueHasChanged(5) Then _sqlhelper.AddValue("[TITLE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(paymentTermsItem, 5)))
                If paymentTermsItem.ValueHasChanged(10) Then _sqlhelper.AddValue("[GRACEPERIOD]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(paymentTermsItem, 10, 0)))
                If paymentTermsItem.ValueHasChanged(11) Then _sqlhelper.AddValue("[WRITEOFFTYPE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(paymentTermsItem, 11)))
                If paymentTermsItem.ValueHasChanged(12) Then _sqlhelper.AddValue("[WRITEOFFVALUE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(paymentTermsItem, 12, 0D)))
                If paymentTermsItem.ValueHasChanged(13) Then _sqlhelper.AddValue("[DISCOUNT_NOMINAL]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(paymentTermsItem, 13)))

                ExecQuery(_sqlhelper)
            End Using

            Return StatusUpdateResult.OK

        Finally
            Errors.EndUse()
        End Try

    End Function

    ''' <summary>
    ''' Delete account payment terms from the database
    ''' </summary>
    ''' <param name="paymentTermsItem"></param>
    ''' <remarks></remarks>
    Private Function __Delete_Terms(paymentTermsItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            ' Delete D_NAMETERMS item
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' Deletes the single D_NAMETERMS row with the original id; no other table is
                ' touched.
                Dim _id As Integer = CUtils.DataOriginalValueAsInt(paymentTermsItem, 0)
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[D_NAMETERMS]")
                _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(_id))

                ExecQuery(_sqlhelper)
            End Using

            Return StatusUpdateResult.OK

        Finally
            Errors.EndUse()
        End Try

    End Function

    ''' <summary>
    ''' Update account search values in the database
    ''' </summary>
    '''<param name="accountIndexItem"></param>
    '''<param name="ledgerCode"></param>
    '''<param name="accountCode"></param>
    '''<remarks>
    '''This routine receives values for Ledger and Account codes as parameters because these
    '''values do not exist in the data item and the calling routine has to get them from the
    '''parent data item
    '''</remarks>
    Private Function __UpdateData_AcctIndex(accountIndexItem As IPSFNetDataItem, ledgerCode As String, accountCode As String) As StatusUpdateResult

        ' Unlike the other dispatchers, there is no Modified test here, so every associated user
        ' code item reaches its state's routine. __Update_AcctIndex then returns without SQL when
        ' the value is unchanged.
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Get the data item state and perform updates/inserts/deletes from the database
            Select Case accountIndexItem.State
                Case DataStates.PSFDS_NEW
                    ' Only the add path takes the parent's codes. Update and delete read ledger
                    ' and account from fields 1 and 2 of the item.
                    SetUpdateResult(_result, __Add_AcctIndex(accountIndexItem, ledgerCode, accountCode))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(_result, __Update_AcctIndex(accountIndexItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(_result, __Delete_AcctIndex(accountIndexItem))
            End Select

            ' Set flag to "OK" if update successful
            If Not _result = StatusUpdateResult.OK Then Return _result
            accountIndexItem.State = DataStates.PSFDS_OK
            accountIndexItem.ResetAll()

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Add account search values to the database
    ''' </summary>
    '''<param name="accountIndexItem"></param>
    '''<param name="ledgerCode"></param>
    '''<param name="accountCode"></param>
    '''<remarks>
    '''This routine receives values for Ledger and Account codes as parameters because these
    '''values do not exist in the data item and the calling routine has to get them from the
    '''parent data item
    '''</remarks>
    Private Function __Add_AcctIndex(accountIndexItem As IPSFNetDataItem, ledgerCode As String, accountCode As String) As StatusUpdateResult

        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' If Ledger and Account codes have been passed in then use them
            ' otherwise get them from the data item
            If Not String.IsNullOrWhiteSpace(ledgerCode) Then
                ' Writing the codes into fields 1 and 2 lets later updates and deletes of this
                ' item, which read those fields, find the same row.
                accountIndexItem.ISV(1, ledgerCode)
                accountIndexItem.ISV(2, accountCode)
            Else
                ledgerCode = CUtils.DataValueAsStr(accountIndexItem, 1)
                accountCode = CUtils.DataValueAsStr(accountIndexItem, 2)
            End If

            ' Field 3 is the key name and field 4 the key value. The pair is checked against the
            ' ledger and account before insertion.
            Dim _keyName As String = CUtils.DataValueAsStr(accountIndexItem, 3)
            Dim _keyValue As String = CUtils.DataValueAsStr(accountIndexItem, 4)

            ' Check the search key and value
            Select Case CheckAccountIndexValue(ledgerCode, accountCode, _keyName, _keyValue)
                ' DoesNotExist is refused with error 1270, and DefinitelyInUse or PossiblyInUse with
                ' error 1250. Only NotInUse lets the insert run.
                Case IsInUse.DoesNotExist
                    Errors.LogError(1270, New Object() {ledgerCode, accountCode, _keyName})
                    SetUpdateResult(_result, StatusUpdateResult.FatalError)
                Case IsInUse.DefinitelyInUse, IsInUse.PossiblyInUse
                    Errors.LogError(1250, New Object() {ledgerCode, accountCode, _keyName})
                    SetUpdateResult(_result, StatusUpdateResult.FatalError)
            End Select
            If Not _result = StatusUpdateResult.OK Then Return _result

            ' Insert new account search values
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                'Insert new row into D_ACCTKEYS
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                ' A plain four-column insert. Update and delete later match on all four columns:
                ' ledger, account, key name and old key value.
                _sqlhelper.AddTable("[D_ACCTKEYS]")
                _sqlhelper.AddValue("[LEDGER]", _sqlhelper.AddParameter(ledgerCode))
                _sqlhelper.AddValue("[ACCOUNT]", _sqlhelper.AddParameter(accountCode))
                _sqlhelper.AddValue("[KEYNAME]", _sqlhelper.AddParameter(_keyName))
                _sqlhelper.AddValue("[KEYVALUE]", _sqlhelper.AddParameter(_keyValue))

                ExecQuery(_sqlhelper)
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Update account search values in the database
    ''' </summary>
    '''<param name="accountIndexItem"></param>
    '''<remarks></remarks>
    Private Function __Update_AcctIndex(accountIndexItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            Dim _newValue As String = CUtils.DataValueAsStr(accountIndexItem, 4)
            ' The new and original values of field 4 are compared first; for example, "ABC"
            ' against "ABC" returns OK without building any SQL.
            Dim _oldValue As String = CUtils.DataOriginalValueAsStr(accountIndexItem, 4)

            If _newValue = _oldValue Then Return StatusUpdateResult.OK

            Dim _ledgerCode As String = CUtils.DataValueAsStr(accountIndexItem, 1)
            Dim _accountCode As String = CUtils.DataValueAsStr(accountIndexItem, 2)
            Dim _indexName As String = CUtils.DataValueAsStr(accountIndexItem, 3)

            'Update row into D_ACCTKEYS
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                _sqlhelper.AddTable("[D_ACCTKEYS]")
                _sqlhelper.AddValue("[KEYVALUE]", _sqlhelper.AddParameter(_newValue))
                ' The WHERE clause includes the old key value, so only the row that still holds it
                ' changes. The result of ExecQuery is not inspected, and the method returns OK
                ' once it completes.
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_ledgerCode) & " AND " &
                                                 "[ACCOUNT]=" & _sqlhelper.AddParameter(_accountCode) & " AND " &
                                                 "[KEYNAME]=" & _sqlhelper.AddParameter(_indexName) & " AND " &
                                                 "[KEYVALUE]=" & _sqlhelper.AddParameter(_oldValue))

                ExecQuery(_sqlhelper)
            End Using

        Finally
            Errors.EndUse()
        End Try

        ' Nothing left to do

        Return StatusUpdateResult.OK

    End Function

    ''' <summary>
    ''' Delete an account's search values from the database
    ''' </summary>
    '''<param name="accountIndexItem"></param>
    '''<remarks></remarks>
    Private Function __Delete_AcctIndex(accountIndexItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            Dim _ledgerCode As String = CUtils.DataValueAsStr(accountIndexItem, 1)
            Dim _accountCode As String = CUtils.DataValueAsStr(accountIndexItem, 2)
            Dim _indexName As String = CUtils.DataValueAsStr(accountIndexItem, 3)
            ' The key value is the original one, so the delete still finds the row when the value
            ' was edited in the item before it was marked for deletion.
            Dim _indexValue As String = CUtils.DataOriginalValueAsStr(accountIndexItem, 4)

            'Delete row from D_ACCTKEYS
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[D_ACCTKEYS]")
                _sqlhelper.AddStatementPredicate("[LEDGER]=" & _sqlhelper.AddParameter(_ledgerCode) & " AND " &
                                                 "[ACCOUNT]=" & _sqlhelper.AddParameter(_accountCode) & " AND " &
                                                 "[KEYNAME]=" & _sqlhelper.AddParameter(_indexName) & " AND " &
                                                 "[KEYVALUE]=" & _sqlhelper.AddParameter(_indexValue))

                ExecQuery(_sqlhelper)
            End Using

        Finally
            Errors.EndUse()
        End Try

        ' Nothing left to do

        Return StatusUpdateResult.OK

    End Function

    ''' <summary>
    ''' Update account userfield values in the database
    ''' </summary>
    ''' <remarks></remarks>
    Private Function __UpdateData_AcctUFValue(accountDataItem As IPSFNetDataItem, accountUserfieldValue As IPSFNetDataItem) As StatusUpdateResult

        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Don't do anything if the data item hasn't been modified
            If Not accountUserfieldValue.Modified Then Return _result

            ' The switch is on the parent account's state, not the user field item's. A new or
            ' existing account saves the value, while an account marked for deletion refuses it
            ' with error 1251.
            Select Case accountDataItem.State
                Case DataStates.PSFDS_NEW, DataStates.PSFDS_OK
                    SetUpdateResult(_result, __Update_AcctUFValue(accountDataItem, accountUserfieldValue))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(_result, StatusUpdateResult.FatalError)
                    Errors.LogError(1251)
            End Select

            ' Set flag to "OK" if update successful
            If Not _result = StatusUpdateResult.OK Then Return _result
            ' The user field item is set to PSFDS_OK and reset only after a successful save.
            accountUserfieldValue.State = DataStates.PSFDS_OK
            accountUserfieldValue.ResetAll()

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Update account userfield in the database
    ''' </summary>
    ''' <remarks></remarks>
    Private Function __Update_AcctUFValue(accountDataItem As IPSFNetDataItem, accountUserfieldValue As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            If accountUserfieldValue.DataChanged Then

                ' The account id comes from field 0 of the parent, which __Add_Account has already
                ' filled when the account is new. The user field id is field 2 and the value is
                ' field 8.
                Dim _accId As Integer = CUtils.DataValueAsInt(accountDataItem, 0)
                Dim _ufId As Integer = CUtils.DataValueAsInt(accountUserfieldValue, 2)
                Dim _ufVal As String = CUtils.DataValueAsStr(accountUserfieldValue, 8)

                'Insert / Update / Delete to D_ACCOUNTUSERFIELDS table
                Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    ' A blank or whitespace value deletes the row instead of storing it; for
                    ' example, clearing a value to "  " removes the D_ACCOUNTUSERFIELDS row for
                    ' that account and user field. A non-blank value is inserted when
                    ' IsNewValue(8) reports it as new, and updated in place otherwise.
                    If String.IsNullOrWhiteSpace(_ufVal) Then
                        ' If setting an empty value then delete the associated record from the database
                        _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        _sqlhelper.AddTable("[D_ACCOUNTUSERFIELDS]")
                        _sqlhelper.AddStatementPredicate("[ACCOUNT_ID]=" & _sqlhelper.AddParameter(_accId) & " AND " &
                                                         "[USERFIELD_ID]=" & _sqlhelper.AddParameter(_ufId))
                    ElseIf accountUserfieldValue.IsNewValue(8) Then
                        'Insert new row into D_ACCOUNTUSERFIELDS
                        _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                        _sqlhelper.AddTable("[D_ACCOUNTUSERFIELDS]")
                        _sqlhelper.AddValue("[ACCOUNT_ID]", _sqlhelper.AddParameter(_accId))
                        _sqlhelper.AddValue("[USERFIELD_ID]", _sqlhelper.AddParameter(_ufId))
                        _sqlhelper.AddValue("[USERFIELD_VALUE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountUserfieldValue, 8)))
                    Else
                        'Update row in D_ACCOUNTUSERFIELDS
                        _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        _sqlhelper.AddTable("[D_ACCOUNTUSERFIELDS]")
                        _sqlhelper.AddStatementPredicate("[ACCOUNT_ID]=" & _sqlhelper.AddParameter(_accId) & " AND " &
                                                         "[USERFIELD_ID]=" & _sqlhelper.AddParameter(_ufId))
                        _sqlhelper.AddValue("[USERFIELD_VALUE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(accountUserfieldValue, 8)))
                    End If

                    ExecQuery(_sqlhelper)
                End Using

            End If

        Finally
            Errors.EndUse()
        End Try

        ' Nothing left to do

        Return StatusUpdateResult.OK

    End Function

    ''' <summary>
    ''' Dispatches a bank account item by its state. The add and update paths both go on to save the
    ''' statement sheet list, and the delete path fails every time.
    ''' </summary>
    Private Function __UpdateData_BankAccount(bankAccountItem As IPSFNetDataItem) As StatusUpdateResult

        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Don't do anything if the data item hasn't been modified
            If Not bankAccountItem.Modified Then Return _result

            Select Case bankAccountItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(_result, __Add_BankAccount(bankAccountItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(_result, __Update_BankAccount(bankAccountItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(_result, __Delete_BankAccount(bankAccountItem))
            End Select
            ' Set flag to "OK" if update successful
            If Not _result = StatusUpdateResult.OK Then Return _result
            ' As with accounts, success sets PSFDS_OK and resets the item, while a failure leaves
            ' it pending.
            bankAccountItem.State = DataStates.PSFDS_OK
            bankAccountItem.ResetAll()

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Inserts M_BANKACCT after a duplicate check on the bank account code and stores the returned
    ''' id in field 0. It then saves the statement sheets, whose recalculation updates M_BANKACCT by
    ''' that id.
    ''' </summary>
    Private Function __Add_BankAccount(bankAccountItem As IPSFNetDataItem) As StatusUpdateResult

        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            ' Get variables used in many different places from the data item object
            Dim _bankAcct As String = CUtils.DataValueAsStr(bankAccountItem, 1)

            ' Check that the bank account doesn't already exist
            If CheckBankAccount(_bankAcct) <> IsInUse.DoesNotExist Then
                ' Any answer other than DoesNotExist refuses the new bank account.
                Errors.LogError(1252, New Object() {_bankAcct})
                SetUpdateResult(_result, StatusUpdateResult.FatalError)
                Return _result
            End If
            ' SaveCommentData comes before field 11 is read for [COMMID], so whatever it leaves
            ' there is what gets inserted.
            SaveCommentData(bankAccountItem, 11)
            ' Insert new bank account
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                _sqlhelper.AddTable("[M_BANKACCT]")
                _sqlhelper.AddValue("[BANKACCT]", _sqlhelper.AddParameter(_bankAcct))
                ' [COMPANYCODE] comes from the session's active company, as on the terms insert.
                _sqlhelper.AddValue("[COMPANYCODE]", _sqlhelper.AddParameter(ContextUtilities.Session.ActiveCompany))
                _sqlhelper.AddValue("[TITLE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(bankAccountItem, 2)), True)
                _sqlhelper.AddValue("[NOMINAL]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(bankAccountItem, 3)))
                _sqlhelper.AddValue("[ACCOUNT]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(bankAccountItem, 4)), True)
                _sqlhelper.AddValue("[SORTCODE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(bankAccountItem, 5)))
                _sqlhelper.AddValue("[BALANCE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(bankAccountItem, 6, 0D)))
                ' LASTSHEET falls back to -1, the same value __RecalcBankAcctBalance produces for
                ' an account with no statement lines. BALANCE falls back to 0, BANKTYPE to "1" and
                ' ACCESS to 0.
                _sqlhelper.AddValue("[LASTSHEET]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankAccountItem, 7, -1)))
                _sqlhelper.AddValue("[BANKTYPE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(bankAccountItem, 8, "1")))
                _sqlhelper.AddValue("[ACCESS]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankAccountItem, 9, 0)))
                _sqlhelper.AddValue("[INPUTALLOWED]", _sqlhelper.AddParameterYN(CUtils.DataValueAsBoolean(bankAccountItem, 10)))
                _sqlhelper.AddValue("[COMMID]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankAccountItem, 11, 0)))
                _sqlhelper.SelectIdentity()
                ' ExecQuery returns the identity selected after the insert, and it goes straight
                ' into field 0 before the sheet list is saved.
                bankAccountItem.ISV(0, ExecQuery(_sqlhelper))
            End Using

            ' Update the bank account sheets list
            If _result = StatusUpdateResult.OK Then
                ' The sheet list runs only after the id is known, because its balance
                ' recalculation updates M_BANKACCT by field 0.
                SetUpdateResult(_result, __UpdateData_BankAccountSheetList(bankAccountItem))
            End If

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Only [COMMID] is written to M_BANKACCT here, and only when DataChanged. Balance and last
    ''' sheet are written by the recalculation that follows the sheet list save.
    ''' </summary>
    Private Function __Update_BankAccount(bankAccountItem As IPSFNetDataItem) As StatusUpdateResult

        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            SaveCommentData(bankAccountItem, 11)
            If bankAccountItem.DataChanged Then
                ' Update M_BANKACCT item
                Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    _sqlhelper.AddTable("[M_BANKACCT]")
                    _sqlhelper.AddValue("[COMMID]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankAccountItem, 11, 0)))
                    _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankAccountItem, 0)))
                    ExecQuery(_sqlhelper)
                End Using
            End If

            ' Updated the bank statements list
            If _result = StatusUpdateResult.OK Then
                ' The sheet list is saved whether or not the bank account's own fields changed.
                SetUpdateResult(_result, __UpdateData_BankAccountSheetList(bankAccountItem))
            End If

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Because this routine returns FatalError every time, a bank account item marked for deletion
    ''' makes its dispatcher return before the item is reset.
    ''' </summary>
    Private Function __Delete_BankAccount(bankAccountItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()
            ' No bank account deletion is available
            Errors.LogError(1039)
            Return StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
    End Function

    ''' <summary>
    ''' Saves statement sheets in two passes. Deletions and moves to a lower or equal sheet number
    ''' go first, in list order; inserts and moves to a higher number go second, from the end of the
    ''' list back to the start. After both succeed, the sheets are marked OK, the balance and last
    ''' sheet are recalculated, and the list is reset.
    ''' </summary>
    Private Function __UpdateData_BankAccountSheetList(bankAccountItem As IPSFNetDataItem) As StatusUpdateResult

        Dim _result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Get the list data hanging off the header data item
            Dim _statementSheetsList As IPSFNetDataList = bankAccountItem.AssocList(DataTypes.PSFDT_BANKSHEET)

            ' Apply the deletions and updates first
            For Each _statementSheet As IPSFNetDataItem In _statementSheetsList
                If _statementSheet.Modified Then
                    ' Only sheets in the OK or deletion states take part in the first pass; new
                    ' sheets are left for the second.
                    If _statementSheet.State = DataStates.PSFDS_OK OrElse _statementSheet.State = DataStates.PSFDS_FORDELETION Then
                        ' Example: sheets 1, 2 and 3, with sheet 1 deleted, so 2 becomes 1 and 3
                        ' becomes 2. In list order, the delete by bank account and sheet number 1
                        ' runs before old sheet 2 moves to 1, so it cannot catch the moved lines.
                        If _statementSheet.State = DataStates.PSFDS_FORDELETION OrElse CUtils.DataValueAsInt(_statementSheet, 1) <= CUtils.DataOriginalValueAsInt(_statementSheet, 1) Then
                            'Then only update statement sheets with updated (renumbered) sheet numbers as inserts will change existing statement sheets
                            SetUpdateResult(_result, __UpdateData_BankAccountSheet(bankAccountItem, _statementSheet))
                        End If
                    End If
                End If
                ' The first pass stops at the first failure, before any insert is attempted.
                If _result <> StatusUpdateResult.OK Then Return _result
            Next
            ' Insert the new bank statement sheets into the table (deleted statement sheets can be left in there - there is no unique index on the table though)
            For _idx As Integer = _statementSheetsList.Count - 1 To 0 Step -1
                ' This pass asks the list through ItemModified by index, while the first pass
                ' asked each item through Modified.
                If _statementSheetsList.ItemModified(_idx) Then
                    Dim _statementSheet As IPSFNetDataItem = _statementSheetsList.Item(_idx)
                    ' New sheets and OK sheets moved to a higher number are handled here;
                    ' deletions were done in the first pass.
                    If _statementSheet.State = DataStates.PSFDS_OK OrElse _statementSheet.State = DataStates.PSFDS_NEW Then
                        If _statementSheet.State = DataStates.PSFDS_NEW OrElse CUtils.DataValueAsInt(_statementSheet, 1) > CUtils.DataOriginalValueAsInt(_statementSheet, 1) Then
                            'Then only update statement sheets with updated sheet numbers as inserts will change existing statement sheets and updates
                            SetUpdateResult(_result, __UpdateData_BankAccountSheet(bankAccountItem, _statementSheet))
                        End If
                    End If
                End If
            Next
            ' A failure leaves the sheets as they were, so a later save writes them again.
            If _result <> StatusUpdateResult.OK Then Return _result

            ' Set the states of the child items to okay
            For Each _statementSheet As IPSFNetDataItem In _statementSheetsList
                ' After a successful save, every modified sheet, deleted ones included, ends in the
                ' OK state. Together with the list Reset that follows, this keeps a later save from
                ' writing them again.
                If _statementSheet.Modified Then
                    _statementSheet.State = DataStates.PSFDS_OK
                End If
            Next

            ' Recalculate bank balance and last statement number
            SetUpdateResult(_result, __RecalcBankAcctBalance(bankAccountItem))

            ' Reset the changed data on the lists to ensure that we do not try to write them twice
            _statementSheetsList.Reset()

        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    ''' <summary>
    '''  Recalculate the bank account balance and last statement number directly from the
    '''  required updated bank statement sheet records in the database
    ''' </summary>
    ''' <param name="bankAccountItem"></param>
    ''' <returns></returns>
    ''' <remarks>This function performs the recalculations using SQL as the detailed lists
    ''' are not guaranteed to actually be all in the data object</remarks>
    Private Function __RecalcBankAcctBalance(bankAccountItem As IPSFNetDataItem) As StatusUpdateResult
        Try
            Errors.BeginUse()

            ' Get the required values using a SQL query
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' Both figures are read back from D_BANKDETS for the bank account code in field 1,
                ' across every statement line in the table, not just the lines held in the item.
                Dim _balance As Decimal
                Dim _lastSheet As Integer
                ' Start a new SELECT
                '   Get the last balance in the database (since the last balance on the statement sheet may be wrong)
                _sqlhelper.NoTableLocks = True
                _sqlhelper.AddStatement()
                _sqlhelper.AddTable("[D_BANKDETS]")
                ' ISNULL makes an account with no lines give 0. For example, lines of 100.00 and
                ' -25.50 give a balance of 74.50.
                _sqlhelper.AddField("ISNULL(SUM([VALUE]),0)")
                _sqlhelper.AddStatementPredicate("[BANKACCT]=" & _sqlhelper.AddParameter(CUtils.DataValueAsStr(bankAccountItem, 1)))
                _balance = QueryDataItemDecimal(_sqlhelper, 0D, False)
                ' NewSELECT
                '   Get the last sheet number on the bankacct statement (we simply go off the most recently posted statement sheet number)
                _sqlhelper.Reset()
                ' NoTableLocks is set again after Reset rather than relied on to carry over.
                _sqlhelper.NoTableLocks = True
                _sqlhelper.AddStatement()
                _sqlhelper.AddTable("[D_BANKDETS]")
                ' The highest sheet number present is taken as the last sheet. With no lines,
                ' ISNULL gives -1, which matches the insert fallback for LASTSHEET.
                _sqlhelper.AddField("ISNULL(MAX([SHEETNUM]),-1)")
                _sqlhelper.AddStatementPredicate("[BANKACCT]=" & _sqlhelper.AddParameter(CUtils.DataValueAsStr(bankAccountItem, 1)))
                _lastSheet = QueryDataItemInteger(_sqlhelper, 0, False)
                ' Update the bank balance and last sheet values in the bank details data item object
                bankAccountItem.ISV(6, _balance)
                ' Fields 6 and 7 are refreshed in the item so it matches what is written to
                ' M_BANKACCT next.
                bankAccountItem.ISV(7, _lastSheet)
                ' Update the bank balance and last sheet values in the database
                _sqlhelper.Reset()
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                _sqlhelper.AddTable("[M_BANKACCT]")
                _sqlhelper.AddValue("[BALANCE]", _sqlhelper.AddParameter(_balance))
                _sqlhelper.AddValue("[LASTSHEET]", _sqlhelper.AddParameter(_lastSheet))
                ' The M_BANKACCT row is matched by field 0, which must already hold the id; for a
                ' new bank account __Add_BankAccount sets it first.
                _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankAccountItem, 0)))
                ExecQuery(_sqlhelper)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return StatusUpdateResult.OK
    End Function

    ''' <summary>
    ''' Dispatches one statement sheet by its state. Adding and updating a sheet both work through
    ''' its detail lines, and deleting removes every line stored under the sheet's original number.
    ''' </summary>
    Private Function __UpdateData_BankAccountSheet(bankAccountItem As IPSFNetDataItem, bankStatementSheetItem As IPSFNetDataItem) As StatusUpdateResult
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()

            ' Don't do anything if the data item hasn't been modified
            If Not bankStatementSheetItem.Modified Then Return _result
            Select Case bankStatementSheetItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(_result, __Add_BankSheet(bankAccountItem, bankStatementSheetItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(_result, __Update_BankSheet(bankAccountItem, bankStatementSheetItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(_result, __Delete_BankSheet(bankStatementSheetItem))
            End Select
            ' Set flag to "OK" if update successful
            If Not _result = StatusUpdateResult.OK Then Return _result
            ' The sheet ends in PSFDS_OK and is reset only on success.
            bankStatementSheetItem.State = DataStates.PSFDS_OK
            bankStatementSheetItem.ResetAll()
        Finally
            Errors.EndUse()
        End Try
        Return _result
    End Function

    Private Function __Add_BankSheet(bankAccountItem As IPSFNetDataItem, bankStatementSheetItem As IPSFNetDataItem) As StatusUpdateResult
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            ' Get the child statement details so that we can work out the balancing/high statement dates
            Dim _statementDetails As IPSFNetDataList = bankStatementSheetItem.AssocList(DataTypes.PSFDT_BANKDETAIL)
            ' A sheet has no row of its own here: adding it means inserting its detail lines into
            ' D_BANKDETS. A sheet with no lines is therefore refused with error 1253.
            If _statementDetails.Count < 1 Then
                Errors.LogError(1253)
                SetUpdateResult(_result, StatusUpdateResult.FatalError)
                Return _result
            End If
            ' Update the bank statement details
            SetUpdateResult(_result, __UpdateData_BankDetailList(bankAccountItem, _statementDetails, False))
        Finally
            Errors.EndUse()
        End Try
        Return _result
    End Function

    Private Function __Update_BankSheet(bankAccountItem As IPSFNetDataItem, bankStatementSheetItem As IPSFNetDataItem) As StatusUpdateResult
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            ' At present we can only change the statement's sheet number here - we cannot change the number of statement lines
            ' Each underlying statement line is updated (and the sheet number is included in the statement line update)
            ' Therefore, if the sheet number has not been updated we can just exit here
            If Not bankStatementSheetItem.Modified Then Return _result
            ' Whether field 1, the sheet number, changed is passed down to the detail list, which
            ' ORs it into the renumber flag for lines handled in its backward pass.
            Dim _sheetNumberChanged As Boolean = bankStatementSheetItem.ValueHasChanged(1)
            ' Update the bank statement details
            SetUpdateResult(_result, __UpdateData_BankDetailList(bankAccountItem, bankStatementSheetItem.AssocList(DataTypes.PSFDT_BANKDETAIL), _sheetNumberChanged))
        Finally
            Errors.EndUse()
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Deletes everything stored under the sheet's original bank account code (field 0) and sheet
    ''' number (field 1): first comments, then user field values, then the statement lines.
    ''' </summary>
    Private Function __Delete_BankSheet(bankStatementSheetItem As IPSFNetDataItem) As StatusUpdateResult
        Try
            Errors.BeginUse()
            ' Delete from D_BANKDETS
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' Delete from the comments table
                ZapCommentSql(_sqlhelper, "[COMMID] IN (SELECT [COMMID] FROM [" & Replace(ContextUtilities.Session.ActiveDatabase, "]", "]]") & "]..[D_BANKDETS] WITH (NOLOCK) WHERE " &
                              "[BANKACCT]=" & _sqlhelper.AddParameter(CUtils.DataOriginalValueAsStr(bankStatementSheetItem, 0)) & " AND " &
                              "[SHEETNUM]=" & _sqlhelper.AddParameter(CUtils.DataOriginalValueAsInt(bankStatementSheetItem, 1)) & ")")

                ' Delete from the UF table
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                ' The comment and user field deletes find their rows through subqueries on
                ' D_BANKDETS, so they must be queued before the D_BANKDETS delete. In the reverse
                ' order the subqueries would return nothing.
                _sqlhelper.AddTable("[D_BANK_USERFIELDS]")
                ' The database name is placed inside square brackets with each ] doubled, which is
                ' how SQL Server escapes a closing bracket in a bracketed name. WITH (NOLOCK)
                ' reads D_BANKDETS without taking shared locks.
                _sqlhelper.AddStatementPredicate("[BANK_DETAIL_ID] IN (SELECT [ID] FROM [" & Replace(ContextUtilities.Session.ActiveDatabase, "]", "]]") & "]..[D_BANKDETS] WITH (NOLOCK) WHERE " &
                                                 "[BANKACCT]=" & _sqlhelper.AddParameter(CUtils.DataOriginalValueAsStr(bankStatementSheetItem, 0)) & " AND " &
                                                 "[SHEETNUM]=" & _sqlhelper.AddParameter(CUtils.DataOriginalValueAsInt(bankStatementSheetItem, 1)) & ")")

                ' Delete Bank statement lines
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[D_BANKDETS]")
                _sqlhelper.AddStatementPredicate("[BANKACCT]=" & _sqlhelper.AddParameter(CUtils.DataOriginalValueAsStr(bankStatementSheetItem, 0)) & " AND " &
                                                 "[SHEETNUM]=" & _sqlhelper.AddParameter(CUtils.DataOriginalValueAsInt(bankStatementSheetItem, 1)))
                ' All three deletes run in one call.
                ExecQuery(_sqlhelper)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return StatusUpdateResult.OK
    End Function

    ''' <summary>
    ''' Saves a sheet's statement lines in the same two-pass order as the sheets. Deleted lines,
    ''' unchanged lines and lines moved to a lower number go first, in list order; new lines and
    ''' lines moved to a higher number go second, from the end back. On success the list is reset.
    ''' </summary>
    Private Function __UpdateData_BankDetailList(bankAccountItem As IPSFNetDataItem, bankStatementSheetDetails As IPSFNetDataList, sheetHasBeenRenumbered As Boolean) As StatusUpdateResult
        Dim _result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            ' Update/delete the detail lines first
            For Each _detail As IPSFNetDataItem In bankStatementSheetDetails
                ' Only OK and deletion-state lines take part in this pass; new lines are left for
                ' the backward pass.
                If _detail.State = DataStates.PSFDS_OK OrElse _detail.State = DataStates.PSFDS_FORDELETION Then
                    ' When updating the lines, only bother to update the statement numbers if the sheet counts have actually changed
                    Dim _lineNumberChanged As Boolean = _detail.ValueHasChanged(3)
                    ' Example: an unmodified OK line passes this test because its number did not
                    ' change. __UpdateData_BankDetail then skips it unless the renumber flag is
                    ' set, and in this pass that flag is only the line's own change.
                    If Not _lineNumberChanged OrElse _detail.State = DataStates.PSFDS_FORDELETION OrElse CUtils.DataValueAsInt(_detail, 3) <= CUtils.DataOriginalValueAsInt(_detail, 3) Then
                        'Then only update statement details which are actual updates (not just dummies created for when another detail line is deleted)
                        SetUpdateResult(_result, __UpdateData_BankDetail(bankAccountItem, _detail, _lineNumberChanged))
                    End If
                End If
                ' The first pass stops at the first failure, so the backward pass is never
                ' reached.
                If _result <> StatusUpdateResult.OK Then Return _result
            Next
            ' Now add the new statement detail entries
            For _idx As Integer = bankStatementSheetDetails.Count - 1 To 0 Step -1
                Dim _detail As IPSFNetDataItem = bankStatementSheetDetails.Item(_idx)
                If _detail.State = DataStates.PSFDS_OK OrElse _detail.State = DataStates.PSFDS_NEW Then
                    ' If we are inserting a statement detail line then we need to do this starting at the end of
                    ' the list otherwise the new statement line will overwrite the existing statement line as the
                    ' statement line counters are renumbered
                    Dim _lineNumberChanged As Boolean = _detail.ValueHasChanged(3)
                    If _detail.State = DataStates.PSFDS_NEW OrElse CUtils.DataValueAsInt(_detail, 3) > CUtils.DataOriginalValueAsInt(_detail, 3) Then
                        'Then only update statement details which are actual updates (not just dummies created for when another detail line is deleted)
                        SetUpdateResult(_result, __UpdateData_BankDetail(bankAccountItem, _detail, _lineNumberChanged Or sheetHasBeenRenumbered))
                    End If
                End If
            Next
            ' Set the states of the child items to okay, and reset the changes if no error has occurred
            If _result = StatusUpdateResult.OK Then
                For Each _detail As IPSFNetDataItem In bankStatementSheetDetails
                    ' When the sheet was renumbered, every line is set to PSFDS_OK, not just the
                    ' modified ones. This matches the renumber flag that sent unmodified lines to
                    ' be rewritten.
                    If sheetHasBeenRenumbered OrElse _detail.Modified Then
                        _detail.State = DataStates.PSFDS_OK
                    End If
                Next
                ' The list Reset stands in for the per-item ResetAll that __UpdateData_BankDetail
                ' does not call.
                bankStatementSheetDetails.Reset()
            End If
        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    Private Function __UpdateData_BankDetail(bankAccountItem As IPSFNetDataItem, bankStatementDetail As IPSFNetDataItem, hasBeenRenumbered As Boolean) As StatusUpdateResult

        Dim _result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()

            ' Don't do anything if the data item hasn't been modified
            ' Or if the line numbers have been changed (this comparison makes use of the fact that a bank statement detail data item
            ' contains Bank code and statement number code as well as the line number)
            If Not hasBeenRenumbered AndAlso Not bankStatementDetail.Modified Then Return _result

            ' Lines reach this point even when unmodified if they were renumbered, because the
            ' test above lets hasBeenRenumbered override Modified.
            Select Case bankStatementDetail.State
                Case DataStates.PSFDS_NEW
                    ' Adding a line needs the bank account item for its code. Updates and deletes
                    ' work by the line's own id.
                    SetUpdateResult(_result, __Add_BankDetail(bankAccountItem, bankStatementDetail))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(_result, __Update_BankDetail(bankStatementDetail))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(_result, __Delete_BankDetail(bankStatementDetail))
            End Select
            ' Set flag to "OK" if update successful
            If _result = StatusUpdateResult.OK Then bankStatementDetail.State = DataStates.PSFDS_OK
        Finally
            Errors.EndUse()
        End Try

        Return _result

    End Function

    Private Function __Add_BankDetail(bankAccountItem As IPSFNetDataItem, bankStatementDetail As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            ' Comment data is saved before field 11 is read for [COMMID].
            SaveCommentData(bankStatementDetail, 11)
            ' Update D_BANKDETS
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                _sqlhelper.AddTable("[D_BANKDETS]")
                ' BANKACCT comes from field 1 of the bank account item, not from the line, so
                ' every line inserted under this account carries the account's code.
                _sqlhelper.AddValue("[BANKACCT]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(bankAccountItem, 1)))
                _sqlhelper.AddValue("[SHEETNUM]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankStatementDetail, 2, 0)))
                _sqlhelper.AddValue("[LINENUM]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankStatementDetail, 3, 0)))
                _sqlhelper.AddValue("[TRANSDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(bankStatementDetail, 4)))
                _sqlhelper.AddValue("[DESCRIPTION]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(bankStatementDetail, 5)))
                _sqlhelper.AddValue("[VALUE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(bankStatementDetail, 6, 0D)))
                _sqlhelper.AddValue("[BALANCE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(bankStatementDetail, 7, 0D)))
                ' ALLOCATION is inserted as 0 and HIGHDATE as the SQL text NULL, whatever the line
                ' holds. Only the update path writes fields 8 and 10.
                _sqlhelper.AddValue("[ALLOCATION]", _sqlhelper.AddParameter(0))
                _sqlhelper.AddValue("[TRANSTYPE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(bankStatementDetail, 9)), True)

                _sqlhelper.AddValue("[COMMID]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankStatementDetail, 11, 0)))
                _sqlhelper.AddValue("[HIGHDATE]", "NULL")
                _sqlhelper.SelectIdentity()
                ' The identity of the new line is stored in field 0 and reused as BANK_DETAIL_ID
                ' for each user field insert below.
                Dim _id As Integer = ExecQuery(_sqlhelper)
                bankStatementDetail.ISV(0, _id)

                ' Update D_BANK_USERFIELDS
                Dim _ufList As IPSFNetDataList = bankStatementDetail.AssocList(DataTypes.PSFDT_BANK_ANALYSIS_VALUE)
                If _ufList.Count > 0 Then
                    For Each _uf As IPSFNetDataItem In _ufList
                        ' Each user field value is a separate insert on a freshly reset helper,
                        ' run straight away so its own identity can be read back. USERFIELD_ID
                        ' falls back to -1.
                        _sqlhelper.Reset()
                        _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                        _sqlhelper.AddTable("[D_BANK_USERFIELDS]")
                        _sqlhelper.AddValue("[BANK_DETAIL_ID]", _sqlhelper.AddParameter(_id))
                        _sqlhelper.AddValue("[USERFIELD_ID]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(_uf, 2, -1)))
                        _sqlhelper.AddValue("[FIELD_VALUE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(_uf, 3)))
                        _sqlhelper.SelectIdentity()
                        Dim _ufid As Integer = ExecQuery(_sqlhelper)
                        ' Field 0 of the user field item gets its own id and field 1 the parent
                        ' line's id, so later updates and deletes by id find it.
                        _uf.ISV(0, _ufid)
                        _uf.ISV(1, _id)
                    Next
                End If
            End Using

        Finally
            Errors.EndUse()
        End Try

        ' Nothing left to do

        Return StatusUpdateResult.OK

    End Function

    Private Function __Update_BankDetail(bankStatementDetail As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            SaveCommentData(bankStatementDetail, 11)
            ' Update D_BANKDETS
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                _sqlhelper.AddTable("[D_BANKDETS]")
                ' Each column is set only when its field changed. Sheet number (field 2) and line
                ' number (field 3) are included, which is how renumbering reaches the database.
                If bankStatementDetail.ValueHasChanged(11) Then _sqlhelper.AddValue("[COMMID]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankStatementDetail, 11, 0)))
                If bankStatementDetail.ValueHasChanged(4) Then _sqlhelper.AddValue("[TRANSDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(bankStatementDetail, 4)))
                If bankStatementDetail.ValueHasChanged(5) Then _sqlhelper.AddValue("[DESCRIPTION]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(bankStatementDetail, 5)))
                If bankStatementDetail.ValueHasChanged(6) Then _sqlhelper.AddValue("[VALUE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(bankStatementDetail, 6, 0D)))
                If bankStatementDetail.ValueHasChanged(7) Then _sqlhelper.AddValue("[BALANCE]", _sqlhelper.AddParameter(CUtils.DataValueAsDecimal(bankStatementDetail, 7, 0D)))
                If bankStatementDetail.ValueHasChanged(8) Then _sqlhelper.AddValue("[ALLOCATION]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankStatementDetail, 8, 0)))
                If bankStatementDetail.ValueHasChanged(9) Then _sqlhelper.AddValue("[TRANSTYPE]", _sqlhelper.AddParameterN(CUtils.DataValueAsStr(bankStatementDetail, 9)))
                If bankStatementDetail.ValueHasChanged(10) Then _sqlhelper.AddValue("[HIGHDATE]", _sqlhelper.AddParameter(CUtils.DataValueAsDate(bankStatementDetail, 10)))
                If bankStatementDetail.ValueHasChanged(2) Then _sqlhelper.AddValue("[SHEETNUM]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankStatementDetail, 2, 0)))
                If bankStatementDetail.ValueHasChanged(3) Then _sqlhelper.AddValue("[LINENUM]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(bankStatementDetail, 3, 0)))
                ' The WHERE clause uses the original id in field 0.
                Dim _id As Integer = CUtils.DataOriginalValueAsInt(bankStatementDetail, 0)
                _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(_id))
                ExecQuery(_sqlhelper)

                ' Update D_BANK_USERFIELDS
                Dim _ufList As IPSFNetDataList = bankStatementDetail.AssocList(DataTypes.PSFDT_BANK_ANALYSIS_VALUE)
                ' User field values are processed only when the list reports a change. Within it,
                ' new items are inserted, modified OK items updated and items marked for deletion
                ' removed, each by its own statement.
                If _ufList.Modified Then
                    For Each _uf As IPSFNetDataItem In _ufList
                        Select Case _uf.State
                            Case DataStates.PSFDS_NEW
                                _sqlhelper.Reset()
                                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                                _sqlhelper.AddTable("[D_BANK_USERFIELDS]")
                                _sqlhelper.AddValue("[BANK_DETAIL_ID]", _sqlhelper.AddParameter(_id))
                                _sqlhelper.AddValue("[USERFIELD_ID]", _sqlhelper.AddParameter(CUtils.DataValueAsInt(_uf, 2, -1)))
                                _sqlhelper.AddValue("[FIELD_VALUE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(_uf, 3)))
                                _sqlhelper.SelectIdentity()
                                Dim _ufid As Integer = ExecQuery(_sqlhelper)
                                ' New values get their identity and the parent line id stored, as
                                ' in the add path.
                                _uf.ISV(0, _ufid)
                                _uf.ISV(1, _id)
                            Case DataStates.PSFDS_OK
                                If _uf.Modified Then
                                    _sqlhelper.Reset()
                                    _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                    _sqlhelper.AddTable("[D_BANK_USERFIELDS]")
                                    ' Existing values are matched by their original id, with -1 as
                                    ' fallback; only [FIELD_VALUE] is changed.
                                    _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(CUtils.DataOriginalValueAsInt(_uf, 0, -1)))
                                    _sqlhelper.AddValue("[FIELD_VALUE]", _sqlhelper.AddParameter(CUtils.DataValueAsStr(_uf, 3)))
                                    ExecQuery(_sqlhelper)
                                End If
                            Case DataStates.PSFDS_FORDELETION
                                ' Values marked for deletion are removed by their original id,
                                ' again with -1 as fallback.
                                _sqlhelper.Reset()
                                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                                _sqlhelper.AddTable("[D_BANK_USERFIELDS]")
                                _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(CUtils.DataOriginalValueAsInt(_uf, 0, -1)))
                                ExecQuery(_sqlhelper)
                        End Select
                    Next
                End If
            End Using

        Finally
            Errors.EndUse()
        End Try

        ' Nothing left to do

        Return StatusUpdateResult.OK

    End Function

    Private Function __Delete_BankDetail(bankStatementDetail As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            ' Delete from D_BANKDETS
            Using _sqlhelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' The original id keys both the user field delete and the line delete.
                Dim _id As Integer = CUtils.DataOriginalValueAsInt(bankStatementDetail, 0)

                ' Delete bank statement line user fields
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                _sqlhelper.AddTable("[D_BANK_USERFIELDS]")
                _sqlhelper.AddStatementPredicate("[BANK_DETAIL_ID]=" & _sqlhelper.AddParameter(_id))

                ' Delete the appropriate Comments entries
                ZapCommentSql(_sqlhelper, CUtils.DataValueAsInt(bankStatementDetail, 11))

                ' Delete bank statement lines
                _sqlhelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                ' User fields and comments are queued before the line itself, and all three
                ' statements run in the single ExecQuery below.
                _sqlhelper.AddTable("[D_BANKDETS]")
                _sqlhelper.AddStatementPredicate("[ID]=" & _sqlhelper.AddParameter(_id))

                ExecQuery(_sqlhelper)

            End Using

        Finally
            Errors.EndUse()
        End Try

        ' Nothing left to do

        Return StatusUpdateResult.OK

    End Function


#End Region

#Region "Interface callable methods rather than the virtual methods"

    ''' <summary>
    ''' AutoComplete lets COM+ vote to commit when the method returns normally and to abort when it
    ''' throws. The list form hands over to InternalUpdateData(dataList).
    ''' </summary>
    <AutoComplete()>
    Public Function UpdateData(dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Accounts.UpdateData
        Return InternalUpdateData(dataList)
    End Function

    ''' <summary>
    ''' Single-item entry point. The list form also calls this method for each of its items, so each
    ''' item goes through InternalUpdateData(dataItem) with its own checks.
    ''' </summary>
    <AutoComplete()>
    Public Function UpdateData(dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Accounts.UpdateData
        Return InternalUpdateData(dataItem)
    End Function

#End Region

    ''' <summary>
    ''' Saves a list of top-level items as one unit: access is checked, the whole list is validated,
    ''' and then each item is saved in order.
    ''' </summary>
    Protected Overrides Function InternalUpdateData(dataList As IPSFNetDataList) As StatusUpdateResult

        ' Starts True and is cleared on any refusal or failure. The Finally block passes it to
        ' CompleteTransaction to commit or roll back.
        Dim _validationPassed As Boolean = True

        Errors.BeginUse()

        Try

            ' Perform access checks
            If Not CheckUpdateAccess("PSFBO_Accounts.UpdateData(List)") Then
                _validationPassed = False
                Return StatusUpdateResult.FatalError
            End If

            ' A missing list is refused with error 1041. An empty list returns OK and commits with
            ' nothing written.
            If dataList Is Nothing Then
                Errors.LogError(1041)
                _validationPassed = False
                Return StatusUpdateResult.FatalError
            End If

            If dataList.Count = 0 Then Return StatusUpdateResult.OK

            ' Validate the data contained in the list before actually updating the database
            Dim _result As StatusUpdateResult = ValidateData(dataList)
            ' The whole list is validated before any item is saved, so one invalid item stops all
            ' of them.
            If Not _result = StatusUpdateResult.OK Then _validationPassed = False

            ' If OK then update (only actually any use for the header data list)
            If _validationPassed Then
                For _idx As Integer = 0 To dataList.Count - 1
                    ' Each item goes through the public single-item UpdateData, which checks
                    ' access and validates again before saving. The loop stops at the first
                    ' failure, and that result is returned.
                    _result = UpdateData(dataList.Item(_idx))
                    If Not _result = StatusUpdateResult.OK Then
                        _validationPassed = False
                        Exit For
                    End If
                Next
            End If

            Return _result

        Catch _ex As Exception
            ' The exception is traced and rethrown unchanged; the Finally block still runs
            ' CompleteTransaction.
            Call CUtils.TraceException(_ex)
            Throw

        Finally
            Errors.EndUse()
            '-- commit if create succeeded, otherwise, rollback
            Call CompleteTransaction(_validationPassed)
        End Try

    End Function

    <AutoComplete()>
    Protected Overrides Function InternalUpdateData(dataItem As IPSFNetDataItem) As StatusUpdateResult

        ' _result starts as FatalError, so every early Return before the dispatch completes the
        ' transaction with False. Example: a Nothing item logs error 1043 and returns; the Finally
        ' block evaluates True AndAlso False, so CompleteTransaction gets False.
        Dim _result As StatusUpdateResult = StatusUpdateResult.FatalError
        Dim _validationPassed As Boolean = True

        Try
            Errors.BeginUse()


            If dataItem Is Nothing Then
                Errors.LogError(1043)
                Return StatusUpdateResult.FatalError
            End If

            ' Items in the error, unavailable or not-set states are refused with error 1063, which
            ' receives the data type and the state.
            If dataItem.State = DataStates.PSFDS_ERROR OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
                Errors.LogError(1063, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            End If


            '-- If the item is for retrieved data or deletion then jump straight to the common update code
            Call CheckObjectUpdateableState(dataItem)

            ' An item without a session throws instead of returning a status, with the item's type
            ' name in the exception.
            If Not dataItem.HasSession Then
                Throw New MelretixNullSessionStateException(TypeName(dataItem))
            End If

            ' An unmodified item sets _result to OK before returning, so the transaction completes
            ' with True and nothing is written.
            If Not dataItem.Modified Then
                _result = StatusUpdateResult.OK
                Return _result
            End If

            ' Check access is allowed for this update
            If Not CheckUpdateAccess("PSFBO_Accounts.UpdateData(Item)") Then Return StatusUpdateResult.FatalError

            ' Validate the data passed prior to updating it
            _result = ValidateData(dataItem)
            If Not _result = StatusUpdateResult.OK Then _validationPassed = False

            ' If OK then update
            If _validationPassed Then
                _result = StatusUpdateResult.OK
                ' Only accounts, payment terms and bank accounts are accepted at the top level.
                ' User codes, user field values, statement sheets and statement lines are saved
                ' only through their parent, and any other type logs error 1044.
                Select Case dataItem.DataType
                    Case DataTypes.PSFDT_ACCOUNT
                        _result = __UpdateData_Account(dataItem)
                    Case DataTypes.PSFDT_ACCTTERMS
                        _result = __UpdateData_Terms(dataItem)
                    Case DataTypes.PSFDT_BANKACCOUNT
                        _result = __UpdateData_BankAccount(dataItem)
                    Case Else
                        Errors.LogError(1044, dataItem.DataType)
                        _result = StatusUpdateResult.FatalError
                End Select
            End If

        Catch _ex As Exception
            Call CUtils.TraceException(_ex)
            Throw

        Finally
            Errors.EndUse()
            ' Commits only when validation passed and the save returned OK.
            CompleteTransaction(_validationPassed AndAlso _result = StatusUpdateResult.OK)
        End Try

        Return _result

    End Function

End Class
