' Validates, looks up and checks the usage of ledger accounts, their payment terms, index keys and
' user fields, and bank accounts with their statement sheets and detail lines. Callers enter
' through the public ValidateData overloads, which dispatch by data type to ValidateData_Account,
' ValidateData_AcctPaymentTerms or ValidateData_BankAccount. Those in turn validate the associated
' lists: indexes, terms, user-field values, and bank sheets, details and analysis values. Lookups
' read the session's cached ledger, nominal, account and role elements, or run parameterised
' queries through MelretixSqlHelper against the active database. Validation also writes defaults
' and normalised values back into the items, and each method brackets its work with
' Errors.BeginUse and EndUse.
Imports System.Xml
Imports System.EnterpriseServices
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports MELRETIXNetDAL
Imports MELRETIXNetBaseClasses
Imports NorriLia.MELRETIXNetSession

''' <summary>
''' Because of ComVisible(False), the class is hidden from COM. TransactionOption.NotSupported keeps
''' its methods outside any COM+ transaction, even though each public method carries AutoComplete.
''' </summary>
<ComVisible(False), Transaction(TransactionOption.NotSupported)> _
<MELRETIXContext()> Public Class PSFBO_Accounts_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Accounts_Base

#Region "Constants"

    Protected Const AllAccountTypes As String = "SPAYTXC"
    ''' <summary>
    ''' These are the ledger types whose accounts get address-name and banking checks in
    ''' ValidateData_Account. Membership is tested with IndexOf, so the ledger types S, P and C
    ''' qualify in either case.
    ''' </summary>
    Protected Const NameAccountTypes As String = "SPC"
    ''' <summary>
    ''' These are the ledger types whose accounts get a default tax status of "N" when theirs is not
    ''' among TaxStatuses.
    ''' </summary>
    Protected Const TaxAccountTypes As String = "TX"
    ''' <summary>
    ''' This is the ledger type treated as sub-contractor, whose certificate fields are blanked by
    ''' certificate type and whose NI number is checked.
    ''' </summary>
    Protected Const SubcontractAccountTypes As String = "C"
    Protected Const DetailStatuses As String = "NOH"
    ''' <summary>
    ''' These are the tax status letters accepted as they are; any other non-blank value is replaced
    ''' by "N".
    ''' </summary>
    Protected Const TaxStatuses As String = "NOH"

#End Region

    Protected Overrides Sub Cleanup()
    End Sub

#Region "Private utility functions"

    ''' <summary>
    ''' Reports whether a payment-terms row exists for ledger, account, profile and terms in the
    ''' active company. It returns PossiblyInUse when one does and DoesNotExist otherwise, so it
    ''' never reports NotInUse or DefinitelyInUse.
    ''' </summary>
    Protected Shared Function CheckAccountPaymentTerms(ByVal ledgerCode As String, ByVal accountCode As String, ByVal profileCode As String, ByVal termsToCheck As String) As IsInUse
        Dim inUse As IsInUse = IsInUse.DoesNotExist

        Using Q As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            Q.NoTableLocks = True

            Q.AddStatement()

            Q.AddTable("[D_NAMETERMS]")
            Q.AddField("1")
            Q.SetLimit(1)

            ' A blank account code looks for a row whose ACCOUNT is NULL, which is a ledger-level
            ' terms row, rather than comparing ACCOUNT with an empty string.
            If String.IsNullOrWhiteSpace(accountCode) Then
                Q.AddStatementPredicate(String.Format("[LEDGER]={0} AND [ACCOUNT] IS NULL AND [PROFILE]={1} AND [TERMS]={2}", Q.AddParameter(ledgerCode), Q.AddParameter(profileCode), Q.AddParameter(termsToCheck)))

            Else
                Q.AddStatementPredicate(String.Format("[LEDGER]={0} AND [ACCOUNT]={1} AND [PROFILE]={2} AND [TERMS]={3}", Q.AddParameter(ledgerCode), Q.AddParameter(accountCode), Q.AddParameter(profileCode), Q.AddParameter(termsToCheck)))

            End If

            ' Rows from other companies are excluded, so the same codes in another company do not
            ' count.
            Q.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)

            ' The statement selects the constant 1 with a limit of one row, so a result of 1 means
            ' at least one matching row exists.
            If QueryDataItemInteger(Q) = 1 Then
                inUse = IsInUse.PossiblyInUse

            End If

        End Using

        Return inUse
    End Function

    ''' <summary>
    ''' Tells whether an index key may be used for an account and whether the account already holds
    ''' the given value. The result starts as DefinitelyInUse and is lowered only by the query
    ''' result mapped below.
    ''' </summary>
    Protected Shared Function CheckAccountIndexValue(ByVal ledgerCode As String, ByVal accountCode As String, ByVal indexName As String, ByVal value As String) As IsInUse
        Dim inUse As IsInUse = IsInUse.DefinitelyInUse

        Using Q As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            Q.NoTableLocks = True

            Q.AddStatement()
            Q.AddTable("[M_KEYS]", "[IX]")
            Q.SetLimit(1)

            ' The key must be defined for one of the nine listed key-ledger letters. It must also
            ' either apply to all ledgers (LEDGER NULL) or to this ledger.
            Q.AddStatementPredicate(String.Format("[IX].[KEYNAME]={0} AND [IX].[KEYLEDGER] IN ({1},{2},{3},{4},{5},{6},{7},{8},{9}) AND ([IX].[LEDGER] IS NULL OR [IX].[LEDGER]={10})", _
             Q.AddParameter(indexName), _
             Q.AddParameter("L"), _
             Q.AddParameter("C"), _
             Q.AddParameter("Z"), _
             Q.AddParameter("S"), _
             Q.AddParameter("P"), _
             Q.AddParameter("A"), _
             Q.AddParameter("Y"), _
             Q.AddParameter("T"), _
             Q.AddParameter("X"), _
             Q.AddParameter(ledgerCode)))

            ' The outer join keeps the key row even when the account has no entry with this value,
            ' so "key exists but value absent" can still be told apart from "key missing".
            Q.AddJoin(MelretixSqlHelper.JoinType.Outer, "[D_ACCTKEYS]", "[K]")
            Q.AddJoinPredicate(String.Format("[K].[KEYNAME]=[IX].KEYNAME AND [K].[LEDGER]={0} AND [K].[ACCOUNT]={1} AND [K].[KEYVALUE]={2}", Q.AddParameter(ledgerCode), Q.AddParameter(accountCode), Q.AddParameter(value)))

            ' The joined ID becomes 0 when the account has no matching key value, and stays the
            ' row's ID when it does.
            Q.AddField("ISNULL([K].[ID],0)")

            ' The default of -1 is returned when no key row matched at all.
            Dim count As Integer = QueryDataItemInteger(Q, -1)

            ' For example, no row gives -1 and DoesNotExist. A key with no matching account value
            ' gives 0 and NotInUse. A found account key row with a non-zero ID leaves
            ' DefinitelyInUse.
            Select Case count
                Case -1
                    inUse = IsInUse.DoesNotExist
                Case 0
                    inUse = IsInUse.NotInUse
            End Select
        End Using
        Return inUse
    End Function

    ''' <summary>
    ''' Returns the lowest SHEETNUM stored for the bank account. The sheet renumbering in
    ''' __ValidateData_BankSheetList starts counting from this value.
    ''' </summary>
    Protected Shared Function GetFirstBankSheetNumber(ByVal bankAccountCode As String) As Integer
        Dim res As Integer

        Using Q As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            Q.NoTableLocks = True

            Q.AddStatement()

            Q.AddTable("[D_BANKDETS]")

            Q.AddField("MIN([SHEETNUM])")

            Q.AddStatementPredicate("[BANKACCT]=" & Q.AddParameter(bankAccountCode))

            res = QueryDataItemInteger(Q)
        End Using

        Return res

    End Function

    ''' <summary>
    ''' Validates and completes one account item. In order, it checks the code, resolves and stamps
    ''' the ledger, checks the code range, and copies type, allocation and detail status from the
    ''' ledger. It then checks currency, group, banking, tax and sub-contractor fields, changed
    ''' roles, and finally the index, terms and user-field associations. Some failures return at
    ''' once; others only raise the running status and let later checks continue, so several errors
    ''' can be logged in one pass.
    ''' </summary>
    Protected Function ValidateData_Account(ByVal accountDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim statusToReturn As StatusUpdateResult = StatusUpdateResult.OK

        Try
            ResetCache() ' We call this method to ensure the cache is not stale

            ' Both business objects are disposed when the Using block ends. That includes the
            ' early Return and Exit Try paths.
            Using BOLedgers As IPSFBO_Ledgers_Base = New PSFBO_Ledgers_Base(), BOCurrencies As IPSFBO_Currencies_Base = New PSFBO_Currencies_Base
                Errors.BeginUse()

                ' Checks on null object or a delete
                If accountDataItem Is Nothing Then Exit Try
                ' Exit Try leaves the Using block, runs the Finally that ends the error scope, and
                ' returns OK. A null or deleted item is therefore never validated.
                If accountDataItem.State = DataStates.PSFDS_FORDELETION Then Exit Try

                ' Checks on data that are held in the data item
                Dim ledgerCode As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciLedger)
                Dim accountCode As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciAccount)
                ' Integer.MinValue marks "no ledger id given" and is tested together with a blank
                ' ledger code.
                Dim ledgerKey As Integer = CUtils.DataValueAsInt(accountDataItem, PSFCI_Account.FieldIndices.ciLedgerId, Integer.MinValue)

                If accountDataItem.State = DataStates.PSFDS_NEW Then
                    ' Only new accounts have their code checked against the code pattern with a
                    ' limit of 12. Existing accounts keep whatever code they were saved with.
                    If Not MELRETIXNetSystem.IsCodeValidPattern(accountCode, 12) Then
                        Errors.LogError(1066, accountCode, "account code")
                        SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        Return statusToReturn
                    End If
                End If

                ' Either a ledger code or a ledger id is required. Without both, error 1205 is
                ' fatal and nothing else is checked.
                If String.IsNullOrWhiteSpace(ledgerCode) AndAlso ledgerKey = Integer.MinValue Then
                    Errors.LogError(1205)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    Return statusToReturn
                End If

                Dim ledgerDIToUse As IPSFNetDataItem

                ' When both are present, the code wins and the id in the item is overwritten from
                ' the resolved ledger below.
                If Not String.IsNullOrWhiteSpace(ledgerCode) Then
                    ' get the ledger data item using its code
                    If BOLedgers.CheckLedger(ledgerCode) = IsInUse.DoesNotExist Then
                        Errors.LogError(1209, ledgerCode)
                        SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        Return statusToReturn
                    End If

                    ledgerDIToUse = BOLedgers.Ledger(ledgerCode)

                Else
                    ' get the ledger data item using its Id
                    If BOLedgers.CheckLedger(ledgerKey) = IsInUse.DoesNotExist Then
                        Errors.LogError(1209, ledgerCode)
                        SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        Return statusToReturn
                    End If

                    ledgerDIToUse = BOLedgers.Ledger(ledgerKey)

                End If

                ' The ledger's own code and id are written back, so the account always carries a
                ' matching pair whichever one the caller supplied.
                accountDataItem.ISV(PSFCI_Account.FieldIndices.ciLedger, CUtils.DataValueAsStr(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciLedger))
                accountDataItem.ISV(PSFCI_Account.FieldIndices.ciLedgerId, CUtils.DataValueAsInt(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciId))
                ' ledgerCode is re-read after the write-back, so the range check, error messages,
                ' bank rules and terms validation all use the code as stored on the ledger.
                ledgerCode = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciLedger)

                If accountDataItem.State = DataStates.PSFDS_NEW Then
                    ' We must check that the account is within range for the ledger
                    Dim sourceLedgerStatus As String = CUtils.DataValueAsStr(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciAccountRange, "O")
                    ' Only ledgers with range status U or V, in either case, restrict new account
                    ' codes to the ledger's from/to range. A blank bound is not enforced.
                    If "UV".IndexOf(sourceLedgerStatus, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Dim fromAccount As String = CUtils.DataValueAsStr(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciFromAccount)
                        ' The bounds are compared as strings, not numbers. For example, with a
                        ' from-account of "20", the code "100" is below the range, because "1"
                        ' sorts before "2".
                        If Not String.IsNullOrWhiteSpace(fromAccount) AndAlso accountCode < fromAccount Then
                            Errors.LogError(1207, accountCode, ledgerCode)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.RecoverableError)
                            Return statusToReturn
                        End If
                        Dim toAccount As String = CUtils.DataValueAsStr(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciToAccount)
                        If Not String.IsNullOrWhiteSpace(toAccount) AndAlso accountCode > toAccount Then
                            Errors.LogError(1207, accountCode, ledgerCode)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.RecoverableError)
                            Return statusToReturn
                        End If
                        ' Only status "U" also demands that the code is not used in any ledger.
                        ' Unlike the range failures, this logs 1208 and carries on without
                        ' returning.
                        If sourceLedgerStatus = "U" Then
                            If Not IsAccountUnique(accountCode) Then
                                Errors.LogError(1208, accountCode, ledgerCode)
                                SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                            End If
                        End If
                    End If
                End If

                ' Ensure account name is set and not null
                If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciTitle)) Then
                    ' A blank title becomes "Account " plus the code; for example, code 1001 gets
                    ' the title "Account 1001".
                    accountDataItem.ISV(PSFCI_Account.FieldIndices.ciTitle, "Account " & accountCode)
                End If

                ' Ensure the nominal groups match and that detail statuses are set
                If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciLedger)) Then
                    Errors.LogError(1209, ledgerCode)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    Return statusToReturn
                End If

                ' The account type is always taken from the ledger. The NameAccountTypes,
                ' TaxAccountTypes and SubcontractAccountTypes tests below depend on it.
                Dim ledgerIType As String = CUtils.DataValueAsStr(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciType)
                accountDataItem.ISV(PSFCI_Account.FieldIndices.ciType, ledgerIType)

                accountDataItem.ISV(PSFCI_Account.FieldIndices.ciLedgerId, CUtils.DataValueAsStr(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciId))
                ' The ledger's external allocation flag is copied onto the account and decides the
                ' detail status below.
                Dim isCalcStatus As String = CUtils.DataValueAsStr(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciExternalAlloc)
                accountDataItem.ISV(PSFCI_Account.FieldIndices.ciExternalAlloc, isCalcStatus)

                Dim accountStatus As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciDetailStatus)
                ' With allocation flag "E" the status is forced to "O". Otherwise the ledger's
                ' status rules: "N" forces "N". "O" keeps an account "H" and turns anything else
                ' into "O". "H" keeps an account "O" and turns anything else into "H". For
                ' example, ledger "O" with account "N" gives "O".
                If isCalcStatus = "E" Then
                    accountStatus = "O"
                Else
                    Select Case CUtils.DataValueAsStr(ledgerDIToUse, PSFCI_Ledger.FieldIndices.ciDetailStatus)
                        Case "N"
                            accountStatus = "N"
                        Case "O"
                            If accountStatus <> "H" Then accountStatus = "O"
                        Case "H"
                            If accountStatus <> "O" Then accountStatus = "H"
                    End Select
                End If
                accountDataItem.ISV(PSFCI_Account.FieldIndices.ciDetailStatus, accountStatus)

                ' The ledger item is released here, so code below this point must not read
                ' ledgerDIToUse.
                FreeObject(ledgerDIToUse, True)

                ' Ensure the account currency is set and valid
                Dim accountCurrency As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciCurrency)
                ' A blank currency is accepted. Only a given currency that does not exist is
                ' fatal.
                If Not String.IsNullOrWhiteSpace(accountCurrency) AndAlso BOCurrencies.CheckCurrency(accountCurrency) = IsInUse.DoesNotExist Then
                    Errors.LogError(2201, accountCurrency)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                End If

                ' Ensure Group Number is within valid range
                Dim groupNum As Integer = CUtils.DataValueAsInt(accountDataItem, PSFCI_Account.FieldIndices.ciAccess)
                ' The group number must lie from 0 to the session's group access level. For
                ' example, at level 5, the values 0 to 5 pass and 6 fails with error 1038.
                If groupNum < 0 OrElse groupNum > ContextUtilities.Session.GroupAccessLevel Then
                    Errors.LogError(1038, groupNum, ContextUtilities.Session.GroupAccessLevel)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                End If

                ' The address name falls back to the title, which was itself defaulted above, so
                ' name-type accounts never end with a blank address name.
                If NameAccountTypes.IndexOf(ledgerIType, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' We have an S, P, or C account so set the name and other default fields
                    If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciAddressName)) Then accountDataItem.ISV(PSFCI_Account.FieldIndices.ciAddressName, CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciTitle))
                    ' Check the bank ledger and account if the account has a specified bank ledger
                    Dim bankNominal As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciFactorLedger)
                    Dim bankAccount As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciFactorAccount)
                    ' When a factor ledger is given, the factor account must exist in it. When
                    ' only an account is given, that account is cleared rather than rejected.
                    If Not String.IsNullOrWhiteSpace(bankNominal) Then
                        If CheckAccount(bankNominal, bankAccount) = IsInUse.DoesNotExist Then
                            Errors.LogError(1210, bankNominal, bankAccount)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(bankAccount) Then
                        accountDataItem.ISV(PSFCI_Account.FieldIndices.ciFactorAccount, String.Empty)
                    End If

                    ' A pay method is required only when the ledger demands bank details. The B
                    ' and D checks below run whether or not it is mandatory.
                    Dim bankingMandatory As Boolean = AreBankDetailsMandatory(ledgerCode)
                    Dim payMethod As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciBankMediaType)
                    If String.IsNullOrWhiteSpace(payMethod) Then
                        If bankingMandatory Then
                            Errors.LogError(1271, ledgerCode)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        End If
                    End If

                    Dim sortCode As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciBankSortCode)
                    If String.IsNullOrWhiteSpace(sortCode) Then
                        ' A missing sort code is fatal only for pay methods B and D. A sort code
                        ' that is given is always checked with IsSortCodeValid, whatever the pay
                        ' method.
                        If payMethod = "B" OrElse payMethod = "D" Then
                            Errors.LogError(1272)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        End If
                    ElseIf Not CUtils.IsSortCodeValid(sortCode) Then
                        Errors.LogError(1273, sortCode)
                        SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    End If

                    ' Methods B and D both need an account number, but only B has the number
                    ' itself checked with IsValidBankAccountNumber.
                    If payMethod = "B" OrElse payMethod = "D" Then
                        Dim accountNumber As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciBankAccountNumber)
                        If String.IsNullOrWhiteSpace(accountNumber) Then
                            Errors.LogError(1275)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        ElseIf payMethod = "B" AndAlso Not CUtils.IsValidBankAccountNumber(accountNumber) Then
                            Errors.LogError(1276, accountNumber)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        End If
                    End If

                    Dim bacsProfile As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciBankName)
                    ' For pay method B, the field read from ciBankName must also be filled in.
                    If String.IsNullOrWhiteSpace(bacsProfile) AndAlso payMethod = "B" Then
                        Errors.LogError(1274)
                        SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    End If
                End If

                ' For ledger types T and X, any tax status outside TaxStatuses is replaced with
                ' "N" rather than reported.
                If TaxAccountTypes.IndexOf(ledgerIType, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' We have a type TX record so set the correct status
                    Dim taxStatus As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciTaxStatus)
                    If TaxStatuses.IndexOf(taxStatus, StringComparison.OrdinalIgnoreCase) < 0 Then
                        accountDataItem.ISV(PSFCI_Account.FieldIndices.ciTaxStatus, "N")
                    End If
                End If

                If SubcontractAccountTypes.IndexOf(ledgerIType, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' We have a sub-contractor account. Check its CIS status and blank field(s) as appropriate
                    Dim accountCISStatus As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciCertType)
                    ' Each certificate type clears the fields it does not use. CIS4P clears the
                    ' user, company registration and certificate number. CIS4T clears the NI
                    ' number and user. CIS5 clears only the NI number. Other values clear nothing.
                    Select Case accountCISStatus
                        Case "CIS4P"
                            accountDataItem.ISV(PSFCI_Account.FieldIndices.ciCertUser, Nothing)
                            accountDataItem.ISV(PSFCI_Account.FieldIndices.ciCertCmpyReg, Nothing)
                            accountDataItem.ISV(PSFCI_Account.FieldIndices.ciCertNum, Nothing)
                        Case "CIS4T"
                            accountDataItem.ISV(PSFCI_Account.FieldIndices.ciCertNiNumber, Nothing)
                            accountDataItem.ISV(PSFCI_Account.FieldIndices.ciCertUser, Nothing)
                        Case "CIS5"
                            accountDataItem.ISV(PSFCI_Account.FieldIndices.ciCertNiNumber, Nothing)
                    End Select

                    ' If a NI number is specified, validate it.
                    Dim niNumber As String = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciCertNiNumber)
                    ' The NI check runs after the blanking above, so a CIS4T or CIS5 account is
                    ' never rejected for its NI number.
                    If Not String.IsNullOrWhiteSpace(niNumber) Then
                        If Not CUtils.IsValidNINumber(niNumber) Then
                            Errors.LogError(1277, niNumber)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        End If
                    End If
                End If

                ' Check roles
                Dim secRole As String
                secRole = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciRoleView)
                ' Roles are looked up only when set and changed in this edit. A role that was
                ' removed from the cache after being saved does not block later edits of other
                ' fields.
                If Not String.IsNullOrWhiteSpace(secRole) AndAlso accountDataItem.ValueHasChanged(PSFCI_Account.FieldIndices.ciRoleView) Then
                    If GetCachedRole(secRole) Is Nothing Then
                        Errors.LogError(8014, "View", secRole)
                        SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    End If
                End If

                secRole = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciRoleModify)
                If Not String.IsNullOrWhiteSpace(secRole) AndAlso accountDataItem.ValueHasChanged(PSFCI_Account.FieldIndices.ciRoleModify) Then
                    If GetCachedRole(secRole) Is Nothing Then
                        Errors.LogError(8014, "Modify", secRole)
                        SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    End If
                End If

                secRole = CUtils.DataValueAsStr(accountDataItem, PSFCI_Account.FieldIndices.ciRolePost)
                If Not String.IsNullOrWhiteSpace(secRole) AndAlso accountDataItem.ValueHasChanged(PSFCI_Account.FieldIndices.ciRolePost) Then
                    If GetCachedRole(secRole) Is Nothing Then
                        Errors.LogError(8014, "Post", secRole)
                        SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    End If
                End If

                ' Now validate associations
                For Each idx As IPSFNetDataItem In accountDataItem.AssocList(DataTypes.PSFDT_ACCTINDEX)
                    ' Each associated index, terms and user-field item is validated, and its
                    ' result is folded into this account's status through SetUpdateResult.
                    SetUpdateResult(statusToReturn, ValidateData_AcctIndex(idx))
                Next

                For Each term As IPSFNetDataItem In accountDataItem.AssocList(DataTypes.PSFDT_ACCTTERMS)
                    ' ledgerCode is the resolved ledger's code, also when the ledger came only by
                    ' key.
                    SetUpdateResult(statusToReturn, ValidateData_AcctPaymentTerms(term, ledgerCode, accountCode))
                Next

                For Each uf As IPSFNetDataItem In accountDataItem.AssocList(DataTypes.PSFDT_ACCTUF)
                    SetUpdateResult(statusToReturn, ValidateData_AcctUFValue(uf))
                Next
            End Using

        Catch pEx As MelretixDataAccessLayerException
            ' Data-layer exceptions are logged as they are, while any other exception is logged
            ' with code 1037. Both make the account a fatal error.
            CUtils.TraceException(pEx)
            Errors.LogException(pEx)
            statusToReturn = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            statusToReturn = StatusUpdateResult.FatalError
        Finally
            ' EndUse runs on every exit, including early Returns and Exit Try, and closes the
            ' scope opened by BeginUse.
            Errors.EndUse()
        End Try
        Return statusToReturn
    End Function

    ''' <summary>
    ''' Validates one payment-terms item, using ledger and account codes from the caller or, when
    ''' blank, from the item. The codes are written to the item. A named profile replaces the
    ''' user-defined fields with the profile's values; otherwise each field is checked or clamped.
    ''' Invalid letter codes are recoverable errors, while a missing code pair or a bad discount
    ''' nominal is fatal.
    ''' </summary>
    Protected Function ValidateData_AcctPaymentTerms(ByVal termsDataItem As IPSFNetDataItem, ByVal ledgerCode As String, ByVal accountCode As String) As StatusUpdateResult
        Dim statusToReturn As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Using BOLedgers As New PSFBO_Ledgers_Base, BONominals As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base()
                Errors.BeginUse()

                ' Checks on null object or a delete
                If termsDataItem Is Nothing Then Exit Try
                If termsDataItem.State = DataStates.PSFDS_FORDELETION Then Exit Try

                ' Ensure codes are set
                If String.IsNullOrWhiteSpace(ledgerCode) Then ledgerCode = CUtils.DataValueAsStr(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciLedger)
                If String.IsNullOrWhiteSpace(accountCode) Then accountCode = CUtils.DataValueAsStr(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciAccount)

                ' Codes come first from the parameters and then from the item. If either is still
                ' blank after that, error 1211 is fatal.
                If String.IsNullOrWhiteSpace(ledgerCode) OrElse String.IsNullOrWhiteSpace(accountCode) Then
                    Errors.LogError(1211)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    Return statusToReturn
                End If

                ' Checks on data that are held in the data item
                termsDataItem.ISV(PSFCI_AccountTerm.FieldIndices.ciLedger, ledgerCode)
                termsDataItem.ISV(PSFCI_AccountTerm.FieldIndices.ciAccount, accountCode)

                Dim profileId As String = CUtils.DataValueAsStr(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciProfile)

                If Not String.IsNullOrWhiteSpace(profileId) Then
                    ' We are using a profile so populate the terms dataitem from the profile
                    If Not PopulatePaymentTermsFromProfile(ledgerCode, profileId, termsDataItem) Then
                        ' Problems populating the record
                        Errors.LogError(1214, ledgerCode, profileId)
                        SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    End If
                    ' With a profile, the field checks below are skipped. The copied values are
                    ' taken as they are, and the status stays OK unless the profile could not be
                    ' loaded.
                    Exit Try
                End If

                ' OK no profile so we are using user-defined terms

                Dim nominalCode = CUtils.DataValueAsStr(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciDiscountNominal)
                ' The discount nominal is checked without a security check. Only InvalidNominal is
                ' fatal and ends validation.
                If BONominals.CheckNominalAccess(SecurityCheckType.NoCheck, nominalCode) = NominalAccessStatus.InvalidNominal Then
                    Errors.LogError(1200, nominalCode)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    Return statusToReturn
                End If

                ' Check the order status is valid
                Dim orderStatus As String = CUtils.DataValueAsStr(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciTerms)
                ' The accepted terms codes are O, N, D and M, in either case. Anything else, blank
                ' included, is a recoverable error 1212.
                If String.IsNullOrWhiteSpace(orderStatus) OrElse ("ONDM".IndexOf(orderStatus, StringComparison.OrdinalIgnoreCase) < 0) Then
                    Errors.LogError(1212, orderStatus, "O,N,D,M")
                    SetUpdateResult(statusToReturn, StatusUpdateResult.RecoverableError)
                End If

                Dim graceMonths As Integer = CUtils.DataValueAsInt(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciTermMonths)
                ' Negative month, day, rate and grace values are clamped to 0 and written back,
                ' not reported. For example, -3 months becomes 0.
                If graceMonths < 0 Then graceMonths = 0
                termsDataItem.ISV(PSFCI_AccountTerm.FieldIndices.ciTermMonths, graceMonths)

                Dim discPeriod As Integer = CUtils.DataValueAsInt(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciTermDays)
                If discPeriod < 0 Then discPeriod = 0
                termsDataItem.ISV(PSFCI_AccountTerm.FieldIndices.ciTermDays, discPeriod)

                Dim discPercent As Decimal = CUtils.DataValueAsDecimal(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciTermRate)
                If discPercent < 0 Then discPercent = 0
                termsDataItem.ISV(PSFCI_AccountTerm.FieldIndices.ciTermRate, discPercent)

                Dim discCalcType As String = CUtils.DataValueAsStr(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciTermType)
                ' The discount calculation type must be N or G. A bad value is recoverable, and
                ' checking continues.
                If String.IsNullOrWhiteSpace(discCalcType) OrElse ("NG".IndexOf(discCalcType, StringComparison.OrdinalIgnoreCase) < 0) Then
                    Errors.LogError(1213, discCalcType, "N,G")
                    SetUpdateResult(statusToReturn, StatusUpdateResult.RecoverableError)
                End If

                Dim addMonths As Integer = CUtils.DataValueAsInt(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciGracePeriod)
                If addMonths < 0 Then addMonths = 0
                termsDataItem.ISV(PSFCI_AccountTerm.FieldIndices.ciGracePeriod, addMonths)

                Dim addOn As String = CUtils.DataValueAsStr(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciWriteoffType)
                ' The write-off type must be P or A. Again, a bad value is recoverable.
                If String.IsNullOrWhiteSpace(addOn) OrElse "PA".IndexOf(addOn, StringComparison.OrdinalIgnoreCase) < 0 Then
                    Errors.LogError(1215, addOn, "P,A")
                    SetUpdateResult(statusToReturn, StatusUpdateResult.RecoverableError)
                End If

                Dim addOnAmount As Decimal = CUtils.DataValueAsDecimal(termsDataItem, PSFCI_AccountTerm.FieldIndices.ciWriteoffValue)
                ' The write-off value is not checked; it is only read as a decimal and written
                ' back in that form.
                termsDataItem.ISV(PSFCI_AccountTerm.FieldIndices.ciWriteoffValue, addOnAmount)

            End Using

        Catch pEx As MelretixDataAccessLayerException
            CUtils.TraceException(pEx)
            Errors.LogException(pEx)
            statusToReturn = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            statusToReturn = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return statusToReturn

    End Function

    ''' <summary>
    ''' Loads the stored profile terms row for the ledger and profile and copies its ten terms
    ''' fields into accountTerms. It returns False when either code is blank or when the row does
    ''' not load to state OK.
    ''' </summary>
    Private Function PopulatePaymentTermsFromProfile(ByVal ledgerCode As String, ByVal profileName As String, ByVal accountTerms As IPSFNetDataItem) As Boolean
        If String.IsNullOrWhiteSpace(ledgerCode) Or String.IsNullOrWhiteSpace(profileName) Then Return False
        ' Get the profile dataitem

        Dim profileDI As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_AccountTerm), False)

        profileDI.InitValue(PSFCI_AccountTerm.FieldIndices.ciLedger, ledgerCode)
        profileDI.InitValue(PSFCI_AccountTerm.FieldIndices.ciProfile, profileName)
        ' The key is built from the two initialised fields, so LoadAll reads the profile row by
        ' ledger and profile.
        CType(profileDI, MELRETIXDataItemBase).ForceKeySetFromData()

        profileDI.State = DataStates.PSFDS_OK

        profileDI.LoadAll()

        ' A failed or missing load leaves the state other than OK. The caller then logs error 1214
        ' and nothing is copied.
        If profileDI.State <> DataStates.PSFDS_OK Then Return False

        'copy the data from the profile to the account terms
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciTitle, profileDI, accountTerms)
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciTerms, profileDI, accountTerms)
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciTermType, profileDI, accountTerms)
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciTermDays, profileDI, accountTerms)
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciTermMonths, profileDI, accountTerms)
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciTermRate, profileDI, accountTerms)
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciGracePeriod, profileDI, accountTerms)
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciDiscountNominal, profileDI, accountTerms)
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciWriteoffType, profileDI, accountTerms)
        CUtils.CopyDataItemField(PSFCI_AccountTerm.FieldIndices.ciWriteoffValue, profileDI, accountTerms)

        Return True

    End Function

    ''' <summary>
    ''' Validates terms on their own, with both codes taken from the item itself.
    ''' </summary>
    Protected Function ValidateData_AcctPaymentTerms(ByVal termsDataItem As IPSFNetDataItem) As StatusUpdateResult
        Return ValidateData_AcctPaymentTerms(termsDataItem, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Validates a bank account item: its code, default title, nominal and nominal account, sort
    ''' code and group. It then renumbers and re-balances its statement sheets and details. A blank
    ''' code or invalid nominal returns at once; the other failures are collected.
    ''' </summary>
    Protected Function ValidateData_BankAccount(ByVal bankAccountDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim statusToReturn As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Using BONominals As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
                Errors.BeginUse()

                ' Checks on null object or a delete
                If bankAccountDataItem Is Nothing Then Exit Try
                If bankAccountDataItem.State = DataStates.PSFDS_FORDELETION Then Exit Try

                ' Checks on data that are held in the data item

                ' mandatory fields
                Dim bankAcctCode As String = CUtils.DataValueAsStr(bankAccountDataItem, PSFCI_BankAccount.FieldIndices.ciBankAcct)

                ' Without a bank account code nothing else can be checked, so error 1216 is fatal.
                If String.IsNullOrWhiteSpace(bankAcctCode) Then
                    Errors.LogError(1216)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    Return statusToReturn
                End If

                ' A blank title defaults to the code plus " account"; for example, "BANK1" gets
                ' "BANK1 account".
                If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(bankAccountDataItem, PSFCI_BankAccount.FieldIndices.ciTitle)) Then
                    bankAccountDataItem.ISV(PSFCI_BankAccount.FieldIndices.ciTitle, bankAcctCode & " account")
                End If

                Dim bankNominal As String = CUtils.DataValueAsStr(bankAccountDataItem, PSFCI_BankAccount.FieldIndices.ciNominal)
                ' A nominal that fails to resolve ends validation before the sheets are touched.
                If BONominals.CheckNominalAccess(SecurityCheckType.NoCheck, bankNominal) = NominalAccessStatus.InvalidNominal Then
                    Errors.LogError(1200, bankNominal)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                    Return statusToReturn
                End If

                Dim bankNomAcct As String = CUtils.DataValueAsStr(bankAccountDataItem, PSFCI_BankAccount.FieldIndices.ciAccount)
                ' A nominal account is optional. When given, any access status up to and including
                ' InvalidNominal is fatal.
                If Not String.IsNullOrWhiteSpace(bankNomAcct) AndAlso BONominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, bankNominal, bankNomAcct) <= NominalAccountAccessStatus.InvalidNominal Then
                    Errors.LogError(1217, bankNomAcct, bankNominal)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                End If

                Dim sortCode As String = CUtils.DataValueAsStr(bankAccountDataItem, PSFCI_BankAccount.FieldIndices.ciSortCode)
                ' The sort code is required and must have at least 6 characters. Its format is not
                ' checked further here.
                If (String.IsNullOrWhiteSpace(sortCode)) OrElse (sortCode.Length < 6) Then
                    Errors.LogError(1218, sortCode)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                End If

                Dim groupId As Integer = CUtils.DataValueAsInt(bankAccountDataItem, PSFCI_BankAccount.FieldIndices.ciAccess)
                ' The same group range rule applies as for accounts: 0 up to the session's group
                ' access level.
                If (groupId < 0) OrElse (groupId > ContextUtilities.Session.GroupAccessLevel) Then
                    Errors.LogError(1038, groupId, ContextUtilities.Session.GroupAccessLevel)
                    SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                End If

                ' Check bank statement details
                SetUpdateResult(statusToReturn, __ValidateData_BankSheetList(bankAccountDataItem, bankAccountDataItem.AssocList(DataTypes.PSFDT_BANKSHEET)))

            End Using

        Catch pEx As MelretixDataAccessLayerException
            CUtils.TraceException(pEx)
            Errors.LogException(pEx)
            statusToReturn = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            statusToReturn = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return statusToReturn
    End Function

    ''' <summary>
    ''' Keeps sheet numbers consecutive and running balances correct across a bank account's sheets.
    ''' The first pass renumbers the sheets from the lowest stored sheet number. The second pass
    ''' carries a running total across the sheets, and from the first new, changed or otherwise
    ''' altered sheet onward it rewrites each detail's balance, entry number and sheet number, and
    ''' validates each detail.
    ''' </summary>
    Private Function __ValidateData_BankSheetList(ByVal bankAccountDataItem As IPSFNetDataItem,
                                                  ByVal bankStatementSheetList As IPSFNetDataList) As StatusUpdateResult
        Dim statusToReturn As StatusUpdateResult = StatusUpdateResult.OK
        Dim bankStatementSheet As IPSFNetDataItem

        Try
            Errors.BeginUse()

            ' The bank account code is taken by position, from field 1 of the item, and stamped on
            ' new sheets and details.
            Dim bankAccountCode As String = CUtils.DataValueAsStr(bankAccountDataItem, 1)
            Dim expectedBankSheetNumber As Integer = GetFirstBankSheetNumber(bankAccountCode)
            Dim i As Integer
            Dim itemState As DataStates

            ' Only new and OK sheets take a number; other states, such as items marked for
            ' deletion, are skipped. For example, with a stored minimum of 5 and sheets [OK 5,
            ' deleted 6, OK 7, new], the third becomes 6 and the new one 7.
            For i = 0 To bankStatementSheetList.Count - 1
                itemState = bankStatementSheetList.ItemState(i)
                If itemState = DataStates.PSFDS_NEW Then
                    bankStatementSheet = bankStatementSheetList.Item(i)
                    bankStatementSheet.ISV(0, bankAccountCode)
                    bankStatementSheet.ISV(1, expectedBankSheetNumber)
                    expectedBankSheetNumber += 1
                ElseIf itemState = DataStates.PSFDS_OK Then
                    bankStatementSheet = bankStatementSheetList.Item(i)
                    ' Only sheets whose number has shifted are renumbered. Their stored number
                    ' stays in sequence, so nothing is written.
                    If CUtils.DataValueAsInt(bankStatementSheet, 1) <> expectedBankSheetNumber Then
                        ' The sheet and its details are fully loaded before its number changes, so
                        ' its details are in memory for the second pass to restamp.
                        bankStatementSheet.LoadAll()
                        bankStatementSheet.AssocList(DataTypes.PSFDT_BANKDETAIL).PreCache = True
                        bankStatementSheet.AssocList(DataTypes.PSFDT_BANKDETAIL).LoadAll()
                        bankStatementSheet.ISV(1, expectedBankSheetNumber)
                    End If
                    expectedBankSheetNumber += 1
                End If
            Next

            ' runningTotal starts at zero and carries across all sheets. Each detail's balance
            ' field 7 therefore holds the cumulative balance of the whole account, not of one
            ' sheet.
            Dim consistentSheet As Boolean = False
            Dim runningTotal As Decimal = 0
            Dim sheetTotal As Decimal

            For i = 0 To bankStatementSheetList.Count - 1

                bankStatementSheet = bankStatementSheetList.Item(i)

                If Not consistentSheet Then
                    ' Leading sheets that are OK and unmodified contribute their stored value
                    ' without loading details. This assumes their stored balances are already
                    ' right.
                    If (bankStatementSheetList.ItemState(i) = DataStates.PSFDS_OK) AndAlso (Not bankStatementSheetList.ItemModified(i)) Then
                        runningTotal += CUtils.DataValueAsDecimal(bankStatementSheet, PSFCI_BankSheet.FieldIndices.ciValue)
                    Else
                        ' Once set, consistentSheet stays True. Every later sheet is recomputed
                        ' even if it is itself unmodified, because its running balances depend on
                        ' the earlier change.
                        consistentSheet = True
                    End If
                End If

                If consistentSheet Then

                    ' Setup running balance for a sheet and nband entries
                    sheetTotal = 0
                    ' Entry numbers restart at 1 on each recomputed sheet, and the sheet number is
                    ' the one assigned in the first pass.
                    Dim statementDetailList As IPSFNetDataList = bankStatementSheet.AssocList(DataTypes.PSFDT_BANKDETAIL)
                    Dim entryNumber As Integer = 1
                    Dim sheetNumber As Integer = CUtils.DataValueAsInt(bankStatementSheet, 1)

                    For Each bankStatementDetailItem As IPSFNetDataItem In statementDetailList

                        ' Take care of detail line numbers
                        If bankStatementDetailItem.State = DataStates.PSFDS_NEW OrElse bankStatementDetailItem.State = DataStates.PSFDS_OK Then

                            ' Maintain sub-totals
                            runningTotal += CUtils.DataValueAsDecimal(bankStatementDetailItem, 6)
                            ' Field 6 of each new or OK detail adds to both totals. For example,
                            ' after a stored sheet of 100, details of 30 and -10 get balances 130
                            ' and 120 and entry numbers 1 and 2, and the sheet total becomes 20.
                            sheetTotal += CUtils.DataValueAsDecimal(bankStatementDetailItem, 6)

                            ' Update running sheet balance only when necessary
                            If (bankStatementDetailItem.State = DataStates.PSFDS_NEW) OrElse (CUtils.DataValueAsDecimal(bankStatementDetailItem, 7) <> runningTotal) Then
                                ' The balance is written for new details, and for existing ones
                                ' only when it differs, so unchanged rows are not marked as
                                ' modified.
                                bankStatementDetailItem.ISV(7, runningTotal)
                            End If

                            ' Took care of entry numbering ONLY IF it's changed
                            If CUtils.DataValueAsInt(bankStatementDetailItem, 3) <> entryNumber Then
                                ' Renumbering is written only on change, for the same reason as
                                ' the balance.
                                bankStatementDetailItem.ISV(3, entryNumber)
                            End If

                            ' Took care of sheet numbering ONLY IF it's changed
                            If CUtils.DataValueAsInt(bankStatementDetailItem, 2) <> sheetNumber Then
                                bankStatementDetailItem.ISV(2, sheetNumber)
                            End If

                            ' Initialise a new entry number
                            If bankStatementDetailItem.State = DataStates.PSFDS_NEW Then
                                ' New details also get the bank account code and their sheet
                                ' number, since they arrive without them.
                                bankStatementDetailItem.ISV(1, bankAccountCode)
                                bankStatementDetailItem.ISV(2, sheetNumber)
                            End If

                            ' Details in other states, such as ones marked for deletion, neither
                            ' take an entry number nor add to the totals.
                            entryNumber += 1
                        End If

                        'Always save this value for convenience
                        bankStatementSheet.ISV(2, sheetTotal)

                        ' Each detail of a recomputed sheet is validated whatever its state. That
                        ' includes its date and analysis values, and the result is folded into the
                        ' sheet list's status.
                        SetUpdateResult(statusToReturn, __ValidateData_BankDetail(bankAccountDataItem, bankStatementDetailItem))
                    Next

                End If

            Next

        Finally
            Errors.EndUse()
        End Try

        Return statusToReturn
    End Function

    ''' <summary>
    ''' Normalises a statement detail's date and validates its analysis values.
    ''' </summary>
    Private Function __ValidateData_BankDetail(ByVal bankAccount As IPSFNetDataItem, ByVal bankStatementDetail As IPSFNetDataItem) As StatusUpdateResult
        Dim statusToReturn As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            ' Zerofill date field to avoid date range error.
            Dim zeroDate As Date = CUtils.DateOnly(CUtils.DataValueAsDate(bankStatementDetail, 4, True))
            bankStatementDetail.ISV(4, zeroDate)

            SetUpdateResult(statusToReturn, ValidateData_BankDetailAnalysisValues(bankAccount, bankStatementDetail))

        Finally
            Errors.EndUse()
        End Try

        Return statusToReturn
    End Function

    ''' <summary>
    ''' Checks a detail's analysis values against the user-field sets that apply to the bank
    ''' account. These are the global set for the current app mode and, when the bank account's
    ''' nominal has one, that nominal's set. Each value found for a set entry is validated. The
    ''' number of matched live values must then equal the number of OK or new values in the list.
    ''' </summary>
    Private Function ValidateData_BankDetailAnalysisValues(ByVal bankAccount As IPSFNetDataItem, ByVal bankStatementDetail As IPSFNetDataItem) As StatusUpdateResult
        Dim detailAnalysisList As IPSFNetDataList = bankStatementDetail.AssocList(DataTypes.PSFDT_BANK_ANALYSIS_VALUE)

        ' An unmodified list is taken as already valid and skipped entirely.
        If Not detailAnalysisList.Modified Then Return StatusUpdateResult.OK

        ' There may have been some updates - but these could be add deletions or updates
        ' One way to check for issues would be to set a flag whenever an item is deleted and then check
        ' that at least one item exists - or just check the number of items to see if it is consistent
        ' with the number of items that require analysis coding.

        Dim statusResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            ' Field 3 of the bank account is read as the nominal reference that may bring a second
            ' user-field set.
            Dim nominalRef As String = CUtils.DataValueAsStr(bankAccount, 3)

            ' we now need to see how many UFs we should have for the bank account
            Dim nominalUFSetId As Integer = Integer.MinValue
            ' nominalUFSetId stays Integer.MinValue when there is no nominal, no cached nominal or
            ' no set id on it. The second set is then skipped.
            If Not String.IsNullOrWhiteSpace(nominalRef) Then
                Dim nominal As XmlElement = GetCachedNominal(nominalRef)
                If nominal IsNot Nothing Then
                    nominalUFSetId = CUtils.StrAsInt(nominal.GetAttribute(AttributeUserfieldSetId), Integer.MinValue)
                End If
            End If

            ' Section to deal with analysis codes
            Dim bankAccountUFSet As XmlElement
            Dim bankAccountUFValue As IPSFNetDataItem

            ' Field 3 of the detail is passed to the analysis check and to the error messages
            ' below.
            Dim entryDate As Integer = CUtils.DataValueAsInt(bankStatementDetail, 3)

            Dim bankAccountUFValueCount As Integer = 0

            ' Pass 1 always uses the global set for the session's app mode. Pass 2 uses the
            ' nominal's set, and is skipped via Continue For when there is none.
            For bASet As Integer = 1 To 2
                bankAccountUFSet = Nothing

                If bASet = 1 Then
                    bankAccountUFSet = GetCachedUserfieldSet(GetGlobalUserfieldSetId(String.Empty, ContextUtilities.Session.AppMode))
                ElseIf nominalUFSetId <> Integer.MinValue Then
                    bankAccountUFSet = GetCachedUserfieldSet(nominalUFSetId)
                Else
                    Continue For
                End If

                If bankAccountUFSet IsNot Nothing Then
                    Dim ufKeyList As XmlNodeList = bankAccountUFSet.SelectNodes(NodeUserfieldSetEntry)
                    If ufKeyList IsNot Nothing Then
                        For Each userFieldKey As XmlElement In ufKeyList
                            Dim keyId As Integer = CUtils.StrAsInt(userFieldKey.GetAttribute(AttributeUserfieldId))
                            ' Values are matched to set entries by field 2 holding the entry's
                            ' user-field id. A set entry with no value does not raise an error
                            ' here.
                            bankAccountUFValue = detailAnalysisList.FindItem(2, keyId)

                            If bankAccountUFValue IsNot Nothing _
                                AndAlso bankAccountUFValue.State <> DataStates.PSFDS_FORDELETION Then

                                ' Only values not marked for deletion count toward the match total
                                ' that is compared below.
                                bankAccountUFValueCount += 1

                                Dim analysisValue As String = CUtils.DataValueAsStr(bankAccountUFValue, 3)
                                Dim keyTitle As String = userFieldKey.GetAttribute("d")
                                Dim keyType As UFTypes = CType(CUtils.StrAsInt(userFieldKey.GetAttribute("h")), UFTypes)
                                Dim keyList As String = userFieldKey.GetAttribute(AttributeKeyList)
                                Dim kledgerKey As Integer = CUtils.StrAsInt(userFieldKey.GetAttribute("y"))

                                If Not String.IsNullOrWhiteSpace(analysisValue) Then
                                    ' Only non-blank values are checked. The value is written back
                                    ' to field 3 after the check.
                                    SetUpdateResult(statusResult, ValidateAnalysisFieldValue(analysisValue, keyTitle, keyType, keyList, kledgerKey, entryDate, False))
                                    bankAccountUFValue.ISV(3, analysisValue)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ' Every OK or new value in the list is counted, whether or not it belongs to either
            ' set.
            Dim detailAnalysisCount As Integer = 0
            For Each anlysValDataItem As IPSFNetDataItem In detailAnalysisList
                If (anlysValDataItem.State = DataStates.PSFDS_OK) OrElse (anlysValDataItem.State = DataStates.PSFDS_NEW) Then detailAnalysisCount += 1
            Next

            ' A mismatch, such as a value for a key in neither set, is fatal. For example, 2
            ' matched values against 3 live ones logs 1076 when there is a nominal, else 1084.
            If bankAccountUFValueCount <> detailAnalysisCount Then
                If Not String.IsNullOrWhiteSpace(nominalRef) Then
                    Errors.LogError(1076, entryDate, nominalRef)
                Else
                    Errors.LogError(1084, entryDate)
                End If
                statusResult = StatusUpdateResult.FatalError
            End If

        Finally
            Errors.EndUse()
        End Try

        Return statusResult

    End Function

    ''' <summary>
    ''' Requires an index item to have both a name and a value. Both errors can be logged for the
    ''' same item.
    ''' </summary>
    Protected Function ValidateData_AcctIndex(ByVal accountIndexDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim statusToReturn As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Checks on null object or a delete
            If accountIndexDataItem Is Nothing Then Exit Try
            If accountIndexDataItem.State = DataStates.PSFDS_FORDELETION Then Exit Try

            Dim indexNumber As String = CUtils.DataValueAsStr(accountIndexDataItem, PSFCI_AccountIndex.FieldIndices.ciName)
            If String.IsNullOrWhiteSpace(indexNumber) Then
                Errors.LogError(1241)
                SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
            End If

            Dim indexValue As String = CUtils.DataValueAsStr(accountIndexDataItem, PSFCI_AccountIndex.FieldIndices.ciValue)
            If String.IsNullOrWhiteSpace(indexValue) Then
                Errors.LogError(1242, indexNumber)
                SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
            End If

        Catch pEx As MelretixDataAccessLayerException
            CUtils.TraceException(pEx)
            Errors.LogException(pEx)
            statusToReturn = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            statusToReturn = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return statusToReturn
    End Function

    ''' <summary>
    ''' Checks and normalises one account user-field value by its type. It first checks mandatory
    ''' blanks, then parses or looks up the value, and then writes the normalised string back.
    ''' Errors are logged and raise the status, but the value is still written.
    ''' </summary>
    Protected Function ValidateData_AcctUFValue(ByVal accountUserfieldDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim statusToReturn As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Checks on null object or a delete
            If accountUserfieldDataItem Is Nothing Then Exit Try
            If accountUserfieldDataItem.State = DataStates.PSFDS_FORDELETION Then Exit Try

            ' Check Userfield
            Dim userFieldValue As String = CUtils.DataValueAsStr(accountUserfieldDataItem, PSFCI_AccountUFValue.FieldIndices.ciValue)
            Dim userFieldName As String = CUtils.DataValueAsStr(accountUserfieldDataItem, PSFCI_AccountUFValue.FieldIndices.ciTitle)
            Dim mandatoryUF As Boolean = CUtils.DataValueAsBoolean(accountUserfieldDataItem, PSFCI_AccountUFValue.FieldIndices.ciMandatory)
            ' A mandatory field that is blank fails here. The type checks below may log a second
            ' error for the same value.
            If mandatoryUF AndAlso String.IsNullOrWhiteSpace(userFieldValue) Then
                Errors.LogError(1243, userFieldName)
                SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
            End If

            Select Case CType(CUtils.DataValueAsInt(accountUserfieldDataItem, PSFCI_AccountUFValue.FieldIndices.ciType), UFTypes)
                Case UFTypes.PSFUFT_DATE
                    ' An unreadable date is fatal only when mandatory. Otherwise it is cleared to
                    ' an empty string.
                    If CUtils.StrAsDate(userFieldValue) = Date.MinValue Then
                        If mandatoryUF Then
                            Errors.LogError(1244, userFieldName, userFieldValue)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        Else
                            ' If Userfield is a date and blank then reset value
                            userFieldValue = String.Empty
                        End If
                    End If
                Case UFTypes.PSFUFT_INT
                    ' StrAsInt returning Integer.MinValue is taken to mean "not an integer". A
                    ' non-mandatory field then becomes "0".
                    If CUtils.StrAsInt(userFieldValue) = Integer.MinValue Then
                        If mandatoryUF Then
                            Errors.LogError(1245, userFieldName, userFieldValue)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        Else
                            userFieldValue = "0"
                        End If
                    Else
                        ' Parsed integers are rewritten in the invariant culture, so stored values
                        ' do not depend on the user's locale.
                        userFieldValue = CUtils.StrAsInt(userFieldValue).ToString(CultureInfo.InvariantCulture)
                    End If
                Case UFTypes.PSFUFT_DEC
                    ' Decimal.MinValue is the sentinel for "not a number". A non-mandatory field
                    ' then becomes "0.0"; otherwise the parsed value is stored in invariant form.
                    If CUtils.StrAsDec(userFieldValue, Decimal.MinValue) = Decimal.MinValue Then
                        If mandatoryUF Then
                            Errors.LogError(1246, userFieldName, userFieldValue)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        Else
                            userFieldValue = "0.0"
                        End If
                    Else
                        userFieldValue = CUtils.StrAsDec(userFieldValue, 0D).ToString(CultureInfo.InvariantCulture)
                    End If
                Case UFTypes.PSFUFT_KEY
                    ' Key-list values are checked against their key list only when set. A blank
                    ' value is left as it is.
                    If Not String.IsNullOrWhiteSpace(userFieldValue) Then
                        ' Userfield uses a key list
                        ' Check its validity
                        Dim userFieldKeyList As String = CUtils.DataValueAsStr(accountUserfieldDataItem, PSFCI_AccountUFValue.FieldIndices.ciKeylist)
                        Using BOKeylists As IPSFBO_Keylists_Base = New PSFBO_Keylists_Base()
                            If BOKeylists.CheckKeylist(userFieldKeyList, userFieldValue) = IsInUse.DoesNotExist Then
                                Errors.LogError(1247, userFieldName, userFieldKeyList)
                                SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                            End If
                        End Using
                    End If
                Case UFTypes.PSFUFT_YN
                    ' Check its validity
                    If CUtils.StrAsBoolean(userFieldValue) Then
                        userFieldValue = "Yes"
                    Else
                        userFieldValue = "No"
                    End If
                Case UFTypes.PSFUFT_ACCOUNT_CODE_FROM_LEDGER
                    ' Check value is null OR an account which belongs to the ledger
                    If Not String.IsNullOrWhiteSpace(userFieldValue) Then
                        ' The account must exist in the ledger whose id is held on the user field.
                        If CheckAccount(CUtils.DataValueAsInt(accountUserfieldDataItem, PSFCI_AccountUFValue.FieldIndices.ciUserfieldLedgerId), userFieldValue) = IsInUse.DoesNotExist Then
                            Errors.LogError(1278, userFieldValue, userFieldName)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        End If
                    Else
                        ' Ensure it is set to ""
                        userFieldValue = String.Empty
                    End If
                Case UFTypes.PSFUFT_NOMINAL_CODE_FROM_LEDGER
                    ' Check value is null OR a nominal which belongs to the ledger
                    If Not String.IsNullOrWhiteSpace(userFieldValue) Then
                        ' The nominal must exist in the cache, and its attribute "y" must equal
                        ' the user field's ledger id. A nominal that is not found keeps
                        ' Integer.MinValue and therefore fails.
                        Dim nomEl As XmlElement = GetCachedNominal(userFieldValue)
                        Dim nomLedger As Integer = Integer.MinValue
                        If nomEl IsNot Nothing Then
                            nomLedger = CUtils.StrAsInt(nomEl.GetAttribute("y"))
                        End If
                        If nomLedger <> CUtils.DataValueAsInt(accountUserfieldDataItem, PSFCI_AccountUFValue.FieldIndices.ciUserfieldLedgerId) Then
                            Errors.LogError(1279, userFieldValue, userFieldName)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        End If
                    Else
                        ' Ensure it is set to ""
                        userFieldValue = String.Empty
                    End If
                Case UFTypes.PSFUFT_LEDGER_CODE
                    If Not String.IsNullOrWhiteSpace(userFieldValue) Then
                        ' The ledger code must be present in the ledger cache.
                        If GetCachedLedger(userFieldValue) Is Nothing Then
                            Errors.LogError(1280, userFieldValue, userFieldName)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        End If
                    Else
                        ' Ensure it is set to ""
                        userFieldValue = String.Empty
                    End If
                Case UFTypes.PSFUFT_NOMINAL_CODE
                    ' Check value is null OR an existing nominal
                    If Not String.IsNullOrWhiteSpace(userFieldValue) Then
                        If GetCachedNominal(userFieldValue) Is Nothing Then
                            Errors.LogError(1279, userFieldValue, userFieldName)
                            SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                        End If
                    Else
                        ' Ensure it is set to ""
                        userFieldValue = String.Empty
                    End If
                Case UFTypes.PSFUFT_BUDGET_CODE
                    If Not String.IsNullOrWhiteSpace(userFieldValue) Then
                        Using boBudgs As IPSFBO_Budgets_Base = New PSFBO_Budgets_Base
                            ' The budget must exist according to the budgets business object,
                            ' which is disposed right after the check.
                            If Not (boBudgs.BudgetExists(userFieldValue)) Then
                                Errors.LogError(1286, userFieldValue, userFieldName)
                                SetUpdateResult(statusToReturn, StatusUpdateResult.FatalError)
                            End If
                        End Using
                    Else
                        ' Ensure it is set to ""
                        userFieldValue = String.Empty
                    End If
                ' Free text is stored as entered, with no check.
                Case UFTypes.PSFUFT_TEXT
            End Select

            ' The value is written back for every type, so normalised or cleared values replace
            ' what the caller supplied.
            accountUserfieldDataItem.ISV(PSFCI_AccountUFValue.FieldIndices.ciValue, userFieldValue)

        Catch pEx As MelretixDataAccessLayerException
            CUtils.TraceException(pEx)
            Errors.LogException(pEx)
            statusToReturn = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            statusToReturn = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return statusToReturn
    End Function

#End Region

#Region "IPSFBO_Accounts_Base Implementations"

    ''' <summary>
    ''' Returns the accounts list for the filter, order and security filter. The transaction is
    ''' completed in Finally even when creation throws.
    ''' </summary>
    <AutoComplete()> Public Function AccountList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Accounts_Base.AccountList
        Try
            Return CreateNewDataList(GetType(PSFCL_Accounts), filter, order, False, securityFilter)
        Finally
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Returns an account item keyed by ledger and account code. The item is only initialised and
    ''' marked OK here; this method does not load it.
    ''' </summary>
    <AutoComplete()> Public Function Account(ByVal ledgerCode As String, ByVal accountCode As String) As IPSFNetDataItem Implements IPSFBO_Accounts_Base.Account
        Try
            Dim accountDataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Account), False)

            accountDataItem.InitValue(PSFCI_Account.FieldIndices.ciLedger, ledgerCode)
            accountDataItem.InitValue(PSFCI_Account.FieldIndices.ciAccount, accountCode)

            ' The key is built from the two initialised fields, so later loads find the row by
            ' ledger and code.
            CType(accountDataItem, MELRETIXDataItemBase).ForceKeySetFromData()

            accountDataItem.State = DataStates.PSFDS_OK

            Return accountDataItem

        Finally
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Returns an account item keyed by its id alone, marked OK without loading.
    ''' </summary>
    <AutoComplete()> Public Function Account(ByVal accountId As Integer) As IPSFNetDataItem Implements IPSFBO_Accounts_Base.Account
        Try
            Dim accountDataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Account), False)

            accountDataItem.InitValue(PSFCI_Account.FieldIndices.ciId, accountId)

            accountDataItem.State = DataStates.PSFDS_OK

            Return accountDataItem

        Finally
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Finds the account whose user field with the given title holds alternativeCode within the
    ''' ledger. It returns an account item keyed by that id.
    ''' </summary>
    <AutoComplete()> Public Function Account(ledgerCode As String, alternativeCode As String, userfieldTitle As String) As IPSFNetDataItem Implements IPSFBO_Accounts_Base.Account
        Try
            Using Q As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                Q.AddStatement()
                Q.NoTableLocks = True
                Q.SetLimit(1)

                Q.AddTable("[D_ACCOUNTUSERFIELDS]", "[AV]")
                Q.AddField("[AV].[ACCOUNT_ID]")

                Q.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_USERFIELDS]", "[AF]")
                ' The user field is matched by title, so the same title on several user fields
                ' matches any of them.
                Q.AddJoinPredicate(String.Format("[AF].[TITLE]={0} AND [AV].[USERFIELD_ID]=[AF].[ID]", Q.AddParameter(userfieldTitle)))

                Q.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_ACCOUNT]", "[A]")
                Q.AddJoinPredicate(String.Format("[A].[ID]=[AV].[ACCOUNT_ID] AND [A].[LEDGER]={0}", Q.AddParameter(ledgerCode)))

                ' The limit of one row means that when several accounts share the value, only one
                ' of them is returned.
                Q.AddStatementPredicate(String.Format("[AV].[USERFIELD_VALUE]={0}", Q.AddParameter(alternativeCode)))

                ' When no account matches, the id is Integer.MinValue and the returned item is
                ' keyed by that value.
                Dim accountId As Integer = QueryDataItemInteger(Q, Integer.MinValue)

                Dim accountDataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Account), False)

                accountDataItem.InitValue(PSFCI_Account.FieldIndices.ciId, accountId)

                accountDataItem.State = DataStates.PSFDS_OK

                Return accountDataItem
            End Using

        Finally
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Returns an account item located through a nominal instead of a ledger code. The cached
    ''' nominal's attribute "e" supplies the LEDGER value of the key.
    ''' </summary>
    <AutoComplete()> Public Function NominalAccount(ByVal nominalCode As String, ByVal accountCode As String) As IPSFNetDataItem Implements IPSFBO_Accounts_Base.NominalAccount
        Try
            Dim accountDataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Account), False)

            accountDataItem.InitValue(PSFCI_Account.FieldIndices.ciAccount, accountCode)

            Dim nominalElement As XmlElement = GetCachedNominal(nominalCode)
            If nominalElement Is Nothing Then
                ' For a nominal that is not cached, the key uses the literal "?NOM:" prefix joined
                ' to the nominal code as the ledger value instead.
                accountDataItem.SetKey("[LEDGER]=" & CUtils.QuoteForSQL("?NOM:" & nominalCode) & " AND [ACCOUNT]=" & CUtils.QuoteForSQL(accountCode))
            Else
                accountDataItem.SetKey("[LEDGER]=" & CUtils.QuoteForSQL(nominalElement.GetAttribute("e")) & " AND [ACCOUNT]=" & CUtils.QuoteForSQL(accountCode))
            End If

            accountDataItem.State = DataStates.PSFDS_OK

            Return accountDataItem

        Finally
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Returns a bank account item keyed by its code, marked OK without loading.
    ''' </summary>
    <AutoComplete()> Public Function BankAccount(ByVal bankAccountCode As String) As IPSFNetDataItem Implements IPSFBO_Accounts_Base.BankAccount
        Try
            Dim bankAccountDataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_BankAccount), False)

            bankAccountDataItem.InitValue(PSFCI_BankAccount.FieldIndices.ciBankAcct, bankAccountCode)

            bankAccountDataItem.State = DataStates.PSFDS_OK

            Return bankAccountDataItem

        Finally
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>
    ''' Returns the bank accounts list for the filter, order and security filter.
    ''' </summary>
    <AutoComplete()> Public Function BankAccountList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Accounts_Base.BankAccountList
        Try
            Return CreateNewDataList(GetType(PSFCL_BankAccounts), filter, order, False, securityFilter)
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>
    ''' Returns the automatic tax account for the nominal and date as an account item, or Nothing
    ''' when there is none.
    ''' </summary>
    <AutoComplete()> Public Function TaxAccount(ByVal nominalCode As String, ByVal documentDate As Date) As IPSFNetDataItem Implements IPSFBO_Accounts_Base.TaxAccount

        Dim ledgerCode As String = String.Empty

        ' TaxAccountCode fills ledgerCode by reference, and that code is then used to build the
        ' account item.
        Dim accountCode As String = TaxAccountCode(nominalCode, documentDate, ledgerCode)

        If Not String.IsNullOrWhiteSpace(accountCode) Then
            Return Account(ledgerCode, accountCode)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Finds the input-enabled account in the nominal's ledger that has an automatic tax row with
    ''' status "O" still valid on documentDate. A missing nominal returns empty strings for both the
    ''' code and ledgerCode.
    ''' </summary>
    <AutoComplete()> Public Function TaxAccountCode(ByVal nominalCode As String, ByVal documentDate As Date, ByRef ledgerCode As String) As String Implements IPSFBO_Accounts_Base.TaxAccountCode
        Dim nominal As XmlElement = GetCachedNominal(nominalCode)

        If nominal Is Nothing Then
            ledgerCode = String.Empty
            Return String.Empty
        End If

        ' The ledger is taken from attribute "e" of the cached nominal, which NominalAccount also
        ' uses as the ledger value.
        ledgerCode = nominal.GetAttribute("e")

        Using Q As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            Q.AddBasicSelectStatement("[M_ACCOUNT]", "[A]", 1, "[A].[ACCOUNT]")
            Q.AddStatementPredicate(String.Format("[A].[LEDGER]={0} AND [A].[INPUTALLOWED]={1}", Q.AddParameter(ledgerCode), Q.AddParameter("Y")))
            ' Outside admin mode, accounts above the session's group access level are excluded.
            If Not ContextUtilities.Session.InAdminMode Then Q.AddAccessPredicate(ContextUtilities.Session.GroupAccessLevel, "[A]")

            Q.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_TAXACCOUNT]", "[T]")
            Q.AddJoinPredicate(String.Format("[T].[ACCOUNT]=[A].[ACCOUNT] AND [T].[LEDGER]=[A].[LEDGER] AND [T].[AUTOMATIC]={0} AND [T].[TAXSTATUS]={1} AND {2}<=[T].[ENDDATE]", Q.AddParameter("Y"), Q.AddParameter("O"), Q.AddParameter(documentDate)))
            ' Ordering by end date with a single row picks the earliest end date on or after the
            ' document date. For example, of two valid rows, the one that ends sooner wins.
            Q.AddOrder("[T].[ENDDATE]")

            Return QueryDataItemString(Q)

        End Using

    End Function

    ''' <summary>
    ''' Returns the value of attribute "d" from the cached account, or an empty string when the code
    ''' is blank or the account is not cached.
    ''' </summary>
    <AutoComplete()> Public Function AccountTitle(ByVal ledgerCode As String, ByVal accountCode As String) As String Implements IPSFBO_Accounts_Base.AccountTitle
        If String.IsNullOrWhiteSpace(accountCode) Then
            Return String.Empty
        End If

        Dim accountRec As XmlElement = GetCachedAccount(ledgerCode, accountCode)

        If accountRec Is Nothing Then
            Return String.Empty
        End If

        Return accountRec.GetAttribute("d")
    End Function

    ''' <summary>
    ''' Returns the id parsed from attribute "a" of the cached account in the database chosen by
    ''' databaseId. It returns Integer.MinValue when the code is blank or not found.
    ''' </summary>
    <AutoComplete()> Public Function AccountId(ByVal ledgerCode As String, ByVal accountCode As String, ByVal databaseId As Integer) As Integer Implements IPSFBO_Accounts_Base.AccountId
        If String.IsNullOrWhiteSpace(accountCode) Then Return Integer.MinValue

        Dim accountRec As XmlElement = GetCachedAccount(ledgerCode, accountCode, Me(databaseId))

        If accountRec Is Nothing Then Return Integer.MinValue

        Return CUtils.StrAsInt(accountRec.GetAttribute("a"))
    End Function

    ''' <summary>
    ''' Integer.MinValue is passed as the database id, as the other short overloads also do.
    ''' </summary>
    <AutoComplete()> Public Function AccountId(ByVal ledgerCode As String, ByVal accountCode As String) As Integer Implements IPSFBO_Accounts_Base.AccountId
        Return AccountId(ledgerCode, accountCode, Integer.MinValue)
    End Function

    ''' <summary>
    ''' Posting is allowed only when both the ledger and the account are cached, have attribute "f"
    ''' true and have attribute "g" no higher than the session's group access level. When the
    ''' matching security entity is enabled, the user must also hold the role in attribute "n".
    ''' </summary>
    <AutoComplete()> Public Function CanPostToAccount(ByVal ledgerCode As String, ByVal accountCode As String) As Boolean Implements IPSFBO_Accounts_Base.CanPostToAccount
        Try
            Dim ledgerRec As XmlElement = GetCachedLedger(ledgerCode)

            ' The ledger is checked first, so the account cache is not consulted when the ledger
            ' already fails.
            If (ledgerRec Is Nothing) OrElse (CUtils.StrAsBoolean(ledgerRec.GetAttribute("f")) = False) OrElse (CUtils.StrAsInt(ledgerRec.GetAttribute("g")) > ContextUtilities.Session.GroupAccessLevel) Then
                Return False
            ElseIf (ContextUtilities.Session.IsSecurityEnabled(SecurityEntity.Ledgers)) AndAlso (Not ContextUtilities.Session.UserHasSecurityRole(ledgerRec.GetAttribute("n"))) Then
                Return False
            End If

            ' The account goes through the same three tests and role check as the ledger, with its
            ' own attributes.
            Dim accountRec As XmlElement = GetCachedAccount(ledgerCode, accountCode)

            If (accountRec Is Nothing) OrElse (CUtils.StrAsBoolean(accountRec.GetAttribute("f")) = False) OrElse (CUtils.StrAsInt(accountRec.GetAttribute("g")) > ContextUtilities.Session.GroupAccessLevel) Then
                Return False
            ElseIf (ContextUtilities.Session.IsSecurityEnabled(SecurityEntity.Accounts)) AndAlso (Not ContextUtilities.Session.UserHasSecurityRole(accountRec.GetAttribute("n"))) Then
                Return False
            End If

        Finally
            CompleteTransaction(True)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Existence checks only report DoesNotExist or PossiblyInUse, since they consult the account
    ''' cache and not usage tables.
    ''' </summary>
    <AutoComplete()> Public Function CheckAccount(ByVal ledgerCode As String, ByVal accountCode As String, ByVal databaseId As Integer) As IsInUse Implements IPSFBO_Accounts_Base.CheckAccount
        Try
            Dim accountRec As XmlElement = GetCachedAccount(ledgerCode, accountCode, Me(databaseId))

            If accountRec Is Nothing Then
                Return IsInUse.DoesNotExist
            End If

            Return IsInUse.PossiblyInUse
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    <AutoComplete()> Public Function CheckAccount(ByVal ledgerCode As String, ByVal accountCode As String) As IsInUse Implements IPSFBO_Accounts_Base.CheckAccount
        Return CheckAccount(ledgerCode, accountCode, Integer.MinValue)
    End Function

    ''' <summary>
    ''' The ledger id is converted to its code through attribute "b" of the cached ledger. An
    ''' unknown ledger id means the account does not exist.
    ''' </summary>
    <AutoComplete()> Public Function CheckAccount(ByVal ledgerId As Integer, ByVal accountCode As String) As IsInUse Implements IPSFBO_Accounts_Base.CheckAccount
        Dim ledgerRec As XmlElement

        ledgerRec = GetCachedLedger(ledgerId)

        If ledgerRec Is Nothing Then
            Return IsInUse.DoesNotExist
        Else
            Return CheckAccount(ledgerRec.GetAttribute("b"), accountCode)
        End If
    End Function

    ''' <summary>
    ''' Looks the account up by id in the database chosen by databaseId.
    ''' </summary>
    <AutoComplete()> Public Function CheckAccount(ByVal accountId As Integer, ByVal databaseId As Integer) As IsInUse Implements IPSFBO_Accounts_Base.CheckAccount
        Try
            Dim accountRec As XmlElement = GetCachedAccount(accountId, Me(databaseId))

            If accountRec Is Nothing Then
                Return IsInUse.DoesNotExist
            End If

            Return IsInUse.PossiblyInUse
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    <AutoComplete()> Public Function CheckAccount(ByVal accountId As Integer) As IsInUse Implements IPSFBO_Accounts_Base.CheckAccount
        Return CheckAccount(accountId, Integer.MinValue)
    End Function

    ''' <summary>
    ''' Maps a bank account's usage to three levels. No bank account row gives 0 and DoesNotExist. A
    ''' row with no allocated detail gives 1 and PossiblyInUse. A row with a detail whose ALLOCATION
    ''' is above 0 gives 2 and DefinitelyInUse.
    ''' </summary>
    <AutoComplete()> Public Function CheckBankAccount(ByVal bankAccountCode As String) As IsInUse Implements IPSFBO_Accounts_Base.CheckBankAccount
        Dim inUse As IsInUse = IsInUse.DoesNotExist
        Try
            Using Q As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                Q.NoTableLocks = True

                Q.AddStatement()
                Q.AddTable("[M_BANKACCT]", "[A]")
                Q.AddStatementPredicate("[A].[BANKACCT]=" & Q.AddParameter(bankAccountCode))
                Q.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[A]")
                Q.SetLimit(1)

                ' The selected field wraps a sub-statement between "ISNULL(" and ",1) INUSE". The
                ' sub-statement yields 2 when an allocated detail exists, and ISNULL turns its
                ' absence into 1.
                Dim count As Integer = Q.AddSelectedField("ISNULL(", ",1) INUSE")
                Q.AddTable(count, "[D_BANKDETS]", "[D]")
                Q.SetLimit(count, 1, False)
                Q.AddField(count, "2")
                Q.AddPredicate(count, String.Empty, "[D].[BANKACCT]=" & Q.AddParameter(bankAccountCode))
                Q.AddPredicate(count, "AND", "[D].[ALLOCATION]>0")

                ' The default of 0 is returned when no bank account row in the active company
                ' matched.
                Select Case QueryDataItemInteger(Q, 0)
                    Case 0
                        inUse = IsInUse.DoesNotExist
                    Case 1
                        inUse = IsInUse.PossiblyInUse
                    Case 2
                        inUse = IsInUse.DefinitelyInUse
                End Select
            End Using
        Finally
            CompleteTransaction(True)
        End Try
        Return inUse
    End Function

    ''' <summary>
    ''' Returns the value of the named user field for an account, or whatever QueryDataItemString
    ''' gives when none matches. A blank ledger code matches the account code in any ledger, and the
    ''' limit returns only one of them.
    ''' </summary>
    <AutoComplete()> Public Function UserFieldValue(ByVal ledgerCode As String, ByVal accountCode As String, ByVal userfieldName As String) As String Implements IPSFBO_Accounts_Base.UserFieldValue
        Using Q As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            Q.NoTableLocks = True

            Q.AddStatement()
            Q.SetLimit(1)

            Q.AddTable("[M_ACCOUNT]", "[A]")
            Q.AddField("[AU].[USERFIELD_VALUE]")

            If Not String.IsNullOrWhiteSpace(ledgerCode) Then Q.AddStatementPredicate("[A].[LEDGER]=" & Q.AddParameter(ledgerCode))
            Q.AddStatementPredicate("[A].[ACCOUNT]=" & Q.AddParameter(accountCode))

            Q.AddJoin(MelretixSqlHelper.JoinType.Inner, "[D_ACCOUNTUSERFIELDS]", "[AU]")
            Q.AddJoinPredicate("[AU].[ACCOUNT_ID]=[A].[ID]")

            Q.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_USERFIELDS]", "[UF]")
            Q.AddJoinPredicate("[UF].[ID]=[AU].[USERFIELD_ID] AND [UF].[TITLE]=" & Q.AddParameter(userfieldName))

            Return QueryDataItemString(Q)
        End Using
    End Function

    <AutoComplete()> Public Function IsAccountUnique(ByVal accountCode As String) As Boolean Implements IPSFBO_Accounts_Base.IsAccountUnique
        Using Q As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            Q.NoTableLocks = True

            Q.AddStatement()
            Q.SetLimit(1)

            Q.AddTable("[M_ACCOUNT]")
            Q.AddField("COUNT(*)")

            Q.AddStatementPredicate("[ACCOUNT]=" & Q.AddParameter(accountCode))

            ' True when no row in M_ACCOUNT carries the code yet, in any ledger. The new account
            ' it is asked for is not stored until after validation.
            Return QueryDataItemInteger(Q) = 0
        End Using
    End Function

    ''' <summary>
    ''' Both codes must match the code pattern with a limit of 12, and the ledger must be cached.
    ''' The ledger's attribute "z", when set, is a regular expression the account code must match.
    ''' </summary>
    <AutoComplete()> Public Function IsAccountCodeValid(ByVal ledgerCode As String, ByVal accountCode As String) As Boolean Implements IPSFBO_Accounts_Base.IsAccountCodeValid
        If Not MELRETIXNetSystem.IsCodeValidPattern(accountCode, 12) OrElse Not MELRETIXNetSystem.IsCodeValidPattern(ledgerCode, 12) Then Return False
        ' Check account code is valid for ledger
        Dim ledgerEl As XmlElement = GetCachedLedger(ledgerCode)
        If ledgerEl Is Nothing Then Return False

        Dim rxCheck As String = ledgerEl.GetAttribute("z")

        ' A ledger with no pattern accepts any account code that passed the pattern check.
        If String.IsNullOrWhiteSpace(rxCheck) Then Return True

        Dim r As New Regex(rxCheck)

        ' IsMatch succeeds on a match anywhere in the code unless the pattern is anchored. For
        ' example, "[0-9]" accepts "AB1".
        Return r.IsMatch(accountCode)

    End Function

    ''' <summary>
    ''' Validates each item in the list and folds the results into one status. A null list logs 1041
    ''' and is fatal; an empty list is OK.
    ''' </summary>
    <AutoComplete()> Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
        Errors.BeginUse()

        Try
            If dataList Is Nothing Then
                Errors.LogError(1041)
                Return StatusUpdateResult.FatalError
            End If

            If dataList.Count = 0 Then
                Return StatusUpdateResult.OK
            End If

            Dim totalResult As StatusUpdateResult = StatusUpdateResult.OK

            ' Every item is validated, even after a fatal one, so all errors in the list are
            ' logged in one call.
            For ix As Integer = 0 To dataList.Count - 1
                SetUpdateResult(totalResult, ValidateData(dataList.Item(ix)))
            Next

            Return totalResult

        Finally
            Errors.EndUse()

        End Try

    End Function

    ''' <summary>
    ''' Validates a single item by data type and records success on the item. Items in the ERROR,
    ''' UNAVAILABLE or NOTSET states are rejected before any type-specific check.
    ''' </summary>
    <AutoComplete()> Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
        Errors.BeginUse()

        Try
            ' It is pointless calling the code below if the object has an incorrect status.
            If dataItem Is Nothing Then
                Errors.LogError(1043)
                Return StatusUpdateResult.FatalError
            End If

            If ((dataItem.State = DataStates.PSFDS_ERROR) OrElse (dataItem.State = DataStates.PSFDS_UNAVAILABLE) OrElse (dataItem.State = DataStates.PSFDS_NOTSET)) Then
                Errors.LogError(1063, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            End If

            ' CheckObjectUpdateableState runs before the Validated shortcut, so even an already
            ' validated item is checked for being updateable.
            CheckObjectUpdateableState(dataItem)

            ' An item validated earlier is not checked again until its Validated flag is cleared.
            If dataItem.Validated Then
                Return StatusUpdateResult.OK
            End If

            Dim resultToReturn As StatusUpdateResult = StatusUpdateResult.FatalError

            Select Case dataItem.DataType
                Case DataTypes.PSFDT_ACCOUNT
                    resultToReturn = ValidateData_Account(dataItem)
                Case DataTypes.PSFDT_ACCTTERMS
                    resultToReturn = ValidateData_AcctPaymentTerms(dataItem)
                Case DataTypes.PSFDT_BANKACCOUNT
                    resultToReturn = ValidateData_BankAccount(dataItem)
                ' Types other than account, terms and bank account log 1044 and keep the initial
                ' FatalError.
                Case Else
                    Errors.LogError(1044, dataItem.DataType)
            End Select

            ' Validated is set only on a clean OK. An item with recoverable errors is checked
            ' again on the next call.
            dataItem.Validated = (resultToReturn = StatusUpdateResult.OK)

            Return resultToReturn

        Finally
            Errors.EndUse()
        End Try


    End Function

    ''' <summary>
    ''' Decides whether the user may change accounts in a ledger. A blank code is refused. Admin
    ''' mode, or ledger security being off, allows it. Otherwise the user needs the role in the
    ''' ledger's attribute "x", and for existing accounts also the role in "w".
    ''' </summary>
    <AutoComplete()> Public Function CanModifyAccountsInLedger(ByVal ledgerCode As String, ByVal creatingNewAccount As Boolean) As Boolean Implements IPSFBO_Accounts_Base.CanModifyAccountsInLedger
        If String.IsNullOrWhiteSpace(ledgerCode) Then Return False

        If (ContextUtilities.Session.InAdminMode) OrElse (Not ContextUtilities.Session.IsSecurityEnabled(SecurityEntity.Ledgers)) Then Return True

        Dim ledgerEl As XmlElement = GetCachedLedger(ledgerCode)

        If ledgerEl Is Nothing Then Return False  ' There is no ledger element for the specified ledger!

        If Not ContextUtilities.Session.UserHasSecurityRole(ledgerEl.GetAttribute("x")) Then Return False  ' User does not have the ledger's maint role

        ' Creating a new account needs only the first role. Changing an existing account needs
        ' both roles.
        If creatingNewAccount Then Return True

        Return ContextUtilities.Session.UserHasSecurityRole(ledgerEl.GetAttribute("w"))

    End Function

    ''' <summary>
    ''' Reports whether the account appears in any of the usage tables, stopping at the first hit.
    ''' Code-based tables are searched by ledger and account code, and the split tables by account
    ''' id. The id or codes missing from the call are filled in first.
    ''' </summary>
    <AutoComplete()> Public Function IsAccountInUse(ByVal ledgerCode As String, ByVal accountCode As String, ByVal accountId As Integer) As Boolean Implements IPSFBO_Accounts_Base.IsAccountInUse
        Using Q As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            ' When only an id is given, the codes are read from the account item. An item that
            ' does not reach state OK counts as not in use.
            If String.IsNullOrWhiteSpace(accountCode) Then
                ' A blank code with no id throws MelretixInvalidArgumentException.
                If accountId = Integer.MinValue Then Throw New MelretixInvalidArgumentException("accountCode")
                Using adi As IPSFNetDataItem = Account(accountId)
                    If adi.State <> DataStates.PSFDS_OK Then
                        Return False
                    End If
                    ledgerCode = CUtils.DataValueAsStr(adi, PSFCI_Account.FieldIndices.ciLedger)
                    accountCode = CUtils.DataValueAsStr(adi, PSFCI_Account.FieldIndices.ciAccount)
                End Using
            Else
                ' When codes are given, the id is looked up. An account with no row counts as not
                ' in use, and the tables are not searched.
                Q.NoTableLocks = True
                Q.AddTable("[M_ACCOUNT]")
                Q.SetLimit(1)
                Q.AddField("[ID]")
                Q.AddStatementPredicate("[ACCOUNT]=" & Q.AddParameter(accountCode))
                Q.AddStatementPredicate("[LEDGER]=" & Q.AddParameter(ledgerCode))
                accountId = QueryDataItemInteger(Q, Integer.MinValue)
                If accountId = Integer.MinValue Then Return False
            End If

            ' These tables store the ledger and account codes directly.
            For Each table As String In New String() {"[D_DETAILS]", "[M_APBUDGET]"}
                Q.Reset()
                Q.NoTableLocks = True
                Q.AddTable(table)
                Q.SetLimit(1)
                Q.AddField("1")
                Q.AddStatementPredicate("[ACCOUNT]=" & Q.AddParameter(accountCode))
                Q.AddStatementPredicate("[LEDGER]=" & Q.AddParameter(ledgerCode))
                If (QueryDataItemInteger(Q)) = 1 Then Return True
            Next

            ' These tables store a nominal instead of a ledger. Joining M_NOMINAL on nominal and
            ' company maps each row to its ledger.
            For Each table As String In New String() {"[MP_LOCATION]", "[MS_LOCATION]", "[DS_DETAILS]", "[MP_DOCUMENT]", "[MS_DOCUMENT]"}
                Q.Reset()
                Q.NoTableLocks = True
                Q.AddTable(table, "[T]")
                Q.SetLimit(1)
                Q.AddField("1")
                Q.AddJoin(MelretixSqlHelper.JoinType.Inner, "M_NOMINAL", "[N]")
                Q.AddJoinPredicate("[T].[NOMINAL]=[N].[NOMINAL] AND [T].[COMPANYCODE]=[N].[COMPANYCODE]")
                Q.AddStatementPredicate("[T].[ACCOUNT]=" & Q.AddParameter(accountCode))
                Q.AddStatementPredicate("[N].[LEDGER]=" & Q.AddParameter(ledgerCode))
                If (QueryDataItemInteger(Q)) = 1 Then Return True
            Next

            ' The split tables refer to the account by id. Rows for the active database id, or for
            ' -1, both count.
            For Each table As String In New String() {"[DD_NOMINALSPLIT]", "[DD_STOCKNOMSPLIT]"}
                Q.Reset()
                Q.NoTableLocks = True
                Q.AddTable(table)
                Q.SetLimit(1)
                Q.AddField("1")
                Q.AddStatementPredicate("[ACCOUNT_ID]=" & Q.AddParameter(accountId))
                Q.AddStatementPredicate("[NOMINAL_DB_ID] IN (" & Q.AddParameter(ContextUtilities.Session.ActiveDatabaseId) & ",-1)")
                If (QueryDataItemInteger(Q)) = 1 Then Return True
            Next
        End Using

        ' No table had a matching row.
        Return False
    End Function
    ''' <summary>
    ''' Looks the account up by its codes only, passing Integer.MinValue as the id.
    ''' </summary>
    <AutoComplete()> Public Function IsAccountInUse(ledgerCode As String, accountCode As String) As Boolean Implements IPSFBO_Accounts_Base.IsAccountInUse
        Return IsAccountInUse(ledgerCode, accountCode, Integer.MinValue)
    End Function
#End Region

End Class
