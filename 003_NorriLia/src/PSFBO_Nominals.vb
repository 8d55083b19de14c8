' Writes nominal ledger data to the database inside a transaction: nominals go to M_NOMINAL, their
' index keys to D_NOMKEYS and analysis codes to D_NOMANALYSIS. Callers use the two public
' UpdateData overloads. InternalUpdateData checks access, item state and validation, then
' dispatches on DataType to an UpdateData_* method, which dispatches on State to the matching
' Add_, Update_ or Delete_ method. Adding or updating a nominal then saves the nominal's
' associated index list through UpdateData again, so index rows pass the same checks. Every method
' pairs Errors.BeginUse with Errors.EndUse in a Finally block, and the Internal methods decide
' through CompleteTransaction whether the work is committed.
Imports MELRETIXLicenceClient
Imports MelretixSql
''' <summary>
''' Nomimals Business Object.
''' </summary>
<MELRETIXContext()> _
<Transaction(TransactionOption.Required)> _
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFBO_Nominals : Inherits PSFBO_Nominals_Base : Implements IPSFBO_Nominals

    ''' <summary>
    ''' Numbers of the messages this object logs; the texts are in MelretixErrors.resx.
    ''' </summary>
    Private Const errMELRETIXNominalAlreadyExistsForCompany As Integer = 3700
    Private Const errMELRETIXNominalAnalysisCodeAlreadyExistsForCode As Integer = 3701
    Private Const errMELRETIXNominalAnalysisCodeIsInUse As Integer = 3702
    Private Const errMELRETIXNominalDoesNotExistForCompany As Integer = 3703
    Private Const errMELRETIXNominalIndexAlreadyExistsForNom As Integer = 3704
    Private Const errMELRETIXNominalIndexCannotBeUpdated As Integer = 3705
    Private Const errNominalIsInUseForCompany As Integer = 3706
    Private Const errPbCOInvalidItemState As Integer = 3707
    Private Const errPbCOdoesntYetSupportDataTypeInUpdate As Integer = 3708
    Private Const errUserDoesNotHaveAccessToEntity As Integer = 3709
    Private Const errUserDoesNotHaveAdditionalRightsToChangeTheLedger As Integer = 3710

    ''' <summary>
    ''' ACCESS (lock level 0 to 9) written for a new nominal that has none: 3, the level a new
    ''' nominal of PSFCL_Nominals starts with.
    ''' </summary>
    Private Enum NominalAccess
        MELRETIX_NOMACC_EXTERNAL_ONLY = 3
    End Enum

    ''' <summary>
    ''' ALLOCATION written for a new nominal that has none.
    ''' </summary>
    Private Enum NominalAllocationState
        MELRETIX_NOMALC_NORMAL = 0
    End Enum

    ''' <summary>
    ''' Saves one nominal item by its State and, on success, does the follow-up work that only
    ''' nominals get here: a parameter counter is bumped and the item is dropped from the cache.
    ''' ResetCache runs before any check, so it runs even for an unmodified item.
    ''' </summary>
    Private Function UpdateData_Nominal(ByVal nominalDataItem As IPSFNetDataItem) As StatusUpdateResult
        ResetCache()

        Dim up As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            ' An unmodified item returns OK at once; the Finally block still calls Errors.EndUse.
            ' No counter is bumped and no cache entry is cleared in this case.
            If Not nominalDataItem.Modified Then Return up

            ' A State other than these three matches no case, so up stays OK and the success block
            ' below still runs. InternalUpdateData has already rejected PSFDS_ERROR,
            ' PSFDS_UNAVAILABLE and PSFDS_NOTSET before this point.
            Select Case nominalDataItem.State

                Case DataStates.PSFDS_NEW

                    SetUpdateResult(up, Add_Nominal(nominalDataItem))

                Case DataStates.PSFDS_OK

                    SetUpdateResult(up, Update_Nominal(nominalDataItem))

                Case DataStates.PSFDS_FORDELETION

                    SetUpdateResult(up, Delete_Nominal(nominalDataItem))

            End Select

            ' Only a fully successful save resets the item. Setting State to PSFDS_OK means a new
            ' or deleted item is not handled as new or for deletion again on its next save, and
            ' ResetAll is called after that. On failure the item keeps its State, so a retry runs
            ' the same Add, Update or Delete again.
            If up = StatusUpdateResult.[OK] Then
                nominalDataItem.State = DataStates.PSFDS_OK
                nominalDataItem.ResetAll()
                Using params As IPSFBO_Params = New PSFBO_Params
                    ' The PK_NOMINALUPDATE counter rises by one for each successful add, update or
                    ' delete of a nominal. This includes an update that wrote no M_NOMINAL columns
                    ' because DataChanged was False.
                    params.IncrementNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NOMINALUPDATE)
                End Using
                ' The saved item is cleared from the cache only after the database work and the
                ' counter increment have succeeded.
                ClearItemFromCache(nominalDataItem)
            End If
        Finally
            Errors.EndUse()
        End Try
        Return up
    End Function
    ''' <summary>
    ''' Saves one nominal index item with the same State dispatch and reset as UpdateData_Nominal.
    ''' It does not reset the cache, bump a counter or clear a cache entry. It is reached through
    ''' InternalUpdateData for items of type PSFDT_NOMINDEX, which includes each item of a nominal's
    ''' associated list during a nominal add or update.
    ''' </summary>
    Private Function UpdateData_NominalIndex(ByVal nominalIndexDataItem As IPSFNetDataItem) As StatusUpdateResult


        Dim up As StatusUpdateResult = StatusUpdateResult.[OK]
        Try
            Errors.BeginUse()
            If Not nominalIndexDataItem.Modified Then Return up

            Select Case nominalIndexDataItem.State

                Case DataStates.PSFDS_NEW

                    SetUpdateResult(up, Add_NominalIndex(nominalIndexDataItem))

                Case DataStates.PSFDS_OK

                    SetUpdateResult(up, Update_NominalIndex(nominalIndexDataItem))

                Case DataStates.PSFDS_FORDELETION

                    SetUpdateResult(up, Delete_NominalIndex(nominalIndexDataItem))

            End Select

            If up = StatusUpdateResult.[OK] Then
                nominalIndexDataItem.State = DataStates.PSFDS_OK
                nominalIndexDataItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try
        Return up
    End Function
    ''' <summary>
    ''' Saves one analysis code item with the same State dispatch and success reset as the other
    ''' UpdateData_* methods. It has no cache or counter side effects.
    ''' </summary>
    Private Function UpdateData_NominalAnalysisCode(ByVal nominalAnalysisCodeDataItem As IPSFNetDataItem) As StatusUpdateResult


        Dim up As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            If Not nominalAnalysisCodeDataItem.Modified Then Return up

            Select Case nominalAnalysisCodeDataItem.State

                Case DataStates.PSFDS_NEW

                    SetUpdateResult(up, Add_NominalAnalysisCode(nominalAnalysisCodeDataItem))

                Case DataStates.PSFDS_OK

                    SetUpdateResult(up, Update_NominalAnalysisCode(nominalAnalysisCodeDataItem))

                Case DataStates.PSFDS_FORDELETION

                    SetUpdateResult(up, Delete_NominalAnalysisCode(nominalAnalysisCodeDataItem))

            End Select

            If up = StatusUpdateResult.[OK] Then
                nominalAnalysisCodeDataItem.State = DataStates.PSFDS_OK
                nominalAnalysisCodeDataItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try
        Return up
    End Function

    ''' <summary>
    ''' Inserts a new nominal for the active company and returns FatalError if the code already
    ''' exists. After the insert it raises an Insert event with the new row ID, then saves the
    ''' nominal's associated index list. Fields missing from the item are filled with defaults, for
    ''' example TYPE "T", DETAILSTATUS "O" and PROFILE "Manual".
    ''' </summary>
    Private Function Add_Nominal(ByVal nominalDataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim up As StatusUpdateResult = StatusUpdateResult.[OK]
        Try
            Errors.BeginUse()

            Dim val As String = CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNominal)

            ' NoCheck makes this a pure existence test with no role checks. Any result other
            ' than DoesNotExist means the code already exists for the active company.
            Dim nomIsInUse As IsInUse = CheckNominalAccess(SecurityCheckType.NoCheck, val)
            If nomIsInUse <> IsInUse.DoesNotExist Then
                Errors.LogError(errMELRETIXNominalAlreadyExistsForCompany, val, ContextUtilities.Session.ActiveCompany)
                SetUpdateResult(up, StatusUpdateResult.FatalError)
                Return up
            End If

            ' The comment is saved before the insert is built. The [COMMID] value below is read
            ' from this same ciCommId field afterwards, with 0 when the field has no value.
            SaveCommentData(nominalDataItem, PSFCI_Nominal.FieldIndices.ciCommId)

            Dim nomID As Integer
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                With sqlHelper

                    .AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    .AddTable("[M_NOMINAL]")

                    .AddValue("[NOMINAL]", .AddParameter(val))
                    .AddValue("[COMPANYCODE]", .AddParameter(ContextUtilities.Session.ActiveCompany))
                    .AddValue("[TITLE]", .AddParameter(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciTitle)))
                    .AddValue("[LEDGER]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciLedger)))

                    ' LEDGER_ID is added to the insert only when the item holds 1 or more. For a
                    ' value of 0 or a negative value the column is left out of the INSERT.
                    If CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciLedgerId) >= 1 Then
                        .AddValue("[LEDGER_ID]", .AddParameter(CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciLedgerId)))
                    End If

                    ' The third argument of each DataValueAs* call is the value written when the
                    ' item has none. ALLOCATION falls back to 0 and ACCESS to 3, as defined by the
                    ' two enums above.
                    .AddValue("[TYPE]", .AddParameter(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciType, "T")))
                    .AddValue("[ALLOCATION]", .AddParameter(CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciAllocation, NominalAllocationState.MELRETIX_NOMALC_NORMAL)))
                    .AddValue("[DETAILSTATUS]", .AddParameter(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciDetailStatus, "O")))
                    .AddValue("[EXTERNALALLOC]", .AddParameter(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciExternalAlloc, "N")))
                    .AddValue("[SHOWUSERVALUE]", .AddParameter(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciShowUserValue, "N")))
                    .AddValue("[CURRENCY]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciCurrency)))


                    .AddValue("[ACCESS]", .AddParameter(CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciAccess, NominalAccess.MELRETIX_NOMACC_EXTERNAL_ONLY)))
                    .AddValue("[COMMID]", .AddParameter(CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciCommId, 0)))
                    .AddValue("[INPUTALLOWED]", .AddParameterYN(CUtils.DataValueAsBoolean(nominalDataItem, PSFCI_Nominal.FieldIndices.ciInputAllowed)))

                    .AddValue("[NOMAN1]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn1)))
                    .AddValue("[NOMAN2]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn2)))
                    .AddValue("[NOMAN3]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn3)))
                    .AddValue("[NOMAN4]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn4)))
                    .AddValue("[NOMAN5]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn5)))
                    .AddValue("[NOMAN6]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn6)))
                    .AddValue("[NOMAN7]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn7)))
                    .AddValue("[NOMAN8]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn8)))
                    .AddValue("[NOMAN9]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn9)))
                    .AddValue("[NOMAN10]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn10)))


                    .AddValue("[PROFILE]", .AddParameter(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciProfile, "Manual")))

                    ' With the balance check on, the item's minimum and maximum are written, each
                    ' defaulting to 0. With it off, all three balance columns are written as 0.
                    ' For example, UseBalanceCheck False with MinBalance 100 stores
                    ' MINIMUM_BALANCE 0.
                    If CUtils.DataValueAsBoolean(nominalDataItem, PSFCI_Nominal.FieldIndices.ciUseBalanceCheck) Then
                        .AddValue("[USE_BALANCE_CHECK]", .AddParameter(1))

                        .AddValue("[MINIMUM_BALANCE]", .AddParameter(CUtils.DataValueAsDecimal(nominalDataItem, PSFCI_Nominal.FieldIndices.ciMinBalance, Decimal.Zero)))
                        .AddValue("[MAXIMUM_BALANCE]", .AddParameter(CUtils.DataValueAsDecimal(nominalDataItem, PSFCI_Nominal.FieldIndices.ciMaxBalance, Decimal.Zero)))
                    Else
                        .AddValue("[USE_BALANCE_CHECK]", .AddParameter(0))
                        .AddValue("[MINIMUM_BALANCE]", .AddParameter(0))
                        .AddValue("[MAXIMUM_BALANCE]", .AddParameter(0))
                    End If

                    .AddValue("[ROLE_VIEW]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciRoleView)))
                    .AddValue("[ROLE_MODIFY]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciRoleModify)))
                    .AddValue("[ROLE_ADD_LEDGER]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciRoleAddLedger)))
                    .AddValue("[ROLE_POST]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciRolePost)))

                    ' Integer.MinValue is used as the fallback so that an item with no userfield
                    ' set can be told apart. In that case USERFIELD_SET_ID is left out of the
                    ' insert.
                    If CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciUserfieldSetId, Integer.MinValue) <> Integer.MinValue Then
                        .AddValue("[USERFIELD_SET_ID]", .AddParameter(CUtils.DataValueAsInt(nominalDataItem,
                                                                                       PSFCI_Nominal.FieldIndices.ciUserfieldSetId)))
                    End If

                    ' SelectIdentity makes ExecQuery return the identity of the inserted row. That
                    ' ID is then used for the Insert event below.
                    .SelectIdentity()

                    nomID = ExecQuery(sqlHelper)

                End With
            End Using

            Using misc As IPSFBO_Misc = New PSFBO_Misc
                ' The Insert event is raised only after the row has been written, and it carries
                ' the new row ID.
                misc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Nominal, PSFBO_Misc_Base.MELRETIXEventType.Insert, nomID)
            End Using

            ' The associated index items are saved through the list overload of UpdateData, after
            ' the M_NOMINAL insert. A failure in any index item makes this method's result non-OK,
            ' so UpdateData_Nominal skips its success steps.
            SetUpdateResult(up, UpdateData(nominalDataItem.AssocList(DataTypes.PSFDT_NOMINDEX)))

        Finally
            Errors.EndUse()
        End Try
        Return up
    End Function
    ''' <summary>
    ''' Updates an existing nominal. The row is matched by its ID, and only the columns the item
    ''' reports as changed are written, except COMMID and the three balance columns, which are
    ''' written on every update. The associated index list is always saved afterwards, even when no
    ''' nominal field changed.
    ''' </summary>
    Private Function Update_Nominal(ByVal nominalDataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim up As StatusUpdateResult = StatusUpdateResult.OK


        Try
            Errors.BeginUse()

            Dim val As String = CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNominal)
            Dim ID As Integer = CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciId)

            ' Admins skip this check, and so does everyone when Nominals security is off.
            ' Otherwise the user must hold the original ROLE_MODIFY role. Because the original
            ' value is tested, changing the role on the item in this same save does not decide
            ' whether the save is allowed.
            If Not ContextUtilities.Session.UserIsInAdminGroup AndAlso ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) _
                        AndAlso Not ContextUtilities.Session.UserHasSecurityRole(CUtils.DataOriginalValueAsStr(nominalDataItem, 
                                                                                 PSFCI_Nominal.FieldIndices.ciRoleModify)) Then
                'User does not have access to this role
                Errors.LogError(errUserDoesNotHaveAccessToEntity, "Nominal", val)
                SetUpdateResult(up, StatusUpdateResult.FatalError)
                Return up
            End If

            ' The comment is saved before the DataChanged test, so it is saved even when no
            ' nominal column changes.
            SaveCommentData(nominalDataItem, PSFCI_Nominal.FieldIndices.ciCommId)

            ' Modified got the item this far. DataChanged decides whether M_NOMINAL is touched at
            ' all. When it is False, no UPDATE is issued and no Change event is raised, but the
            ' index list below is still saved.
            If nominalDataItem.DataChanged Then


                Dim nomIsInUse As IsInUse = CheckNominalAccess(SecurityCheckType.NoCheck, val)
                ' Only a DoesNotExist result blocks the update; every other IsInUse value lets it
                ' go ahead. NoCheck keeps this an existence test without role checks.
                If nomIsInUse = IsInUse.DoesNotExist Then
                    Errors.LogError(errMELRETIXNominalDoesNotExistForCompany, val, ContextUtilities.Session.ActiveCompany)
                    SetUpdateResult(up, StatusUpdateResult.FatalError)
                    Return up
                End If


                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    With sqlHelper

                        .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        .AddTable("[M_NOMINAL]")

                        ' COMMID is written on every update, whether or not it changed. This keeps
                        ' the row in step with the comment saved above.
                        .AddValue("[COMMID]", .AddParameter(CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciCommId, 0)))

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciTitle) Then
                            .AddValue("[TITLE]", .AddParameter(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciTitle)))
                        End If

                        ' The balance columns follow the same rule as on insert and are written
                        ' whether or not they changed. Turning the check off therefore always
                        ' zeroes MINIMUM_BALANCE and MAXIMUM_BALANCE on this row.
                        If CUtils.DataValueAsBoolean(nominalDataItem, PSFCI_Nominal.FieldIndices.ciUseBalanceCheck) Then
                            .AddValue("[USE_BALANCE_CHECK]", .AddParameter(1))

                            .AddValue("[MINIMUM_BALANCE]", .AddParameter(CUtils.DataValueAsDecimal(nominalDataItem, PSFCI_Nominal.FieldIndices.ciMinBalance, Decimal.Zero)))
                            .AddValue("[MAXIMUM_BALANCE]", .AddParameter(CUtils.DataValueAsDecimal(nominalDataItem, PSFCI_Nominal.FieldIndices.ciMaxBalance, Decimal.Zero)))
                        Else
                            .AddValue("[USE_BALANCE_CHECK]", .AddParameter(0))
                            .AddValue("[MINIMUM_BALANCE]", .AddParameter(0))
                            .AddValue("[MAXIMUM_BALANCE]", .AddParameter(0))
                        End If

                        ' A ledger change needs a second gate beyond ROLE_MODIFY: the user must
                        ' hold the original ROLE_ADD_LEDGER role, again unless they are an admin
                        ' or Nominals security is off. LEDGER and LEDGER_ID are always written
                        ' together.
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciLedger) Then

                            'User may not change the ledger of a nominal unless they have rights to add ledgers
                            Dim ledgerString As String = CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciLedger)
                            If Not ContextUtilities.Session.UserIsInAdminGroup AndAlso ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) _
                                    AndAlso Not ContextUtilities.Session.UserHasSecurityRole(CUtils.DataOriginalValueAsStr(nominalDataItem, 
                                                                                            PSFCI_Nominal.FieldIndices.ciRoleAddLedger)) Then
                                Errors.LogError(errUserDoesNotHaveAdditionalRightsToChangeTheLedger, val)
                                SetUpdateResult(up, StatusUpdateResult.FatalError)
                                ' This return happens before ExecQuery, so none of the columns
                                ' gathered so far is written. The comment saved above has already
                                ' been saved.
                                Return up
                            End If

                            .AddValue("[LEDGER]", .AddParameterN(ledgerString))
                            .AddValue("[LEDGER_ID]", .AddParameterN(CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciLedgerId)))

                        End If

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciDetailStatus) Then
                            .AddValue("DETAILSTATUS", .AddParameter(CUtils.DataValueAsStr(nominalDataItem,
                                                                                          PSFCI_Nominal.FieldIndices.ciDetailStatus, "O")))
                        End If

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciExternalAlloc) Then
                            .AddValue("EXTERNALALLOC", .AddParameter(CUtils.DataValueAsStr(nominalDataItem,
                                                                                           PSFCI_Nominal.FieldIndices.ciExternalAlloc, 
                                                                                           "N")))
                        End If

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciShowUserValue) Then
                            .AddValue("SHOWUSERVALUE", .AddParameter(CUtils.DataValueAsStr(nominalDataItem,
                                                                                           PSFCI_Nominal.FieldIndices.ciShowUserValue, 
                                                                                           "N")))
                        End If

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciCurrency) Then
                            .AddValue("CURRENCY", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciCurrency)))
                        End If


                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciAccess) Then
                            .AddValue("ACCESS", .AddParameter(CUtils.DataValueAsInt(nominalDataItem,
                                                                                          PSFCI_Nominal.FieldIndices.ciAccess,
                                                                                          NominalAccess.MELRETIX_NOMACC_EXTERNAL_ONLY)))
                        End If
                        'INPUTALLOWED

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciInputAllowed) Then
                            .AddValue("INPUTALLOWED", .AddParameterYN(CUtils.DataValueAsBoolean(nominalDataItem,
                                                                                                PSFCI_Nominal.FieldIndices.ciInputAllowed)))
                        End If


                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn1) Then
                            .AddValue("NOMAN1", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn1)))
                        End If
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn2) Then
                            .AddValue("NOMAN2", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn2)))
                        End If
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn3) Then
                            .AddValue("NOMAN3", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn3)))
                        End If
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn4) Then
                            .AddValue("NOMAN4", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn4)))
                        End If
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn5) Then
                            .AddValue("NOMAN5", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn5)))
                        End If
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn6) Then
                            .AddValue("NOMAN6", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn6)))
                        End If
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn7) Then
                            .AddValue("NOMAN7", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn7)))
                        End If
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn8) Then
                            .AddValue("NOMAN8", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn8)))
                        End If
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn9) Then
                            .AddValue("NOMAN9", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn9)))
                        End If
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciNomAn10) Then
                            .AddValue("NOMAN10", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNomAn10)))
                        End If

                        'Profile
                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciProfile) Then
                            .AddValue("PROFILE", .AddParameter(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciProfile, 
                                                                                     "Manual")))
                        End If

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciRoleView) Then
                            .AddValue("[ROLE_VIEW]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciRoleView)))
                        End If

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciRoleModify) Then
                            .AddValue("[ROLE_MODIFY]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciRoleModify)))
                        End If

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciRoleAddLedger) Then
                            .AddValue("[ROLE_ADD_LEDGER]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciRoleAddLedger)))
                        End If

                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciRolePost) Then
                            .AddValue("[ROLE_POST]", .AddParameterN(CUtils.DataValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciRolePost)))
                        End If


                        If nominalDataItem.ValueHasChanged(PSFCI_Nominal.FieldIndices.ciUserfieldSetId) Then
                            .AddValue("[USERFIELD_SET_ID]", .AddParameterN(CUtils.DataValueAsInt(nominalDataItem,
                                                                                            PSFCI_Nominal.FieldIndices.ciUserfieldSetId, 
                                                                                            Integer.MinValue)))
                        End If

                        ' The row is matched by the item's ID, not by nominal code and company.
                        ' The existence check above used the code, so the two must refer to the
                        ' same row.
                        .AddStatementPredicate("[ID]=" & .AddParameter(ID))

                        ExecQuery(sqlHelper)

                    End With
                End Using
                Using misc As IPSFBO_Misc = New PSFBO_Misc
                    ' The Change event is raised only on the path where the UPDATE ran, and it
                    ' carries the same ID that was used in the predicate.
                    misc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Nominal, PSFBO_Misc_Base.MELRETIXEventType.Change, ID)
                End Using

            End If

            ' The index list is saved on both paths. Its result is the method's result, since an
            ' earlier failure would already have returned.
            SetUpdateResult(up, UpdateData(nominalDataItem.AssocList(DataTypes.PSFDT_NOMINDEX)))
            Return up

        Finally
            Errors.EndUse()
        End Try

    End Function
    ''' <summary>
    ''' Deletes a nominal after the same ROLE_MODIFY gate used for updates and a check that the
    ''' nominal is not in use. Its comment, its D_NOMKEYS rows and the M_NOMINAL row are removed in
    ''' one batch, and a Delete event is then raised. The associated index list of the item is not
    ''' saved here.
    ''' </summary>
    Private Function Delete_Nominal(ByVal nominalDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim up As StatusUpdateResult = StatusUpdateResult.[OK]
        Try
            Errors.BeginUse()

            ' The nominal code and company come from the original values, so the rows deleted and
            ' the in-use test refer to what is stored. Edits to these fields on the item do not
            ' change what is deleted. The ID comes from the current value.
            Dim nomVal As String = CUtils.DataOriginalValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciNominal)
            Dim companyVal As String = CUtils.DataOriginalValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciCompany)
            Dim ID As Integer = CUtils.DataValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciId)

            ' This is the same admin, security-flag and original-ROLE_MODIFY test as in
            ' Update_Nominal.
            If Not ContextUtilities.Session.UserIsInAdminGroup AndAlso ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) _
                AndAlso Not ContextUtilities.Session.UserHasSecurityRole(CUtils.DataOriginalValueAsStr(nominalDataItem, PSFCI_Nominal.FieldIndices.ciRoleModify)) Then
                'User does not have access to this role
                Errors.LogError(1056, "Nominal", nomVal)
                SetUpdateResult(up, StatusUpdateResult.FatalError)
                Return up
            End If

            ' A nominal reported as in use for its original company is not deleted, and nothing is
            ' written.
            If IsNominalInUse(nomVal, companyVal) Then
                Errors.LogError(errNominalIsInUseForCompany, nomVal, companyVal)
                SetUpdateResult(up, StatusUpdateResult.FatalError)
                Return up
            End If

            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                With sqlHelper

                    ' ZapCommentSql, the key delete and the nominal delete are added to one
                    ' helper, so ExecQuery below runs them together. The key rows for this nominal
                    ' code and company are queued ahead of the nominal row itself.
                    ZapCommentSql(sqlHelper, CUtils.DataOriginalValueAsInt(nominalDataItem, PSFCI_Nominal.FieldIndices.ciCommId))

                    .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    .AddTable("[D_NOMKEYS]")
                    .AddStatementPredicate("[NOMINAL]=" & .AddParameter(nomVal))
                    .AddCompanyPredicate(companyVal)


                    'Now delete the nominal
                    .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    .AddTable("[M_NOMINAL]")
                    .AddStatementPredicate("[ID]=" & .AddParameter(ID))

                    ' This single call executes every statement queued above.
                    ExecQuery(sqlHelper)

                End With
            End Using
            Using misc As IPSFBO_Misc = New PSFBO_Misc
                ' The Delete event uses the ID of the row just removed and is raised only after
                ' ExecQuery has returned.
                misc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Nominal, PSFBO_Misc_Base.MELRETIXEventType.Delete, ID)
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return up
    End Function

    ''' <summary>
    ''' Inserts one index key, made of a nominal, a key name and a key value, for the active
    ''' company. It refuses an exact duplicate of that combination. No identity is read back.
    ''' </summary>
    Private Function Add_NominalIndex(ByVal nominalIndexDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim up As StatusUpdateResult = StatusUpdateResult.[OK]
        Try
            Errors.BeginUse()

            Dim nominalVal As String = CUtils.DataValueAsStr(nominalIndexDataItem, PSFCI_NominalIndex.FieldIndices.ciNominal)
            Dim keyNameVal As String = CUtils.DataValueAsStr(nominalIndexDataItem, PSFCI_NominalIndex.FieldIndices.ciName)
            Dim keyValueVal As String = CUtils.DataValueAsStr(nominalIndexDataItem, PSFCI_NominalIndex.FieldIndices.ciValue)

            ' The duplicate test covers all three values together. The same name with a different
            ' value counts as a new key; any result other than DoesNotExist is treated as a
            ' duplicate.
            Dim nomIndIsInUse As IsInUse = CheckNominalIndex(nominalVal, keyNameVal, keyValueVal)
            If nomIndIsInUse <> IsInUse.DoesNotExist Then
                Errors.LogError(errMELRETIXNominalIndexAlreadyExistsForNom, nominalVal, keyNameVal, keyValueVal)
                SetUpdateResult(up, StatusUpdateResult.FatalError)
                Return up
            End If


            ' start the create
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                With sqlHelper
                    .AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    .AddTable("[D_NOMKEYS]")

                    .AddValue("[NOMINAL]", .AddParameter(nominalVal))
                    .AddValue("[KEYNAME]", .AddParameter(keyNameVal))
                    .AddValue("[KEYVALUE]", .AddParameter(keyValueVal))
                    ' The company always comes from the session's active company, not from the
                    ' item.
                    .AddValue("[COMPANYCODE]", .AddParameter(ContextUtilities.Session.ActiveCompany))

                    ExecQuery(sqlHelper)

                End With
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return up
    End Function
    ''' <summary>
    ''' Index keys cannot be edited. A change in the item's data is rejected with FatalError, while
    ''' an item that is Modified but has no DataChanged returns OK without writing anything.
    ''' </summary>
    Private Function Update_NominalIndex(ByVal nominalIndexDataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim up As StatusUpdateResult = StatusUpdateResult.[OK]
        Try
            Errors.BeginUse()
            If nominalIndexDataItem.DataChanged Then
                'We dont allow change of the indexes. If they do the have to delete the index and add a different one
                Errors.LogError(errMELRETIXNominalIndexCannotBeUpdated)
                SetUpdateResult(up, StatusUpdateResult.FatalError)
            End If
        Finally
            Errors.EndUse()
        End Try
        Return up

    End Function
    ''' <summary>
    ''' Deleting an index key is refused in every case: the cannot-be-updated message is logged and
    ''' FatalError is returned. Nothing is removed from D_NOMKEYS here, and UpdateData_NominalIndex
    ''' leaves the item in its deletion state.
    ''' </summary>
    Private Function Delete_NominalIndex(ByVal nominalIndexDataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim up As StatusUpdateResult = StatusUpdateResult.[OK]
        Try
            Errors.BeginUse()
            Errors.LogError(errMELRETIXNominalIndexCannotBeUpdated)
            SetUpdateResult(up, StatusUpdateResult.FatalError)
        Finally
            Errors.EndUse()
        End Try
        Return up

    End Function

    ''' <summary>
    ''' Inserts an analysis code for the active company after making sure the code does not already
    ''' exist. The new identity is stored back on the item, and missing fields take their defaults:
    ''' 0 for POSFROM, POSTO and NAVIGATE, and "N" for PROTECTED and REQUIRED.
    ''' </summary>
    Private Function Add_NominalAnalysisCode(ByVal nominalAnalysisCodeDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim up As StatusUpdateResult = StatusUpdateResult.[OK]
        Try
            Errors.BeginUse()

            Dim anCode As Integer = CUtils.DataValueAsInt(nominalAnalysisCodeDataItem, PSFCI_NominalAnalysis.FieldIndices.ciCode)

            ' Any result other than DoesNotExist counts as a duplicate for this code, and nothing
            ' is inserted.
            Dim anCodeIsInUse As IsInUse = CheckNominalAnalysisCode(anCode)
            If anCodeIsInUse <> IsInUse.DoesNotExist Then
                Errors.LogError(errMELRETIXNominalAnalysisCodeAlreadyExistsForCode, anCode)
                SetUpdateResult(up, StatusUpdateResult.FatalError)
                Return up
            End If


            ' start the create
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                With sqlHelper

                    .AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    .AddTable("[D_NOMANALYSIS]")

                    .AddValue("[ANALYSISCODE]", .AddParameter(anCode))
                    .AddValue("[COMPANYCODE]", .AddParameter(ContextUtilities.Session.ActiveCompany))
                    .AddValue("[TITLE]", .AddParameterN(CUtils.DataValueAsStr(nominalAnalysisCodeDataItem, PSFCI_NominalAnalysis.FieldIndices.ciTitle)))
                    ' A missing position falls back to 0, so an item with neither position set
                    ' stores POSFROM 0 and POSTO 0.
                    .AddValue("[POSFROM]", .AddParameter(CUtils.DataValueAsInt(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciPosFrom, 0)))
                    .AddValue("[POSTO]", .AddParameter(CUtils.DataValueAsInt(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciPosTo, 0)))

                    .AddValue("[NAVIGATE]", .AddParameter(CUtils.DataValueAsInt(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciNavigate, 
                                                                               0)))

                    .AddValue("[PROTECTED]", .AddParameter(CUtils.DataValueAsStr(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciProtected, 
                                                                               "N")))
                    .AddValue("[REQUIRED]", .AddParameter(CUtils.DataValueAsStr(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciRequired, 
                                                                               "N")))

                    .AddValue("[KEYLIST]", .AddParameterN(CUtils.DataValueAsStr(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciKeyList)), True)

                    .SelectIdentity()

                    Dim nomID As Integer = ExecQuery(sqlHelper)

                    ' The new identity is written back to the item so that later updates and
                    ' deletes, which match on MELRETIX_NOMANC_ID, find this row.
                    nominalAnalysisCodeDataItem.ISV(PSFCI_NominalAnalysis.FieldIndices.ciId, nomID)
                End With
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return up
    End Function

    ''' <summary>
    ''' Rewrites an analysis code row, matched by the item's ID, whenever its data has changed.
    ''' Every listed column is written, not only the changed ones, and ANALYSISCODE is not among
    ''' them, so the code value itself stays as stored. The method returns OK whenever no exception
    ''' leaves it.
    ''' </summary>
    Private Function Update_NominalAnalysisCode(ByVal nominalAnalysisCodeDataItem As IPSFNetDataItem) As StatusUpdateResult
        Try
            Errors.BeginUse()
            If nominalAnalysisCodeDataItem.DataChanged Then

                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    With sqlHelper

                        .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        .AddTable("[D_NOMANALYSIS]")
                        ' The ID used here is the one Add_NominalAnalysisCode wrote back with ISV
                        ' when the row was inserted.
                        .AddStatementPredicate("[ID]=" & .AddParameter(CUtils.DataValueAsInt(nominalAnalysisCodeDataItem, PSFCI_NominalAnalysis.FieldIndices.ciId)))


                        ' Missing values are written as their defaults, so a cleared POSFROM on
                        ' the item becomes 0 in the row.
                        .AddValue("[TITLE]", .AddParameter(CUtils.DataValueAsStr(nominalAnalysisCodeDataItem, PSFCI_NominalAnalysis.FieldIndices.ciTitle)))
                        .AddValue("[POSFROM]", .AddParameter(CUtils.DataValueAsInt(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciPosFrom, 0)))
                        .AddValue("[POSTO]", .AddParameter(CUtils.DataValueAsInt(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciPosTo, 0)))

                        .AddValue("[NAVIGATE]", .AddParameter(CUtils.DataValueAsInt(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciNavigate, 0)))

                        .AddValue("[PROTECTED]", .AddParameter(CUtils.DataValueAsStr(nominalAnalysisCodeDataItem,
                                                                               PSFCI_NominalAnalysis.FieldIndices.ciProtected, "N")))
                        .AddValue("[REQUIRED]", .AddParameter(CUtils.DataValueAsStr(nominalAnalysisCodeDataItem,
                               PSFCI_NominalAnalysis.FieldIndices.ciRequired, "N")))

                        .AddValue("[KEYLIST]", .AddParameterN(CUtils.DataValueAsStr(nominalAnalysisCodeDataItem, PSFCI_NominalAnalysis.FieldIndices.ciKeyList)))


                        ExecQuery(sqlHelper)

                    End With
                End Using
            End If
        Finally
            Errors.EndUse()
        End Try

        ' This OK is returned on both paths, after an UPDATE and when DataChanged is False.
        Return StatusUpdateResult.[OK]
    End Function
    ''' <summary>
    ''' Deletes an analysis code row by ID unless the code is found to be definitely in use.
    ''' </summary>
    Private Function Delete_NominalAnalysisCode(ByVal nominalAnalysisCodeDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim up As StatusUpdateResult = StatusUpdateResult.[OK]
        Try
            Errors.BeginUse()

            Dim anCode As Integer = CUtils.DataValueAsInt(nominalAnalysisCodeDataItem, PSFCI_NominalAnalysis.FieldIndices.ciCode)

            Dim anCodeIsInUse As IsInUse = CheckNominalAnalysisCode(anCode)
            ' Only DefinitelyInUse blocks the delete, whereas Add_NominalAnalysisCode treats any
            ' result other than DoesNotExist as a conflict. Any other result, including
            ' DoesNotExist, lets the delete go ahead.
            If anCodeIsInUse = IsInUse.DefinitelyInUse Then
                Errors.LogError(errMELRETIXNominalAnalysisCodeIsInUse, anCode)
                SetUpdateResult(up, StatusUpdateResult.FatalError)
                Return up
            End If

            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                With sqlHelper

                    .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    .AddTable("[D_NOMANALYSIS]")
                    ' The row is matched by ID, while the in-use test above used the code value,
                    ' so both must belong to the same row.
                    .AddStatementPredicate("[ID]=" & .AddParameter(CUtils.DataValueAsInt(nominalAnalysisCodeDataItem, PSFCI_NominalAnalysis.FieldIndices.ciId)))

                    ExecQuery(sqlHelper)

                End With
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return up
    End Function

    ''' <summary>
    ''' Saves the items of the given list
    ''' </summary>
    ''' <param name="dataList">Items to save</param>
    ''' <returns>Status of update</returns>
    <AutoComplete()> _
    Public Overloads Function UpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Nominals.UpdateData
        ' AutoComplete marks this call for automatic completion of the surrounding transaction;
        ' all the work is done by InternalUpdateData.
        Return InternalUpdateData(dataList)
    End Function
    ''' <summary>
    ''' Saves the items of the given list
    ''' </summary>
    ''' <param name="dataList">Items to save</param>
    ''' <returns>Status of update</returns>
    Protected Overloads Overrides Function InternalUpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
        ' Saves a list as a single unit. It checks access, validates the whole list first, then
        ' saves the items in order and stops at the first non-OK result. CompleteTransaction in
        ' the Finally block receives True only if nothing failed. For example, with three items
        ' where the second fails, the third is never tried and the second item's result is
        ' returned.
        Dim doCommit As Boolean = True
        Dim statRes As StatusUpdateResult
        Dim returnValue As StatusUpdateResult

        Errors.BeginUse()
        Try
            ' A failed access check returns FatalError with doCommit False, before the list is
            ' even checked for Nothing.
            If Not CheckUpdateAccess("PSFBO_Nominals.UpdateData(List)") Then
                doCommit = False
                Return StatusUpdateResult.FatalError
            End If

            ' A missing list is logged and rejected, and the transaction is completed without
            ' commit.
            If dataList Is Nothing Then
                Errors.LogError(1041)
                doCommit = False
                Return StatusUpdateResult.FatalError
            End If

            ' An empty list returns OK with doCommit still True, so the Finally block completes
            ' the transaction with commit.
            If dataList.Count = 0 Then Return StatusUpdateResult.[OK]

            ' The whole list is validated before any item is written. A validation failure skips
            ' the loop, and the validation result becomes the return value.
            statRes = MyBase.ValidateData(dataList)
            If statRes <> StatusUpdateResult.[OK] Then
                doCommit = False
            End If

            If doCommit Then
                For ii As Integer = 0 To dataList.Count - 1
                    ' Each item goes through the public single-item overload, so
                    ' InternalUpdateData(item), with its own checks and its own
                    ' CompleteTransaction call, runs for every item before this method's call in
                    ' Finally.
                    statRes = UpdateData(dataList.Item(ii))
                    If statRes <> StatusUpdateResult.[OK] Then
                        doCommit = False
                        Exit For
                    End If
                Next
            End If
            returnValue = statRes
        Finally
            Errors.EndUse()
            ' CompleteTransaction runs after Errors.EndUse on every exit path, including the early
            ' returns above.
            CompleteTransaction(doCommit)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Saves the given item
    ''' </summary>
    ''' <param name="dataItem">Item to save</param>
    ''' <returns>Status of update</returns>
    <AutoComplete()> _
    Public Overloads Function UpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Nominals.UpdateData
        ' This is a thin AutoComplete entry point that hands the item straight to
        ' InternalUpdateData.
        Return InternalUpdateData(dataItem)
    End Function

    ''' <summary>
    ''' Saves one item. The guards run in order: Nothing, no session, an unusable State,
    ''' CheckObjectUpdateableState, unmodified, access, then validation. Only after all of them does
    ''' it dispatch on DataType. An unmodified item returns OK and commits without any access or
    ''' validation check.
    ''' </summary>
    <AutoComplete()> _
    Protected Overloads Overrides Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim doCommit As Boolean = True
        Dim returnValue As StatusUpdateResult = StatusUpdateResult.FatalError

        Try
            Errors.BeginUse()

            ' A Nothing item returns FatalError. returnValue is still FatalError at this point, so
            ' the Finally block completes the transaction without commit.
            If dataItem Is Nothing Then
                Errors.LogError(1043)
                Return StatusUpdateResult.FatalError
            End If
            ' A missing session is reported by throwing MelretixNullSessionStateException, not by
            ' a return value. doCommit is set to False first, so the Finally block does not
            ' commit.
            If Not dataItem.HasSession Then
                doCommit = False
                Throw New MelretixNullSessionStateException(TypeName(dataItem))
            End If
            ' An item whose State is error, unavailable or not set is rejected before any further
            ' check, with its DataType and State in the logged message.
            If dataItem.State = DataStates.PSFDS_ERROR OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
                Errors.LogError(errPbCOInvalidItemState, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            End If

            ' CheckObjectUpdateableState is called for every item that reaches this point, and it
            ' runs before the Modified test.
            CheckObjectUpdateableState(dataItem)

            ' Because returnValue is set to OK here, the Finally block commits even though nothing
            ' was written.
            If Not dataItem.Modified Then
                returnValue = StatusUpdateResult.[OK]
                Return returnValue
            End If

            ' The access check runs only for modified items, so an unmodified item never reaches
            ' it.
            If Not CheckUpdateAccess("PSFBO_Budgets.UpdateData(Item)") Then
                Return StatusUpdateResult.FatalError
            End If

            ' validate data
            returnValue = ValidateData(dataItem)
            ' A failed validation leaves its result in returnValue and skips the dispatch below.
            If returnValue <> StatusUpdateResult.[OK] Then
                doCommit = False
            End If

            If doCommit Then
                returnValue = StatusUpdateResult.[OK]
                ' Each supported DataType goes to its UpdateData_* method. Any other type is
                ' logged and returns FatalError, which also stops the list overload at that item.
                Select Case dataItem.DataType
                    Case DataTypes.PSFDT_NOMINAL
                        returnValue = UpdateData_Nominal(dataItem)
                    Case DataTypes.PSFDT_NOMINDEX
                        returnValue = UpdateData_NominalIndex(dataItem)
                    Case DataTypes.PSFDT_NOMAN
                        returnValue = UpdateData_NominalAnalysisCode(dataItem)
                    Case Else
                        Errors.LogError(errPbCOdoesntYetSupportDataTypeInUpdate, dataItem.DataType)
                        returnValue = StatusUpdateResult.FatalError
                End Select
            End If

        Finally
            Errors.EndUse()
            ' Commit only when doCommit is still True and returnValue ended as OK. returnValue
            ' starts at FatalError and is first set by validation, so every return before that
            ' point passes False here, except the OK return for an unmodified item.
            CompleteTransaction(doCommit AndAlso returnValue = StatusUpdateResult.[OK])
        End Try

        Return returnValue
    End Function
    
End Class
