' Validates and normalises nominal records, their index entries and analysis code definitions, and
' answers lookup questions about nominals. Most lookups read cached XML elements from
' GetCachedNominal, GetCachedLedger and GetCachedAccount; the rest run small parameterised SQL
' queries through MelretixSqlHelper against the session's active database and company. Validation
' enters at the two ValidateData overrides, which reset the cache, reject bad states and dispatch
' by DataType to ValidateData_Nominal, ValidateData_NominalIndex or
' ValidateData_NominalAnalysisCode. ValidateData_Nominal in turn calls ComputeAndCheckNomACodes
' and validates each associated index item. Each validator brackets its work with Errors.BeginUse
' and EndUse, logs problems by number and keeps going, and combines results with SetUpdateResult,
' so one pass reports every problem. Int32.MinValue stands for "not given" for ids throughout.
Imports System.EnterpriseServices

''' <summary>
''' Instances are hidden from COM and run under COM+ with TransactionOption.NotSupported, so they do
''' not take part in a distributed transaction; the public methods still carry AutoComplete, and
''' many call CompleteTransaction(True) in a Finally block.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
<Transaction(TransactionOption.NotSupported)>
<MELRETIXContext>
Public Class PSFBO_Nominals_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Nominals_Base
    
    ''' <summary>
    ''' Allowed letters for nominal field 9. ValidateData_Nominal tests the field with a
    ''' case-insensitive IndexOf against this string and replaces any value not found with N.
    ''' </summary>
    Protected Const ValidDetailStatuses = "NOH"

#Region "Data validation"
    
    ''' <summary>
    ''' Does no work and does not call the base Cleanup; the class declares no instance fields of
    ''' its own.
    ''' </summary>
    Protected Overloads Overrides Sub Cleanup()
    End Sub
    
    ''' <summary>
    ''' Default property, so Me(nominalCode) reads it. Resolves the ledger type in two cached
    ''' lookups: first the nominal element, then the ledger found by the integer in its y attribute,
    ''' returning that ledger's h attribute. A blank code, a missing nominal, a nominal with a blank
    ''' e attribute or a missing ledger all give an empty string, which matches none of the types
    ''' that IsTaxNominal and CouldBeUsedAsXRef test for.
    ''' </summary>
    Protected Default ReadOnly Property LedgerTypeFromNominal(nominalCode As String) As String
        Get
            If String.IsNullOrWhiteSpace(nominalCode) Then
                Return ""
            End If
            Dim nominal = Me.GetCachedNominal(nominalCode)
            ' e is the attribute the Ledger method returns for a nominal; when it is blank there
            ' is no ledger to look up, so the type is empty.
            If nominal Is Nothing OrElse String.IsNullOrWhiteSpace(nominal.GetAttribute("e")) Then
                Return ""
            End If
            '  If a VALID ledger id was retrieved then use it to get the nomianl type
            Dim ledger = Me.GetCachedLedger(CUtils.StrAsInt(nominal.GetAttribute("y")))
            If ledger Is Nothing Then
                Return ""
            End If
            Return ledger.GetAttribute("h")
        End Get
    End Property
    
    ''' <summary>
    ''' Existence probe on D_NOMANALYSIS for the active company: it selects the constant 1 with a
    ''' one-row limit, so the database can stop at the first match. A hit gives PossiblyInUse and
    ''' anything else gives DoesNotExist. The method is Shared, so it depends only on the session
    ''' context and not on instance state.
    ''' </summary>
    Protected Shared Function CheckNominalAnalysisCode(analysisCodeNumber As Integer) As IsInUse
        Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.AddTable("[D_NOMANALYSIS]")
            psh.AddStatementPredicate("[ANALYSISCODE]=" & psh.AddParameter(analysisCodeNumber))
            psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
            psh.AddField("1")
            psh.SetLimit(1)
            ' Only a returned value of exactly 1 counts as found.
            If MELRETIXBusinessObjectBase.QueryDataItemInteger(psh) = 1 Then
                Return IsInUse.PossiblyInUse
            End If
        End Using
        Return IsInUse.DoesNotExist
    End Function
    
    ''' <summary>
    ''' Same probe pattern as CheckNominalAnalysisCode, but on D_NOMKEYS: the nominal, key name and
    ''' key value must all match for the active company.
    ''' </summary>
    Protected Shared Function CheckNominalIndex(nominalCode As String, nominalIndexName As String, indexValue As String) As IsInUse
        Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.AddTable("[D_NOMKEYS]")
            psh.AddField("1")
            psh.SetLimit(1)
            psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
            ' The String.Format placeholders receive the parameter names that AddParameter
            ' returns, not the values themselves.
            psh.AddStatementPredicate(String.Format("[NOMINAL]={0} AND [KEYNAME]={1} AND [KEYVALUE]={2}", psh.AddParameter(nominalCode), psh.AddParameter(nominalIndexName), psh.AddParameter(indexValue)))
            If MELRETIXBusinessObjectBase.QueryDataItemInteger(psh) = 1 Then
                Return IsInUse.PossiblyInUse
            End If
        End Using
        Return IsInUse.DoesNotExist
    End Function
    
    ''' <summary>
    ''' Builds one query whose WHERE clause ORs four EXISTS sub-selects, one each on D_DETAILS,
    ''' DD_NOMINALSPLIT, MP_LOCATION and MS_LOCATION, each filtered to this nominal and the active
    ''' company. The outer select of 1, limited to one row, returns 1 when any of the tables
    ''' references the nominal. ValidateData_Nominal uses this to block ledger changes; the public
    ''' IsNominalInUse checks a different set of tables, one query at a time.
    ''' </summary>
    Protected Function NominalIsInUse(nominalCode As String) As Boolean
        Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            Dim c As Int32
            psh.AddStatement()
            psh.SetLimit(1)
            psh.NoTableLocks = True
            psh.AddField("1")
            ' AddSubSelect returns a handle c. Each following AddTable, AddField and AddPredicate
            ' call that takes c builds inside that sub-select, and c is reassigned for each new
            ' one, so these calls must stay grouped in this order.
            c = psh.AddSubSelect("OR", "EXISTS")
            psh.AddTable(c, "[D_DETAILS]")
            psh.AddField(c, "*")
            psh.AddPredicate(c, "AND", "[NOMINAL]=" & psh.AddParameter(nominalCode))
            psh.AddCompanyPredicate(c, ContextUtilities.Session.ActiveCompany)
            c = psh.AddSubSelect("OR", "EXISTS")
            psh.AddTable(c, "[DD_NOMINALSPLIT]")
            psh.AddField(c, "*")
            psh.AddPredicate(c, "AND", "[NOMINAL]=" & psh.AddParameter(nominalCode))
            psh.AddCompanyPredicate(c, ContextUtilities.Session.ActiveCompany)
            ' Only split rows with a NOMINAL_DB_ID of -1 count here, whereas IsNominalInUse also
            ' accepts the active database id.
            psh.AddPredicate(c, "AND", "[NOMINAL_DB_ID] = -1")
            c = psh.AddSubSelect("OR", "EXISTS")
            psh.AddTable(c, "[MP_LOCATION]")
            psh.AddField(c, "*")
            psh.AddPredicate(c, "AND", "[NOMINAL]=" & psh.AddParameter(nominalCode))
            psh.AddCompanyPredicate(c, ContextUtilities.Session.ActiveCompany)
            c = psh.AddSubSelect("OR", "EXISTS")
            psh.AddTable(c, "[MS_LOCATION]")
            psh.AddField(c, "*")
            psh.AddPredicate(c, "AND", "[NOMINAL]=" & psh.AddParameter(nominalCode))
            psh.AddCompanyPredicate(c, ContextUtilities.Session.ActiveCompany)
            If MELRETIXBusinessObjectBase.QueryDataItemInteger(psh) = 1 Then
                Return True
            End If
        End Using
        Return False
    End Function
    
    ''' <summary>
    ''' Validates and normalises one nominal record in place. It checks the code pattern for new
    ''' items, resolves the ledger from either its code (field 3) or its id (field 4) and copies
    ''' ledger values back, and refuses a ledger change on a nominal already in use. It also
    ''' defaults blank or unknown flag fields and checks the lock level, currency, userfield set,
    ''' profile, roles, analysis codes and child index items. Each failed check logs an error and
    ''' marks r fatal, but validation continues, so the caller sees every error from one call.
    ''' </summary>
    Protected Function ValidateData_Nominal(nominalDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim r As StatusUpdateResult
        r = StatusUpdateResult.OK
        Try
            Me.Errors.BeginUse()
            '  Nothing to test?
            If nominalDataItem Is Nothing OrElse nominalDataItem.State = DataStates.PSFDS_FORDELETION Then
                Exit Try
            End If
            '  Nominal code
            Dim nominalCode As String = CUtils.DataValueAsStr(nominalDataItem, 1)
            ' The code pattern is checked only for new items, so editing an existing nominal never
            ' fails on its code pattern.
            If nominalDataItem.State = DataStates.PSFDS_NEW AndAlso Not NorriLia.MELRETIXNetSystem.IsCodeValidPattern(nominalCode, 12) Then
                Me.Errors.LogError(1066, nominalCode, "nominal code")
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
            '  Ledger code
            Dim ledgerCode As String = CUtils.DataValueAsStr(nominalDataItem, 3)
            ' Int32.MinValue is the fallback when field 4 is empty, and it fails the ledgerId > 0
            ' test below.
            Dim ledgerId As Int32 = CUtils.DataValueAsInt(nominalDataItem, 4, Int32.MinValue)
            ' The ledger code takes precedence over the ledger id: when field 3 is filled, field 4
            ' is overwritten from the ledger found by that code, even if the two disagreed.
            If Not String.IsNullOrWhiteSpace(ledgerCode) Then
                Using ledgerHandler = New PSFBO_Ledgers_Base
                    If ledgerHandler.CheckLedger(ledgerCode) = IsInUse.DoesNotExist Then
                        Me.Errors.LogError(1209, ledgerCode)
                        MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                    End If
                    ' r may already be fatal from the code-pattern check, and in that case no
                    ' ledger values are copied even when the ledger exists.
                    If r = StatusUpdateResult.OK Then
                        Using ledgerData = ledgerHandler.Ledger(ledgerCode)
                            ' Ledger field 5 becomes nominal field 9, and ledger field 18 becomes
                            ' the nominal's ledger id in field 4. Field 9 is checked against
                            ' ValidDetailStatuses further down and may change again.
                            nominalDataItem.SetValue(9, CUtils.DataValueAsStr(ledgerData, 5))
                            nominalDataItem.SetValue(4, CUtils.DataValueAsInt(ledgerData, 18))
                        End Using
                    End If
                End Using
            ElseIf ledgerId > 0 Then
                '  Validate the ledger ID then extract the code and set both
                Using ledgerHandler = New PSFBO_Ledgers_Base
                    If ledgerHandler.CheckLedger(ledgerId) = IsInUse.DoesNotExist Then
                        Me.Errors.LogError(1209, String.Format("ID:{0}", ledgerId))
                        MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                    End If
                    ' Copies only while r is still OK. The ledger's field 5 goes to nominal field
                    ' 9 and its field 0 becomes the code in field 3, so the code and the id end up
                    ' paired.
                    If r = StatusUpdateResult.OK Then
                        Using ledgerData = ledgerHandler.Ledger(ledgerId)
                            nominalDataItem.SetValue(9, CUtils.DataValueAsStr(ledgerData, 5))
                            nominalDataItem.SetValue(3, CUtils.DataValueAsStr(ledgerData, 0))   '  Set the code field
                        End Using
                    End If
                End Using
            Else
                '  We are leaving the nominal as a group nominal - remove the ledger id
                nominalDataItem.SetValue(4, 0)
            End If
            '  Don't allow changes to the ledger code if this nominal has any data posted to it
            If nominalDataItem.State = DataStates.PSFDS_OK AndAlso nominalDataItem.ValueHasChanged(3) AndAlso NominalIsInUse(nominalCode) Then
                Me.Errors.LogError(1287, nominalCode)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
            '  If the title is blank then make it up
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 2)
            ' From here on, ledgerCode is reused as a scratch string for other fields; here it
            ' holds the title from field 2. Example: a blank title on nominal 4000 becomes
            ' "Nominal 4000".
            If ledgerCode.Length < 1 Then
                nominalDataItem.SetValue(2, "Nominal " & CUtils.DataValueAsStr(nominalDataItem, 1))
            End If
            '  Tidy up the type
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 7)
            ' The value is looked up as a substring of "TB", ignoring case; a value not found
            ' there, such as X, is replaced with T.
            If "TB".IndexOf(ledgerCode, StringComparison.OrdinalIgnoreCase) < 0 Then
                nominalDataItem.SetValue(7, "T")
            End If
            '  Tidy up the lock level
            Dim lockLevel As Int32 = CUtils.DataValueAsInt(nominalDataItem, 5)
            ' The ceiling starts at the user's group access level. For a non-admin user with
            ' nominal security enabled it is raised to 99999, which leaves that user's lock level
            ' bounded in practice only by the lower limit of 0.
            Dim groupAccessLevel = ContextUtilities.Session.GroupAccessLevel
            If Not ContextUtilities.Session.UserIsInAdminGroup AndAlso ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) Then
                groupAccessLevel = 99999
            End If
            ' Example: with a ceiling of 5, a lock level of 7 or -1 logs error 1230 with both
            ' numbers, while any level from 0 to 5 passes.
            If lockLevel < 0 OrElse lockLevel > groupAccessLevel Then
                Me.Errors.LogError(1230, lockLevel, groupAccessLevel)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
            '  Validate any currency data
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 12)
            ' A blank currency is allowed; only a filled value has to be found by
            ' PSFBO_Currencies_Base.CheckCurrency.
            If Not String.IsNullOrWhiteSpace(ledgerCode) Then
                Using currencyHandler = New PSFBO_Currencies_Base
                    If currencyHandler.CheckCurrency(ledgerCode) = IsInUse.DoesNotExist Then
                        Me.Errors.LogError(2201, ledgerCode)
                        MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                    End If
                End Using
            End If
            '  Other data
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 9)
            ' Field 9, possibly just copied from the ledger, must be one of the letters in
            ' ValidDetailStatuses, otherwise it becomes N.
            If ValidDetailStatuses.IndexOf(ledgerCode, StringComparison.OrdinalIgnoreCase) < 0 Then
                nominalDataItem.SetValue(9, "N")
            End If
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 10)
            ' Field 10 is limited to N or E and defaults to N.
            If "NE".IndexOf(ledgerCode, StringComparison.OrdinalIgnoreCase) < 0 Then
                nominalDataItem.SetValue(10, "N")
            End If
            ' An E in field 10 forces field 9 to O after field 9 has already been checked, so this
            ' value wins over the ledger copy.
            If ledgerCode = "E" Then
                nominalDataItem.SetValue(9, "O")
            End If
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 11)
            ' Field 11 is limited to N, O or C and defaults to N.
            If "NOC".IndexOf(ledgerCode, StringComparison.OrdinalIgnoreCase) < 0 Then
                nominalDataItem.SetValue(11, "N")
            End If
            '  Check whether the nominal userfield is set in a global or local (ledger specific) context
            '  If it has a null value then it is not in use - so forcing the ISV to its initial value
            '  If it is set then the userfield MUST be flagged as 'global' or part of the 'nominal dims' usage
            lockLevel = CUtils.DataValueAsInt(nominalDataItem, 33, Int32.MinValue)
            ' lockLevel is reused here for the userfield set number in field 33. Any value of 1 or
            ' more must pass both PSFBO_Misc_Base checks, and both errors can be logged for the
            ' same number.
            If lockLevel > 0 Then
                '  Check whether this userfield is in the 'nominal dim'
                Using ufHandler = New PSFBO_Misc_Base
                    '  If the UF is global then it cannot be ledger specific, so we have a problem
                    If ufHandler.IsAnyGlobalUserfieldSet(lockLevel) Then
                        Me.Errors.LogError(1080, lockLevel)
                        MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                    End If
                    If ufHandler.IsUserfieldSetInUse(lockLevel, False) = IsInUse.DoesNotExist Then
                        Me.Errors.LogError(1075, lockLevel)
                        MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                    End If
                End Using
            Else
                ' A zero, negative or absent number is reset through ISV with Int32.MinValue.
                nominalDataItem.ISV(33, Int32.MinValue)
            End If
            '  Check that the profile used can be found
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 27, "Manual")
            Using profileHandler = New PSFBO_Budgets_Base
                If profileHandler.CheckProfile(ledgerCode) = IsInUse.DoesNotExist Then
                    Me.Errors.LogError(1611, ledgerCode)
                    MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                End If
            End Using
            '  Check that the security roles used, if any, exist
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 31)
            If Not String.IsNullOrWhiteSpace(ledgerCode) AndAlso nominalDataItem.ValueHasChanged(31) AndAlso Me.GetCachedRole(ledgerCode) Is Nothing Then
                Me.Errors.LogError(8014, "Add Ledger", ledgerCode)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 29)
            If Not String.IsNullOrWhiteSpace(ledgerCode) AndAlso nominalDataItem.ValueHasChanged(29) AndAlso Me.GetCachedRole(ledgerCode) Is Nothing Then
                Me.Errors.LogError(8014, "View", ledgerCode)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 30)
            If Not String.IsNullOrWhiteSpace(ledgerCode) AndAlso nominalDataItem.ValueHasChanged(30) AndAlso Me.GetCachedRole(ledgerCode) Is Nothing Then
                Me.Errors.LogError(8014, "Modify", ledgerCode)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
            ledgerCode = CUtils.DataValueAsStr(nominalDataItem, 32)
            If Not String.IsNullOrWhiteSpace(ledgerCode) AndAlso nominalDataItem.ValueHasChanged(32) AndAlso Me.GetCachedRole(ledgerCode) Is Nothing Then
                Me.Errors.LogError(8014, "Post", ledgerCode)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
            '  Validate the analysis codes assigned - these are not set here so if the analysis definitions are not cached then we
            '  will need to cope with that
            MELRETIXBusinessObjectBase.SetUpdateResult(r, ComputeAndCheckNomACodes(nominalDataItem))
            '  Check nominal indices (K records in DD)
            For Each indexDataItem As IPSFNetDataItem In nominalDataItem.AssocList(DataTypes.PSFDT_NOMINDEX)
                indexDataItem.ISV(1, CUtils.DataValueAsStr(nominalDataItem, 1))
                MELRETIXBusinessObjectBase.SetUpdateResult(r, ValidateData_NominalIndex(indexDataItem))
            Next
        Catch eMelretix As MelretixDataAccessLayerException
            NorriLia.CUtils.TraceException(eMelretix)
            Me.Errors.LogException(eMelretix)
            r = StatusUpdateResult.FatalError
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)
            Me.Errors.LogException(eX, 1037)
            r = StatusUpdateResult.FatalError
        Finally
            ' Pairs with the BeginUse at the top and runs on every exit, including Exit Try.
            Me.Errors.EndUse()
        End Try
        Return r
    End Function
    
    ''' <summary>
    ''' Derives and checks the analysis code values 1 to 10 for a nominal against the definitions in
    ''' D_NOMANALYSIS for the active company. For each defined code n, the value is either a slice
    ''' of the nominal code, from POSFROM to POSTO (1-based and inclusive), or, when POSFROM is 0 or
    ''' less, nominal field 16 + n. The value is written back to that field, so a sliced value
    ''' overwrites whatever the item held. Required codes must be non-blank, values must exist in
    ''' the code's keylist when it names one, and fields of undefined codes must be blank.
    ''' </summary>
    Private Function ComputeAndCheckNomACodes(nominalDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim r As StatusUpdateResult
        r = StatusUpdateResult.OK
        Try
            Me.Errors.BeginUse()
            ' Flags which of the ten code numbers have a definition row. It is indexed by number
            ' minus one, so definitions are expected to use 1 to 10, the range
            ' ValidateData_NominalAnalysisCode enforces.
            Dim fields(9) As Boolean
            Dim nominalCode As String = CUtils.DataValueAsStr(nominalDataItem, 1)
            Dim value As String
            ' check all analysis codes defined in the system
            Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                psh.AddStatement()
                psh.NoTableLocks = True
                psh.AddTable("[D_NOMANALYSIS]")
                psh.AddField("[ANALYSISCODE],[TITLE],[POSFROM],[POSTO],[NAVIGATE],[PROTECTED],[REQUIRED],[KEYLIST]")
                psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                Using ds = MELRETIXBusinessObjectBase.QueryDataSet(psh)
                    Using keylistHandler = New PSFBO_Keylists_Base
                        Dim key As String
                        Dim acName As String
                        Dim acNumber As Integer
                        Dim position As Integer
                        Dim length As Integer
                        Dim rowIndex As Integer
                        For rowIndex = 0 To ds.Tables(0).Rows.Count - 1
                            acNumber = CUtils.DsFieldInteger(ds, "ANALYSISCODE", rowIndex)
                            fields(acNumber - 1) = True
                            acName = CUtils.DsFieldString(ds, "TITLE", rowIndex)
                            ' get the analysis code from the nominal code
                            position = CUtils.DsFieldInteger(ds, "POSFROM", rowIndex)
                            If position > 0 Then
                                length = CUtils.DsFieldInteger(ds, "POSTO", rowIndex)
                                ' Either position past the end of the code logs error 1231 and
                                ' returns at once, so later definitions and the blank-slot pass
                                ' are not checked. Example: code 4000 (length 4) with POSFROM 3
                                ' and POSTO 6 fails because 6 > 4.
                                If position > nominalCode.Length OrElse length > nominalCode.Length Then
                                    Me.Errors.LogError(1231, nominalCode, acNumber, acName)
                                    MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                                    Return r
                                End If
                                ' Example: nominal ABC123 with POSFROM 4 and POSTO 6 gives
                                ' Substring(3, 1 + 6 - 4) = Substring(3, 3) = "123".
                                value = nominalCode.Substring(position - 1, 1 + length - position)
                            Else
                                ' Code 1 is read from field 17 and code 10 from field 26.
                                value = CUtils.DataValueAsStr(nominalDataItem, 17 + acNumber - 1)
                            End If
                            If String.IsNullOrWhiteSpace(value) Then
                                ' REQUIRED is read only for a blank value, and a keylist is
                                ' consulted only for a non-blank one.
                                If CUtils.DsFieldBoolean(ds, "REQUIRED", rowIndex) Then
                                    '  This AC value is required
                                    Me.Errors.LogError(1233, nominalCode, acNumber, acName)
                                    MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                                End If
                            Else
                                key = CUtils.DsFieldString(ds, "KEYLIST", rowIndex)
                                ' A blank KEYLIST accepts any value.
                                If Not String.IsNullOrWhiteSpace(key) AndAlso keylistHandler.CheckKeylist(key, value) = IsInUse.DoesNotExist Then
                                    Me.Errors.LogError(1232, nominalCode, acNumber, acName, value)
                                    MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                                End If
                            End If
                            ' Written back even when the value is blank or rejected, so each
                            ' defined code's field ends up holding exactly the value that was
                            ' checked.
                            nominalDataItem.SetValue(17 + acNumber - 1, value)
                        Next
                    End Using
                End Using
            End Using
            '  Check other analysis codes that are NOT in D_NOMANALYSIS
            For acIndex As Integer = 0 To 9
                If Not fields(acIndex) Then
                    value = CUtils.DataValueAsStr(nominalDataItem, 17 + acIndex)
                    If Not String.IsNullOrWhiteSpace(value) Then
                        Me.Errors.LogError(1234, nominalCode, acIndex + 1, value)
                        MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                    End If
                End If
            Next
        Catch eMelretix As MelretixDataAccessLayerException
            NorriLia.CUtils.TraceException(eMelretix)
            Me.Errors.LogException(eMelretix)
            r = StatusUpdateResult.FatalError
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)
            Me.Errors.LogException(eX, 1037)
            r = StatusUpdateResult.FatalError
        Finally
            Me.Errors.EndUse()
        End Try
        Return r
    End Function
    
    ''' <summary>
    ''' Checks one nominal index entry. Field 2 must be filled, or validation stops at once with
    ''' 1235. Fields 1 and 3 must be filled too, and both of those errors can be logged in the same
    ''' call. ValidateData_Nominal fills field 1 from the parent before calling this.
    ''' </summary>
    Protected Function ValidateData_NominalIndex(nominalIndexDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim r As StatusUpdateResult
        r = StatusUpdateResult.OK
        Try
            Me.Errors.BeginUse()
            ' Nothing to test?
            If nominalIndexDataItem Is Nothing OrElse nominalIndexDataItem.State = DataStates.PSFDS_FORDELETION Then
                Exit Try
            End If
            ' Must have both name and description
            Dim nominalCode As String = CUtils.DataValueAsStr(nominalIndexDataItem, 1)
            Dim nominalIndexName As String = CUtils.DataValueAsStr(nominalIndexDataItem, 2)
            If String.IsNullOrWhiteSpace(nominalIndexName) Then
                Me.Errors.LogError(1235, nominalCode)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                ' Returning here skips the remaining checks, whose messages need the index name;
                ' Finally still calls EndUse.
                Return r
            End If
            If String.IsNullOrWhiteSpace(nominalCode) Then
                Me.Errors.LogError(1236, nominalIndexName)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
            If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(nominalIndexDataItem, 3)) Then
                Me.Errors.LogError(1237, nominalCode, nominalIndexName)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
        Catch eMelretix As MelretixDataAccessLayerException
            NorriLia.CUtils.TraceException(eMelretix)
            Me.Errors.LogException(eMelretix)
            r = StatusUpdateResult.FatalError
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)
            Me.Errors.LogException(eX, 1037)
            r = StatusUpdateResult.FatalError
        Finally
            Me.Errors.EndUse()
        End Try
        Return r
    End Function
    
    ''' <summary>
    ''' Normalises an analysis code definition in place. The number must be 1 to 10, the from and to
    ''' positions are clamped to 0..12 and made consistent, two flag fields become Y or N text, and
    ''' a named keylist must exist. Bad positions are corrected silently rather than rejected; only
    ''' the number and the keylist can fail validation.
    ''' </summary>
    Protected Function ValidateData_NominalAnalysisCode(nominalAnalysisCodeDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim r As StatusUpdateResult
        r = StatusUpdateResult.OK
        Try
            Me.Errors.BeginUse()
            If nominalAnalysisCodeDataItem Is Nothing OrElse nominalAnalysisCodeDataItem.State = DataStates.PSFDS_FORDELETION Then
                Exit Try
            End If
            '  Analysis code number
            Dim analysisCodeNumber As Int32 = CUtils.DataValueAsInt(nominalAnalysisCodeDataItem, 1)
            ' An out-of-range number is logged, but the positions are still normalised below.
            If analysisCodeNumber < 1 OrElse analysisCodeNumber > 10 Then
                Me.Errors.LogError(1238, analysisCodeNumber)
                MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
            End If
            '  Make sure the position data is sensible
            Dim fromPosition As Int32 = CUtils.DataValueAsInt(nominalAnalysisCodeDataItem, 3)
            ' Clamps to 0..12; for example, -3 becomes 0 and 15 becomes 12.
            If fromPosition < 0 Then
                fromPosition = 0
            End If
            If fromPosition > 12 Then
                fromPosition = 12
            End If
            nominalAnalysisCodeDataItem.SetValue(3, fromPosition)
            Dim toPosition As Int32 = CUtils.DataValueAsInt(nominalAnalysisCodeDataItem, 4)
            If toPosition < 0 Then
                toPosition = 0
            End If
            If toPosition > 12 Then
                toPosition = 12
            End If
            ' A from of 0, or a from after to, collapses the range to a single position: from 0
            ' forces to 0, and from 8 with to 5 gives to 8.
            If fromPosition = 0 OrElse fromPosition > toPosition Then
                toPosition = fromPosition
            End If
            ' Codes 1 to 7 may reach at most 7 past the start, which is 8 positions inclusive. For
            ' example, code 3 with from 2 and to 12 is cut to 9, while codes 8 to 10 may keep up
            ' to 12.
            If analysisCodeNumber <= 7 AndAlso toPosition - fromPosition > 7 Then
                toPosition = fromPosition + 7
            End If
            nominalAnalysisCodeDataItem.SetValue(4, toPosition)
            '  Checkboxes to Y/N strings
            If CUtils.DataValueAsBoolean(nominalAnalysisCodeDataItem, 6) Then
                nominalAnalysisCodeDataItem.SetValue(6, "Y")
            Else
                nominalAnalysisCodeDataItem.SetValue(6, "N")
            End If
            If CUtils.DataValueAsBoolean(nominalAnalysisCodeDataItem, 7) Then
                nominalAnalysisCodeDataItem.SetValue(7, "Y")
            Else
                nominalAnalysisCodeDataItem.SetValue(7, "N")
            End If
            '  Check keylist
            Dim keylist As String = CUtils.DataValueAsStr(nominalAnalysisCodeDataItem, 8)
            ' Only a non-blank keylist is checked; this CheckKeylist overload takes just the list
            ' name, unlike the name-and-value call in ComputeAndCheckNomACodes.
            If Not String.IsNullOrWhiteSpace(keylist) Then
                Using keylistHandler = New PSFBO_Keylists_Base
                    If keylistHandler.CheckKeylist(keylist) = IsInUse.DoesNotExist Then
                        Me.Errors.LogError(1239, analysisCodeNumber, keylist)
                        MELRETIXBusinessObjectBase.SetUpdateResult(r, StatusUpdateResult.FatalError)
                    End If
                End Using
            End If
        Catch eMelretix As MelretixDataAccessLayerException
            NorriLia.CUtils.TraceException(eMelretix)
            Me.Errors.LogException(eMelretix)
            r = StatusUpdateResult.FatalError
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)
            Me.Errors.LogException(eX, 1037)
            r = StatusUpdateResult.FatalError
        Finally
            Me.Errors.EndUse()
        End Try
        Return r
    End Function
#End Region
    
    ''' <summary>
    ''' Builds a PSFCL_Nominals list through CreateNewDataList with the given filter, order and
    ''' security filter. CompleteTransaction(True) runs in Finally whether or not the list is
    ''' created.
    ''' </summary>
    <AutoComplete()>
    Public Function NominalList(filter As String, order As String, securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Nominals_Base.NominalList
        Try
            Return Me.CreateNewDataList(GetType(PSFCL_Nominals), filter, order, False, securityFilter)
        Finally
            Me.CompleteTransaction(True)
        End Try
    End Function
    
    ''' <summary>
    ''' Passes SecurityAccessFilter.ShowAll as the security filter.
    ''' </summary>
    <AutoComplete()>
    Public Function NominalList(filter As String, order As String) As IPSFNetDataList Implements IPSFBO_Nominals_Base.NominalList
        Return NominalList(filter, order, SecurityAccessFilter.ShowAll)
    End Function
    
    ''' <summary>
    ''' Also passes an empty order.
    ''' </summary>
    <AutoComplete()>
    Public Function NominalList(filter As String) As IPSFNetDataList Implements IPSFBO_Nominals_Base.NominalList
        Return NominalList(filter, "", SecurityAccessFilter.ShowAll)
    End Function
    
    ''' <summary>
    ''' Returns a PSFCI_Nominal item seeded with the code in field 1 and marked PSFDS_OK, the state
    ''' that ValidateData_Nominal treats as an existing record.
    ''' </summary>
    <AutoComplete()>
    Public Function Nominal(nominalCode As String) As IPSFNetDataItem Implements IPSFBO_Nominals_Base.Nominal
        Try
            Dim ni = Me.CreateNewDataItem(GetType(PSFCI_Nominal), False)
            ni.InitValue(1, nominalCode)
            ni.State = DataStates.PSFDS_OK
            Return ni
        Finally
            Me.CompleteTransaction(True)
        End Try
    End Function
    
    <AutoComplete()>
    Public Function Nominal(nominalId As Int32) As IPSFNetDataItem Implements IPSFBO_Nominals_Base.Nominal
        Try
            Dim ni = Me.CreateNewDataItem(GetType(PSFCI_Nominal), False)
            ni.InitValue(0, nominalId)
            ni.State = DataStates.PSFDS_OK
            Return ni
        Finally
            Me.CompleteTransaction(True)
        End Try
    End Function
    
    ''' <summary>
    ''' Creates a PSFCI_NominalAnalysis item seeded with the code number in field 1, the field that
    ''' ValidateData_NominalAnalysisCode range-checks.
    ''' </summary>
    <AutoComplete()>
    Public Function AnalysisCode(index As Int32) As IPSFNetDataItem Implements IPSFBO_Nominals_Base.AnalysisCode
        Try
            Dim nai = Me.CreateNewDataItem(GetType(PSFCI_NominalAnalysis), False)
            nai.InitValue(1, index)
            nai.State = DataStates.PSFDS_OK
            Return nai
        Finally
            Me.CompleteTransaction(True)
        End Try
    End Function
    
    <AutoComplete()>
    Public Function AnalysisCode(title As String) As IPSFNetDataItem Implements IPSFBO_Nominals_Base.AnalysisCode
        Try
            ' Option to find analysis code by its title
            Dim nai = Me.CreateNewDataItem(GetType(PSFCI_NominalAnalysis), False)
            nai.InitValue(2, title)
            nai.State = DataStates.PSFDS_OK
            Return nai
        Finally
            Me.CompleteTransaction(True)
        End Try
    End Function
    
    ''' <summary>
    ''' List counterpart of AnalysisCode, built from PSFCL_NominalAnalyses; the shorter overloads
    ''' below supply an empty filter, an empty order and ShowAll for what they omit.
    ''' </summary>
    <AutoComplete()>
    Public Function AnalysisCodeList(filter As String, order As String, securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Nominals_Base.AnalysisCodeList
        Try
            Return Me.CreateNewDataList(GetType(PSFCL_NominalAnalyses), filter, order, False, securityFilter)
        Finally
            Me.CompleteTransaction(True)
        End Try
    End Function
    
    <AutoComplete()>
    Public Function AnalysisCodeList(filter As String, order As String) As IPSFNetDataList Implements IPSFBO_Nominals_Base.AnalysisCodeList
        Return AnalysisCodeList(filter, order, SecurityAccessFilter.ShowAll)
    End Function
    
    <AutoComplete()>
    Public Function AnalysisCodeList(filter As String) As IPSFNetDataList Implements IPSFBO_Nominals_Base.AnalysisCodeList
        Return AnalysisCodeList(filter, "", SecurityAccessFilter.ShowAll)
    End Function
    
    <AutoComplete()>
    Public Function AnalysisCodeList() As IPSFNetDataList Implements IPSFBO_Nominals_Base.AnalysisCodeList
        Return AnalysisCodeList("", "", SecurityAccessFilter.ShowAll)
    End Function
    
    ''' <summary>
    ''' Inner-joins M_NOMINAL to M_LEDGER on the ledger, filtered by the ledger TYPE. With a one-row
    ''' limit and no ORDER BY, the database decides which matching nominal comes back. An exception
    ''' is traced and gives an empty string.
    ''' </summary>
    <AutoComplete()>
    Public Function FirstOfType(nominalType As String) As String Implements IPSFBO_Nominals_Base.FirstOfType
        Try
            ' Locate the first nominal to be found for the type passed
            Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                psh.AddStatement()
                psh.NoTableLocks = True
                psh.SetLimit(1)
                psh.AddTable("[M_NOMINAL]", "[N]")
                psh.AddField("[N].[NOMINAL]")
                psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[N]")
                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_LEDGER]", "[L]")
                psh.AddJoinPredicate("[N].[LEDGER]=[L].[LEDGER] AND [L].[TYPE]=" & psh.AddParameter(nominalType))
                Return MELRETIXBusinessObjectBase.QueryDataItemString(psh)
            End Using
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)

        Finally
            Me.CompleteTransaction(True)
        End Try
        Return ""
    End Function
    
    ''' <summary>
    ''' Reads the d attribute of the cached nominal; an unknown code gives an empty string.
    ''' </summary>
    <AutoComplete()>
    Public Function NominalTitle(nominalCode As String) As String Implements IPSFBO_Nominals_Base.NominalTitle
        Dim nominal = Me.GetCachedNominal(nominalCode)
        If nominal Is Nothing Then
            Return ""
        End If
        Return nominal.GetAttribute("d")
    End Function
    
    ''' <summary>
    ''' Delegates to NominalCodeFromId; the one-argument overload passes Int32.MinValue as the
    ''' database id.
    ''' </summary>
    <AutoComplete()>
    Public Function NominalCode(nominalId As Int32, databaseId As Int32) As String Implements IPSFBO_Nominals_Base.NominalCode
        Return NominalCodeFromId(nominalId, databaseId)
    End Function
    
    <AutoComplete()>
    Public Function NominalCode(nominalId As Int32) As String Implements IPSFBO_Nominals_Base.NominalCode
        Return NominalCode(nominalId, Int32.MinValue)
    End Function
    
    ''' <summary>
    ''' RTRIM strips trailing spaces from the stored title, and an exception is traced and gives an
    ''' empty string.
    ''' </summary>
    <AutoComplete()>
    Public Function AnalysisCodeTitle(analysisCodeNumber As Int32) As String Implements IPSFBO_Nominals_Base.AnalysisCodeTitle
        Try
            Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                psh.AddStatement()
                psh.NoTableLocks = True
                psh.SetLimit(1)
                psh.AddTable("[D_NOMANALYSIS]")
                psh.AddField("RTRIM([TITLE])")
                psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                psh.AddStatementPredicate("[ANALYSISCODE]=" & psh.AddParameter(analysisCodeNumber))
                Return MELRETIXBusinessObjectBase.QueryDataItemString(psh)
            End Using
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)

        Finally
            Me.CompleteTransaction(True)
        End Try
        Return ""
    End Function
    
    ''' <summary>
    ''' Returns the nominal's e attribute, found by code in the active company and in the database
    ''' named by DatabaseCode(databaseId). This is the same attribute that LedgerTypeFromNominal,
    ''' CurrencyCode and CheckNominalAccountAccess use to reach the ledger.
    ''' </summary>
    <AutoComplete()>
    Public Function Ledger(nominalCode As String, databaseId As Int32) As String Implements IPSFBO_Nominals_Base.Ledger
        Try
            If String.IsNullOrWhiteSpace(nominalCode) Then
                Return ""
            End If
            Dim nominal = Me.GetCachedNominal(nominalCode, ContextUtilities.Session.ActiveCompany, Me.DatabaseCode(databaseId))
            If nominal Is Nothing Then
                Return ""
            End If
            Return nominal.GetAttribute("e")
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)

        Finally
            Me.CompleteTransaction(True)
        End Try
        Return ""
    End Function
    
    <AutoComplete()>
    Public Function Ledger(nominalCode As String) As String Implements IPSFBO_Nominals_Base.Ledger
        Return Ledger(nominalCode, Int32.MinValue)
    End Function
    
    ''' <summary>
    ''' Id-based version; an id of Int32.MinValue returns an empty string without a lookup.
    ''' </summary>
    <AutoComplete()>
    Public Function Ledger(nominalId As Int32, databaseId As Int32) As String Implements IPSFBO_Nominals_Base.Ledger
        Try
            If nominalId = Int32.MinValue Then
                Return ""
            End If
            Dim nominal = Me.GetCachedNominal(nominalId, Me.DatabaseCode(databaseId))
            If nominal Is Nothing Then
                Return ""
            End If
            Return nominal.GetAttribute("e")
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)

        Finally
            Me.CompleteTransaction(True)
        End Try
        Return ""
    End Function
    
    <AutoComplete()>
    Public Function Ledger(nominalId As Int32) As String Implements IPSFBO_Nominals_Base.Ledger
        Return Ledger(nominalId, Int32.MinValue)
    End Function
    
    ''' <summary>
    ''' Lists the keys and titles of the keylist attached to an analysis code, joining D_NOMANALYSIS
    ''' to D_KEYLISTKEY on KEYLIST. Keys with a null COMPANY_ID are shared and are included along
    ''' with those of the active company id. The columns are aliased KEYVAL and DESCRIPTION and
    ''' sorted by key, the data set table is named KEYS, and an exception returns Nothing.
    ''' </summary>
    <AutoComplete()>
    Public Function AnalysisKeys(analysisCodeNumber As Int32) As DataSet Implements IPSFBO_Nominals_Base.AnalysisKeys
        Try
            Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                '  Set up the conditions
                psh.AddStatement()
                psh.NoTableLocks = True
                psh.AddTable("[D_NOMANALYSIS]", "[A]")
                psh.AddField("[K].[KEYLISTKEY] KEYVAL,[K].[TITLE] DESCRIPTION")
                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "D_KEYLISTKEY", "K")
                psh.AddJoinPredicate("[K].[KEYLIST]=[A].[KEYLIST]")
                psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[A]")
                psh.AddStatementPredicate("[A].[ANALYSISCODE]=" & psh.AddParameter(analysisCodeNumber))
                ' The parentheses keep the OR grouped as one condition alongside the other
                ' predicates.
                psh.AddStatementPredicate("([K].[COMPANY_ID] IS NULL OR [K].[COMPANY_ID]=" & psh.AddParameter(ContextUtilities.Session.ActiveCompanyId) & ")")
                psh.AddOrder("[K].[KEYLISTKEY]")
                Return MELRETIXBusinessObjectBase.QueryDataSet(psh, "KEYS")
            End Using
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)

        Finally
            Me.CompleteTransaction(True)
        End Try
        Return Nothing
    End Function
    
    ''' <summary>
    ''' Single-key version of AnalysisKeys: returns the TITLE of one key in the analysis code's
    ''' keylist, under the same shared-or-company rule for COMPANY_ID; an exception gives an empty
    ''' string.
    ''' </summary>
    <AutoComplete()>
    Public Function AnalysisKeyTitle(analysisCodeNumber As Int32, keyValue As String) As String Implements IPSFBO_Nominals_Base.AnalysisKeyTitle
        Try
            Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                psh.NoTableLocks = True
                psh.AddStatement()
                psh.SetLimit(1)
                psh.AddTable("[D_NOMANALYSIS]", "[N]")
                psh.AddField("[K].[TITLE]")
                psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[N]")
                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[D_KEYLISTKEY]", "[K]")
                psh.AddJoinPredicate("[K].[KEYLIST]=[N].[KEYLIST]")
                psh.AddStatementPredicate(String.Format("[N].[ANALYSISCODE]={0} AND [K].[KEYLISTKEY]={1} AND ([K].[COMPANY_ID] IS NULL OR [K].[COMPANY_ID]={2})", psh.AddParameter(analysisCodeNumber), psh.AddParameter(keyValue), psh.AddParameter(ContextUtilities.Session.ActiveCompanyId)))
                Return MELRETIXBusinessObjectBase.QueryDataItemString(psh)
            End Using
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)

        Finally
            Me.CompleteTransaction(True)
        End Try
        Return ""
    End Function
    
    ''' <summary>
    ''' Finds a nominal whose ledger has an M_TAXACCOUNT row with a STARTDATE to ENDDATE range that
    ''' contains documentDate, with both ends inclusive as SQL BETWEEN is. Nominals with no ledger
    ''' are excluded up front.
    ''' </summary>
    <AutoComplete()>
    Public Function DefaultTaxNominal(documentDate As Date) As String Implements IPSFBO_Nominals_Base.DefaultTaxNominal
        Try
            ' Locate the first nominal that links to a tax account for this company
            Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                psh.AddStatement()
                psh.NoTableLocks = True
                psh.SetLimit(1)
                psh.AddTable("[M_NOMINAL]", "[N]")
                psh.AddField("[N].[NOMINAL]")
                psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[N]")
                psh.AddStatementPredicate("[N].[LEDGER] IS NOT NULL")
                ' The sort key is CHARINDEX of the quoted text "input" within the title, which is
                ' 0 when the text is absent and otherwise its 1-based position; with the one-row
                ' limit, this ordering decides which candidate is returned.
                psh.AddOrder(String.Format("charindex({0},[N].[TITLE])", CUtils.QuoteForSQL("input")), True)
                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_TAXACCOUNT]", "[T]")
                psh.AddJoinPredicate(String.Format("[T].[LEDGER]=[N].[LEDGER] AND {0} BETWEEN [T].[STARTDATE] AND [T].[ENDDATE]", psh.AddParameter(documentDate)))
                Return MELRETIXBusinessObjectBase.QueryDataItemString(psh)
            End Using
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)

        Finally
            Me.CompleteTransaction(True)
        End Try
        Return ""
    End Function
    
    ''' <summary>
    ''' Reads the c attribute of the nominal cached for the given database and id. There is no
    ''' Catch, so a lookup exception propagates after CompleteTransaction has run.
    ''' </summary>
    <AutoComplete()>
    Public Function CompanyFromNomId(database As String, nominalId As Int32) As String Implements IPSFBO_Nominals_Base.CompanyFromNomId
        Try
            Dim nominal = Me.GetCachedNominal(nominalId, database)
            If nominal Is Nothing Then
                Return ""
            End If
            Return nominal.GetAttribute("c")
        Finally
            Me.CompleteTransaction(True)
        End Try
    End Function
    
    ''' <summary>
    ''' Decides whether the user may use a nominal, optionally paired with an account, for a Post,
    ''' Change or View action, and returns the first failing reason. It finds the nominal, checks
    ''' that an account is given exactly when the nominal's e attribute is filled, and finds the
    ''' account. It then tests input-allowed flags, access levels and security roles on the nominal,
    ''' the ledger and the account, in that order. Admin mode skips levels and roles but not the
    ''' input flags, and an exception reports InvalidNominal.
    ''' </summary>
    <AutoComplete()>
    Public Function CheckNominalAccountAccess(securityCheck As SecurityCheckType, nominalCode As String, accountCode As String, nominalId As Int32, accountId As Int32, ignoreInputAllowed As Boolean) As NominalAccountAccessStatus Implements IPSFBO_Nominals_Base.CheckNominalAccountAccess
        Try
            Dim nominal As Xml.XmlElement
            Dim account As Xml.XmlElement = Nothing
            ' Locate the nominal element in the cached data
            If nominalId <> Int32.MinValue Then
                nominal = Me.GetCachedNominal(nominalId)
            Else
                nominal = Me.GetCachedNominal(nominalCode)
            End If
            If nominal Is Nothing Then
                Return NominalAccountAccessStatus.InvalidNominal
            End If
            ' An account is involved when either its code is non-blank or its id is given.
            Dim validateAccount As Boolean = Not (String.IsNullOrWhiteSpace(accountCode) AndAlso accountId = Int32.MinValue)
            ' A nominal with a filled e needs an account, and one with a blank e must not have
            ' one; either mismatch reports InvalidAccount. Example: a nominal with a blank e
            ' checked with account X gives InvalidAccount at the next test.
            If Not validateAccount AndAlso Not String.IsNullOrWhiteSpace(nominal.GetAttribute("e")) Then
                Return NominalAccountAccessStatus.InvalidAccount
            End If
            If validateAccount AndAlso String.IsNullOrWhiteSpace(nominal.GetAttribute("e")) Then
                Return NominalAccountAccessStatus.InvalidAccount
            End If
            If validateAccount Then
                ' Locate the account element in the cached data
                If accountId <> Int32.MinValue Then
                    account = Me.GetCachedAccount(accountId)
                Else
                    ' By code, the account is looked up within the ledger named by the nominal's e
                    ' attribute, so the same account code under another ledger does not match.
                    account = Me.GetCachedAccount(nominal.GetAttribute("e"), accountCode)
                End If
                If account Is Nothing Then
                    Return NominalAccountAccessStatus.InvalidAccount
                End If
            End If
            ' We should now have the relevant nominal (and ledger and account) records located and their details cached
            ' Access to the nominal/account pair has already been checked - just need to do the checks on the other items
            If Not ignoreInputAllowed AndAlso Not CUtils.StrAsBoolean(nominal.GetAttribute("f")) Then
                Return NominalAccountAccessStatus.NoInputAllowedToNominal
            End If
            If Not ContextUtilities.Session.InAdminMode Then
                ' A g value above the user's GroupAccessLevel blocks access. Example: if the
                ' nominal's g is 5 and the user's level is 3, the result is
                ' AccessLevelTooLowForNominal.
                If CUtils.StrAsInt(nominal.GetAttribute("g")) > ContextUtilities.Session.GroupAccessLevel Then
                    Return NominalAccountAccessStatus.AccessLevelTooLowForNominal
                End If
                If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) Then
                    ' Check security of nominal
                    Select Case securityCheck
                        ' Post needs the role in n, Change needs both k and l, and View needs k.
                        ' The nominal's Change and View role checks apply only when no account is
                        ' involved, so for a nominal-account pair only the Post role is tested at
                        ' nominal level.
                        Case SecurityCheckType.Post
                            If Not ContextUtilities.Session.UserHasSecurityRole(nominal.GetAttribute("n")) Then
                                Return NominalAccountAccessStatus.NominalAccessBlocked
                            End If
                        Case SecurityCheckType.Change
                            If Not validateAccount AndAlso (
                                    Not ContextUtilities.Session.UserHasSecurityRole(nominal.GetAttribute("k")) OrElse
                                    Not ContextUtilities.Session.UserHasSecurityRole(nominal.GetAttribute("l"))
                                ) Then
                                Return NominalAccountAccessStatus.NominalAccessBlocked
                            End If
                        Case SecurityCheckType.View
                            If Not validateAccount AndAlso Not ContextUtilities.Session.UserHasSecurityRole(nominal.GetAttribute("k")) Then
                                Return NominalAccountAccessStatus.NominalAccessBlocked
                            End If
                    End Select
                End If
            End If
            If validateAccount Then
                ' The ledger comes from the nominal's e attribute; if the ledger is missing, the
                ' result is InvalidNominal rather than an account status.
                Dim ledger = Me.GetCachedLedger(nominal.GetAttribute("e"))
                If ledger Is Nothing Then
                    Return NominalAccountAccessStatus.InvalidNominal
                End If
                If Not ignoreInputAllowed AndAlso Not CUtils.StrAsBoolean(ledger.GetAttribute("f")) Then
                    Return NominalAccountAccessStatus.NoInputAllowedToLedger
                End If
                If Not ContextUtilities.Session.InAdminMode Then
                    If CUtils.StrAsInt(ledger.GetAttribute("g")) > ContextUtilities.Session.GroupAccessLevel Then
                        Return NominalAccountAccessStatus.AccessLevelTooLowForLedger
                    End If
                    If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) Then
                        ' Check security of ledger
                        Select Case securityCheck
                            ' Ledger roles: Post uses n, Change needs w and x, and View needs w. A
                            ' blocked Post reports LedgerAccessBlocked, while a blocked Change or
                            ' View reports AccountAccessBlocked.
                            Case SecurityCheckType.Post
                                If Not ContextUtilities.Session.UserHasSecurityRole(ledger.GetAttribute("n")) Then
                                    Return NominalAccountAccessStatus.LedgerAccessBlocked
                                End If
                            Case SecurityCheckType.Change
                                If Not ContextUtilities.Session.UserHasSecurityRole(ledger.GetAttribute("w")) OrElse
                                    Not ContextUtilities.Session.UserHasSecurityRole(ledger.GetAttribute("x")) Then
                                    Return NominalAccountAccessStatus.AccountAccessBlocked
                                End If
                            Case SecurityCheckType.View
                                If Not ContextUtilities.Session.UserHasSecurityRole(ledger.GetAttribute("w")) Then
                                    Return NominalAccountAccessStatus.AccountAccessBlocked
                                End If
                        End Select
                    End If
                End If
            End If
            ' account is set here, because when validateAccount is True the lookup above has
            ' either found it or returned.
            If validateAccount Then
                If Not ignoreInputAllowed AndAlso Not CUtils.StrAsBoolean(account.GetAttribute("f")) Then
                    Return NominalAccountAccessStatus.NoInputAllowedToAccount
                End If
                If Not ContextUtilities.Session.InAdminMode Then
                    If CUtils.StrAsInt(account.GetAttribute("g")) > ContextUtilities.Session.GroupAccessLevel Then
                        Return NominalAccountAccessStatus.AccessLevelTooLowForAccount
                    End If
                    If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Accounts) Then
                        ' check security of account
                        Select Case securityCheck
                            ' Account roles follow the nominal's pattern: n for Post, k and l for
                            ' Change, and k for View.
                            Case SecurityCheckType.Post
                                If Not ContextUtilities.Session.UserHasSecurityRole(account.GetAttribute("n")) Then
                                    Return NominalAccountAccessStatus.AccountAccessBlocked
                                End If
                            Case SecurityCheckType.Change
                                If Not ContextUtilities.Session.UserHasSecurityRole(account.GetAttribute("k")) OrElse
                                    Not ContextUtilities.Session.UserHasSecurityRole(account.GetAttribute("l")) Then
                                    Return NominalAccountAccessStatus.AccountAccessBlocked
                                End If
                            Case SecurityCheckType.View
                                If Not ContextUtilities.Session.UserHasSecurityRole(account.GetAttribute("k")) Then
                                    Return NominalAccountAccessStatus.AccountAccessBlocked
                                End If
                        End Select
                    End If
                End If
            End If
            ' Reached only when every applicable check has passed.
            Return NominalAccountAccessStatus.AccessIsOk
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)

        Finally
            Me.CompleteTransaction(True)
        End Try
        ' Reached only after an exception has been traced.
        Return NominalAccountAccessStatus.InvalidNominal
    End Function
    
    ''' <summary>
    ''' The convenience overloads pass Int32.MinValue for the ids they lack, empty strings for the
    ''' codes they lack, and False for ignoreInputAllowed when it is not given.
    ''' </summary>
    <AutoComplete()>
    Public Function CheckNominalAccountAccess(securityCheck As SecurityCheckType, nominalCode As String, accountCode As String, ignoreInputAllowed As Boolean) As NominalAccountAccessStatus Implements IPSFBO_Nominals_Base.CheckNominalAccountAccess
        Return CheckNominalAccountAccess(securityCheck, nominalCode, accountCode, Int32.MinValue, Int32.MinValue, ignoreInputAllowed)
    End Function
    
    <AutoComplete()>
    Public Function CheckNominalAccountAccess(securityCheck As SecurityCheckType, nominalCode As String, accountCode As String) As NominalAccountAccessStatus Implements IPSFBO_Nominals_Base.CheckNominalAccountAccess
        Return CheckNominalAccountAccess(securityCheck, nominalCode, accountCode, Int32.MinValue, Int32.MinValue, False)
    End Function
    
    <AutoComplete()>
    Public Function CheckNominalAccountAccess(securityCheck As SecurityCheckType, nominalId As Int32, accountId As Int32, ignoreInputAllowed As Boolean) As NominalAccountAccessStatus Implements IPSFBO_Nominals_Base.CheckNominalAccountAccess
        Return CheckNominalAccountAccess(securityCheck, "", "", nominalId, accountId, ignoreInputAllowed)
    End Function
    
    <AutoComplete()>
    Public Function CheckNominalAccountAccess(securityCheck As SecurityCheckType, nominalId As Int32, accountId As Int32) As NominalAccountAccessStatus Implements IPSFBO_Nominals_Base.CheckNominalAccountAccess
        Return CheckNominalAccountAccess(securityCheck, "", "", nominalId, accountId, False)
    End Function
    
    ''' <summary>
    ''' Nominal-only access check for a chosen database, following the same sequence as
    ''' CheckNominalAccountAccess but without the account, ledger or e tests. Having no
    ''' ignoreInputAllowed parameter, it always tests the f input flag. A blank code with no id
    ''' returns InvalidNominal before any lookup.
    ''' </summary>
    <AutoComplete()>
    Public Function CheckNominalAccess(securityCheck As SecurityCheckType, nominalCode As String, nominalId As Int32, databaseId As Int32) As NominalAccessStatus Implements IPSFBO_Nominals_Base.CheckNominalAccess
        If String.IsNullOrWhiteSpace(nominalCode) AndAlso nominalId = Int32.MinValue Then
            Return NominalAccessStatus.InvalidNominal
        End If
        Try
            Dim nominal As Xml.XmlElement
            ' Locate the nominal element in the cached data
            If nominalId <> Int32.MinValue Then
                ' Database(databaseId) selects the database; the code lookup passes an empty
                ' company argument.
                nominal = Me.GetCachedNominal(nominalId, ContextUtilities.Session.Database(databaseId))
            Else
                nominal = Me.GetCachedNominal(nominalCode, "", ContextUtilities.Session.Database(databaseId))
            End If
            If nominal Is Nothing Then
                Return NominalAccessStatus.InvalidNominal
            End If
            ' We should now have the relevant nominal (and ledger and account) records located and their details cached
            If Not CUtils.StrAsBoolean(nominal.GetAttribute("f")) Then
                Return NominalAccessStatus.NoInputAllowedToNominal
            End If
            If Not ContextUtilities.Session.InAdminMode Then
                If CUtils.StrAsInt(nominal.GetAttribute("g")) > ContextUtilities.Session.GroupAccessLevel Then
                    Return NominalAccessStatus.AccessLevelTooLowForNominal
                End If
                If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) Then
                    ' Check security of nominal
                    Select Case securityCheck
                        Case SecurityCheckType.Post
                            If Not ContextUtilities.Session.UserHasSecurityRole(nominal.GetAttribute("n")) Then
                                Return NominalAccessStatus.NominalAccessBlocked
                            End If
                        Case SecurityCheckType.Change
                            ' Change needs both the l and k roles, View needs k, and Post needs n.
                            If Not ContextUtilities.Session.UserHasSecurityRole(nominal.GetAttribute("l")) OrElse
                                Not ContextUtilities.Session.UserHasSecurityRole(nominal.GetAttribute("k")) Then
                                Return NominalAccessStatus.NominalAccessBlocked
                            End If
                        Case SecurityCheckType.View
                            If Not ContextUtilities.Session.UserHasSecurityRole(nominal.GetAttribute("k")) Then
                                Return NominalAccessStatus.NominalAccessBlocked
                            End If
                    End Select
                End If
            End If
            Return NominalAccessStatus.AccessIsOk
        Catch eX As Exception
            NorriLia.CUtils.TraceException(eX)

        Finally
            Me.CompleteTransaction(True)
        End Try
        Return NominalAccessStatus.InvalidNominal
    End Function
    
    ''' <summary>
    ''' The overloads pass an empty code or Int32.MinValue for whichever parts are not given.
    ''' </summary>
    <AutoComplete()>
    Public Function CheckNominalAccess(securityCheck As SecurityCheckType, nominalCode As String) As NominalAccessStatus Implements IPSFBO_Nominals_Base.CheckNominalAccess
        Return CheckNominalAccess(securityCheck, nominalCode, Int32.MinValue, Int32.MinValue)
    End Function
    
    <AutoComplete()>
    Public Function CheckNominalAccess(securityCheck As SecurityCheckType, nominalId As Int32, databaseId As Int32) As NominalAccessStatus Implements IPSFBO_Nominals_Base.CheckNominalAccess
        Return CheckNominalAccess(securityCheck, "", nominalId, databaseId)
    End Function
    
    <AutoComplete()>
    Public Function CheckNominalAccess(securityCheck As SecurityCheckType, nominalId As Int32) As NominalAccessStatus Implements IPSFBO_Nominals_Base.CheckNominalAccess
        Return CheckNominalAccess(securityCheck, "", nominalId, Int32.MinValue)
    End Function
    
    ''' <summary>
    ''' Maps the cached nominal's o attribute: C gives IsCompulsory and O gives IsOptional. Any
    ''' other value, a blank code or an unknown nominal gives NotRequired.
    ''' </summary>
    <AutoComplete()>
    Public Function IsUserValueRequired(nominalCode As String) As IsRequiredStates Implements IPSFBO_Nominals_Base.IsUserValueRequired
        Try
            ' Check if a user value (project) is needed in the analysis module
            If String.IsNullOrWhiteSpace(nominalCode) Then
                Return IsRequiredStates.NotRequired
            End If
            Dim ln = Me.GetCachedNominal(nominalCode)
            If ln Is Nothing Then
                Return IsRequiredStates.NotRequired
            End If
            Select Case ln.GetAttribute("o")
                Case "C"
                    Return IsRequiredStates.IsCompulsory
                Case "O"
                    Return IsRequiredStates.IsOptional
            End Select
            Return IsRequiredStates.NotRequired
        Finally
            Me.CompleteTransaction(True)
        End Try
    End Function
    
    ''' <summary>
    ''' With no account, returns the nominal's p attribute. With an account, returns the p attribute
    ''' of that account within the nominal's ledger (attribute e); an unknown account gives an empty
    ''' string rather than falling back to the nominal's value.
    ''' </summary>
    <AutoComplete()>
    Public Function CurrencyCode(nominalCode As String, accountCode As String) As String Implements IPSFBO_Nominals_Base.CurrencyCode
        Dim job As Xml.XmlElement
        If String.IsNullOrWhiteSpace(nominalCode) Then
            Return ""
        End If
        Dim nominal = Me.GetCachedNominal(nominalCode)
        If nominal Is Nothing Then
            Return ""
        End If
        If String.IsNullOrWhiteSpace(accountCode) Then
            Return nominal.GetAttribute("p")
        End If
        ' Have a look at the account level currency if needed
        job = Me.GetCachedAccount(nominal.GetAttribute("e"), accountCode)
        If job Is Nothing Then
            Return ""
        End If
        Return job.GetAttribute("p")
    End Function
    
    <AutoComplete()>
    Public Function CurrencyCode(nominalCode As String) As String Implements IPSFBO_Nominals_Base.CurrencyCode
        Return CurrencyCode(nominalCode, "")
    End Function
    
    ''' <summary>
    ''' Same two-level lookup as CurrencyCode, but reading the q attribute.
    ''' </summary>
    <AutoComplete()>
    Public Function DetailStatus(nominalCode As String, accountCode As String) As String Implements IPSFBO_Nominals_Base.DetailStatus
        Dim job As Xml.XmlElement
        If String.IsNullOrWhiteSpace(nominalCode) Then
            Return ""
        End If
        Dim nominal = Me.GetCachedNominal(nominalCode)
        If nominal Is Nothing Then
            Return ""
        End If
        If String.IsNullOrWhiteSpace(accountCode) Then
            Return nominal.GetAttribute("q")
        End If
        ' Have a look at the account level status if needed
        job = Me.GetCachedAccount(nominal.GetAttribute("e"), accountCode)
        If job Is Nothing Then
            Return ""
        End If
        Return job.GetAttribute("q")
    End Function
    
    <AutoComplete()>
    Public Function DetailStatus(nominalCode As String) As String Implements IPSFBO_Nominals_Base.DetailStatus
        Return DetailStatus(nominalCode, "")
    End Function
    
    ''' <summary>
    ''' Returns the nominal for an account only when exactly one input-allowed nominal of the active
    ''' company shares the account's ledger. COUNT(*) OVER the partition for this account puts the
    ''' number of joined nominals on every row, so with two candidates each row selects NULL.
    ''' </summary>
    <AutoComplete()>
    Public Function AccountNominal(accountCode As String) As String Implements IPSFBO_Nominals_Base.AccountNominal
        ' Find the associated nominal for the given account
        If String.IsNullOrWhiteSpace(accountCode) Then
            Return ""
        End If
        ' Locate it
        Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            psh.NoTableLocks = True
            psh.AddStatement()
            psh.SetLimit(1)
            psh.AddTable("[M_ACCOUNT]", "[A]")
            psh.AddStatementPredicate("[ACCOUNT]=" & psh.AddParameter(accountCode))
            psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_NOMINAL]", "[N]")
            psh.AddJoinPredicate("[N].[LEDGER]=[A].[LEDGER] AND [N].[COMPANYCODE]=" & psh.AddParameter(ContextUtilities.Session.ActiveCompany) & " AND [N].[INPUTALLOWED]=" & psh.AddParameterYN(True))
            psh.AddField("CASE WHEN COUNT(*) OVER (PARTITION BY [A].[ACCOUNT] ORDER BY [A].[ACCOUNT]) = 1 THEN [N].[NOMINAL] ELSE NULL END")
            Return MELRETIXBusinessObjectBase.QueryDataItemString(psh)
        End Using
    End Function
    
    ''' <summary>
    ''' A nominal counts as a tax nominal when LedgerTypeFromNominal gives T or X; an unresolved
    ''' nominal gives an empty type and therefore False.
    ''' </summary>
    <AutoComplete()>
    Public Function IsTaxNominal(nominalCode As String) As Boolean Implements IPSFBO_Nominals_Base.IsTaxNominal
        Dim nominalType As String = Me.LedgerTypeFromNominal(nominalCode)
        Return nominalType = "T" OrElse nominalType = "X"
    End Function
    
    ''' <summary>
    ''' True when the nominal's ledger (attribute e) and the given account have an M_TAXACCOUNT row
    ''' with TAXSTATUS O whose date range includes documentDate, with both ends inclusive. Blank
    ''' arguments or an unknown nominal return False without a query.
    ''' </summary>
    <AutoComplete()>
    Public Function CheckTaxDate(taxNominalCode As String, taxAccountCode As String, documentDate As Date) As Boolean Implements IPSFBO_Nominals_Base.CheckTaxDate
        If String.IsNullOrWhiteSpace(taxNominalCode) OrElse String.IsNullOrWhiteSpace(taxAccountCode) Then
            Return False
        End If
        Dim nominal = Me.GetCachedNominal(taxNominalCode)
        If nominal Is Nothing Then
            Return False
        End If
        Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            psh.NoTableLocks = True
            psh.AddStatement()
            psh.SetLimit(1)
            psh.AddTable("[M_TAXACCOUNT]", "[TA]")
            psh.AddField("1")
            psh.AddStatementPredicate(String.Format("[TA].[LEDGER]={0} AND [TA].[ACCOUNT]={1} AND {2} BETWEEN [TA].[STARTDATE] AND [TA].[ENDDATE] AND [TA].[TAXSTATUS]={3}", psh.AddParameter(nominal.GetAttribute("e")), psh.AddParameter(taxAccountCode), psh.AddParameter(documentDate), psh.AddParameter("O")))
            Return MELRETIXBusinessObjectBase.QueryDataItemInteger(psh) = 1
        End Using
    End Function
    
    ''' <summary>
    ''' True for a non-blank nominal and account whose ledger type is P, S or C; the account code is
    ''' only tested for being blank and is never looked up.
    ''' </summary>
    <AutoComplete()>
    Public Function CouldBeUsedAsXRef(nominalCode As String, accountCode As String) As Boolean Implements IPSFBO_Nominals_Base.CouldBeUsedAsXRef
        If String.IsNullOrWhiteSpace(nominalCode) OrElse String.IsNullOrWhiteSpace(accountCode) Then
            Return False
        End If
        Dim nominalType As String = Me.LedgerTypeFromNominal(nominalCode)
        Return nominalType = "P" OrElse nominalType = "S" Or nominalType = "C"
    End Function
    
    ''' <summary>
    ''' Looks for a D_NOMKEYS row named INTERCOMPANY whose value matches LIKE "Y%" for this nominal
    ''' in the active company; whether a lower-case y also matches depends on the column collation.
    ''' </summary>
    <AutoComplete()>
    Public Function IsIntercompany(nominalCode As String) As Boolean Implements IPSFBO_Nominals_Base.IsIntercompany
        Dim r As Boolean
        If String.IsNullOrWhiteSpace(nominalCode) Then
            Return False
        End If
        Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.SetLimit(1)
            psh.AddTable("[D_NOMKEYS]")
            psh.AddField("1")
            psh.AddStatementPredicate(String.Format("[NOMINAL]={0} AND [KEYNAME]={1} AND [KEYVALUE] LIKE {2}", psh.AddParameter(nominalCode), psh.AddParameter("INTERCOMPANY"), psh.AddParameter("Y%")))
            psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
            r = MELRETIXBusinessObjectBase.QueryDataItemInteger(psh) = 1
        End Using
        Return r
    End Function
    
    ''' <summary>
    ''' Reads the INTERCOMPANY, SERVER, DATABASE and COMPANY keys for a nominal in one query, with
    ''' names and values upper-cased in SQL and values trimmed here. Returns True only when the
    ''' INTERCOMPANY value starts with Y. The ByRef outputs are assigned only for keys that are
    ''' present, so they keep the caller's values otherwise. The rows are unordered, so when a non-Y
    ''' INTERCOMPANY row ends the loop, any keys read before it keep their assigned values.
    ''' </summary>
    <AutoComplete()>
    Public Function NominalIntercompanySettings(nominalCode As String, ByRef serverName As String, ByRef databaseCode As String, ByRef companyCode As String) As Boolean Implements IPSFBO_Nominals_Base.NominalIntercompanySettings
        If String.IsNullOrWhiteSpace(nominalCode) Then
            Return False
        End If
        Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.AddTable("[D_NOMKEYS]")
            psh.AddField("UPPER([KEYNAME]),UPPER([KEYVALUE])")
            psh.AddStatementPredicate(String.Format("[NOMINAL]={0} AND [KEYNAME] IN ({1},{2},{3},{4})", psh.AddParameter(nominalCode), psh.AddParameter("INTERCOMPANY"), psh.AddParameter("SERVER"), psh.AddParameter("DATABASE"), psh.AddParameter("COMPANY")))
            psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
            Using ds = MELRETIXBusinessObjectBase.QueryDataSet(psh)
                Dim r As Boolean = False
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim kv = CUtils.VarAsStr(dr(1))
                    ' Only a non-blank value is trimmed; a blank one is kept as read.
                    If Not String.IsNullOrWhiteSpace(kv) Then
                        kv = kv.Trim()
                    End If
                    Select Case CUtils.VarAsStr(dr(0))
                        Case "INTERCOMPANY"
                            If Not kv.StartsWith("Y", StringComparison.OrdinalIgnoreCase) Then
                                Exit For
                            End If
                            r = True
                        Case "SERVER"
                            serverName = kv
                        Case "DATABASE"
                            databaseCode = kv
                        Case "COMPANY"
                            companyCode = kv
                    End Select
                Next
                Return r
            End Using
        End Using
    End Function
    
    ''' <summary>
    ''' Returns the a attribute of the cached nominal as an integer, or Int32.MinValue when no
    ''' nominal is found; the shorter overloads pass empty company and database codes.
    ''' </summary>
    <AutoComplete()>
    Public Function IdOfNominal(nominalCode As String, companyCode As String, databaseCode As String) As Int32 Implements IPSFBO_Nominals_Base.IdOfNominal
        Try
            Dim nominal = Me.GetCachedNominal(nominalCode, companyCode, databaseCode)
            If nominal Is Nothing Then
                Return Int32.MinValue
            End If
            Return CUtils.StrAsInt(nominal.GetAttribute("a"))
        Finally
            Me.CompleteTransaction(True)
        End Try
    End Function
    
    <AutoComplete()>
    Public Function IdOfNominal(nominalCode As String, companyCode As String) As Int32 Implements IPSFBO_Nominals_Base.IdOfNominal
        Return IdOfNominal(nominalCode, companyCode, "")
    End Function
    
    <AutoComplete()>
    Public Function IdOfNominal(nominalCode As String) As Int32 Implements IPSFBO_Nominals_Base.IdOfNominal
        Return IdOfNominal(nominalCode, "", "")
    End Function

    ''' <summary>
    ''' Validates each item in the list through the item overload and combines the results,
    ''' continuing past failures so that all errors are logged. A null list logs 1041 and fails, and
    ''' an empty list is OK. Each item call resets the cache.
    ''' </summary>
    <AutoComplete()> _
    Public Overrides Function ValidateData(dataList As IPSFNetDataList) As StatusUpdateResult
        Me.Errors.BeginUse()
        Try
            If dataList Is Nothing Then
                Me.Errors.LogError(1041)
                Return StatusUpdateResult.FatalError
            End If
            If dataList.Count = 0 Then
                Return StatusUpdateResult.OK
            End If
            Dim r As StatusUpdateResult
            r = StatusUpdateResult.OK
            For i = 0 To dataList.Count - 1
                SetUpdateResult(r, ValidateData(dataList.Item(i)))
            Next
            Return r
        Finally
            Me.Errors.EndUse()
        End Try
    End Function

    ''' <summary>
    ''' Entry point for a single item. It resets the cache, rejects a null item and items in the
    ''' error, unavailable or unset states, checks through CheckObjectUpdateableState that the item
    ''' may be changed, and returns OK for items already marked Validated. It then dispatches by
    ''' DataType; an unknown type logs 1044 and keeps the preset FatalError.
    ''' </summary>
    <AutoComplete()> _
    Public Overrides Function ValidateData(dataItem As IPSFNetDataItem) As StatusUpdateResult
        Me.Errors.BeginUse()
        Try
            '  Reset cache
            Me.ResetCache()
            If dataItem Is Nothing Then
                Me.Errors.LogError(1043)
                Return StatusUpdateResult.FatalError
            End If
            '  If in error then treat as fatal error
            If dataItem.State = DataStates.PSFDS_ERROR OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
                Me.Errors.LogError(1063, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            End If
            '  And check we are not incorrectly updating constants
            CheckObjectUpdateableState(dataItem)
            '  Nothing to do?
            If dataItem.Validated Then
                Return StatusUpdateResult.OK
            End If
            Dim r As StatusUpdateResult
            ' Starts as FatalError, so only a recognised data type whose validator returns OK can
            ' succeed and set Validated.
            r = StatusUpdateResult.FatalError
            '  Depending on what is being passed - call the correct 'private' routine
            Select Case dataItem.DataType
                Case DataTypes.PSFDT_NOMINAL
                    '  Nominal
                    r = ValidateData_Nominal(dataItem)
                Case DataTypes.PSFDT_NOMINDEX
                    '  Validate the index item
                    r = ValidateData_NominalIndex(dataItem)
                Case DataTypes.PSFDT_NOMAN
                    '  Analysis code definition
                    r = ValidateData_NominalAnalysisCode(dataItem)
                Case Else
                    'This will generate an error
                    Me.Errors.LogError(1044, dataItem.DataType)
            End Select
            '  Only set to true for a valid pass of the data
            dataItem.Validated = (r = StatusUpdateResult.OK)
            Return r
        Finally
            Me.Errors.EndUse()
        End Try
    End Function
    
    ''' <summary>
    ''' Sums one D_DETAILS column for a nominal's rows with TRANSACTIONTYPE 0 in the active company.
    ''' The column is ACCCURRENCY for a currency balance with an account, NOMCURRENCY for a currency
    ''' balance without one, and VALUE otherwise. The account, year and period narrow the rows only
    ''' when they are filled.
    ''' </summary>
    <AutoComplete()>
    Public Function CalculateBalance(currencyBalance As Boolean, nominalCode As String, accountCode As String, yearCode As String, periodCode As String) As Decimal Implements IPSFBO_Nominals_Base.CalculateBalance
        ' Work out the balance to date for this nominal
        Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            '  Set up the conditions
            psh.NoTableLocks = True
            psh.AddTable("[D_DETAILS]")
            psh.SetLimit(1)
            If currencyBalance Then
                If Not String.IsNullOrWhiteSpace(accountCode) Then
                    psh.AddField("SUM([ACCCURRENCY])")
                Else
                    psh.AddField("SUM([NOMCURRENCY])")
                End If
            Else
                psh.AddField("SUM([VALUE])")
            End If
            psh.AddStatementPredicate("[NOMINAL]=" & psh.AddParameter(nominalCode))
            If Not String.IsNullOrWhiteSpace(accountCode) Then
                psh.AddStatementPredicate("[ACCOUNT]=" & psh.AddParameter(accountCode))
            End If
            If Not String.IsNullOrWhiteSpace(yearCode) Then
                psh.AddStatementPredicate("[YEARCODE]=" & psh.AddParameter(yearCode))
                ' A period is applied only together with a year; a period without a year is
                ' ignored.
                If Not String.IsNullOrWhiteSpace(periodCode) Then
                    psh.AddStatementPredicate("[PERIOD]=" & psh.AddParameter(periodCode))
                End If
            End If
            psh.AddStatementPredicate("[TRANSACTIONTYPE]=" & psh.AddParameter(0))
            psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
            Return MELRETIXBusinessObjectBase.QueryDataItemDecimal(psh, 0)
        End Using
    End Function
    
    <AutoComplete()>
    Public Function CalculateBalance(currencyBalance As Boolean, nominalCode As String, accountCode As String) As Decimal Implements IPSFBO_Nominals_Base.CalculateBalance
        Return CalculateBalance(currencyBalance, nominalCode, accountCode, "", "")
    End Function
    
    <AutoComplete()>
    Public Function CalculateBalance(currencyBalance As Boolean, nominalCode As String) As Decimal Implements IPSFBO_Nominals_Base.CalculateBalance
        Return CalculateBalance(currencyBalance, nominalCode, "", "", "")
    End Function
    
    ''' <summary>
    ''' Looks for any reference to the nominal in four tables, one query at a time and stopping at
    ''' the first hit: D_DETAILS, DD_NOMINALSPLIT, DD_STOCKNOMSPLIT and DS_DETAILS. A blank company
    ''' means the active company. The two split tables count rows whose NOMINAL_DB_ID is either the
    ''' active database id or -1.
    ''' </summary>
    <AutoComplete()>
    Public Function IsNominalInUse(nominalCode As String, companyCode As String) As Boolean Implements IPSFBO_Nominals_Base.IsNominalInUse
        If String.IsNullOrWhiteSpace(companyCode) Then
            companyCode = ContextUtilities.Session.ActiveCompany
        End If
        Using psh = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            '  Set up the conditions
            psh.NoTableLocks = True
            psh.AddTable("[D_DETAILS]")
            psh.SetLimit(1)
            psh.AddField("1")
            psh.AddStatementPredicate("[NOMINAL]=" & psh.AddParameter(nominalCode))
            psh.AddCompanyPredicate(companyCode)
            If MELRETIXBusinessObjectBase.QueryDataItemInteger(psh) = 1 Then
                Return True
            End If
            ' Reset clears the helper so the next query starts from scratch, which is why
            ' NoTableLocks is set again after each reset.
            psh.Reset()
            ' check the split table
            psh.NoTableLocks = True
            psh.AddTable("[DD_NOMINALSPLIT]")
            psh.SetLimit(1)
            psh.AddField("1")
            psh.AddStatementPredicate(String.Format("[NOMINAL]={0} AND [NOMINAL_DB_ID] IN ({1},{2})", psh.AddParameter(nominalCode), psh.AddParameter(ContextUtilities.Session.ActiveDatabaseId), psh.AddParameter(-1)))
            psh.AddCompanyPredicate(companyCode)
            If MELRETIXBusinessObjectBase.QueryDataItemInteger(psh) = 1 Then
                Return True
            End If
            psh.Reset()
            ' check the stock split table
            psh.NoTableLocks = True
            psh.AddTable("[DD_STOCKNOMSPLIT]")
            psh.SetLimit(1)
            psh.AddField("1")
            psh.AddStatementPredicate(String.Format("[NOMINAL]={0} AND [NOMINAL_DB_ID] IN ({1},{2})", psh.AddParameter(nominalCode), psh.AddParameter(ContextUtilities.Session.ActiveDatabaseId), psh.AddParameter(-1)))
            psh.AddCompanyPredicate(companyCode)
            If MELRETIXBusinessObjectBase.QueryDataItemInteger(psh) = 1 Then
                Return True
            End If
            psh.Reset()
            ' check DS_DETAILS
            psh.NoTableLocks = True
            psh.AddTable("[DS_DETAILS]")
            psh.SetLimit(1)
            psh.AddField("1")
            psh.AddStatementPredicate("[NOMINAL]=" & psh.AddParameter(nominalCode))
            psh.AddCompanyPredicate(companyCode)
            Return MELRETIXBusinessObjectBase.QueryDataItemInteger(psh) = 1
        End Using
    End Function
    
    ''' <summary>
    ''' Checks in the active company.
    ''' </summary>
    <AutoComplete()>
    Public Function IsNominalInUse(nominalCode As String) As Boolean Implements IPSFBO_Nominals_Base.IsNominalInUse
        Return IsNominalInUse(nominalCode, "")
    End Function
End Class
