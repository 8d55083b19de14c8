Option Explicit On
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports System.Xml

<ComVisible(False)>
<Transaction(TransactionOption.NotSupported)>
<MELRETIXContext()> Public Class PSFBO_Misc_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Misc_Base

    ''' <summary>
    ''' Set name that marks the accounting global userfield set. UserfieldIsInSet maps it to code 2,
    ''' the parameterless UserfieldSet overload loads it, and entry validation compares against it
    ''' ignoring case.
    ''' </summary>
    Public Const GlobalUserfieldSetName As String = "PSFGLOBAL"
    ''' <summary>
    ''' Set name that marks the purchasing global userfield set. UserfieldIsInSet maps it to code 3
    ''' and IsAnyGlobalUserfieldSet accepts it alongside the accounting global name.
    ''' </summary>
    Public Const GlobalUserfieldSetNamePurchasing As String = "PSFGLOBAL_DP"
    Public Const BudgetDetailAnalysisFieldName As String = "MELRETIX_BUDGET"

    ''' <summary>
    ''' Members are powers of two so memberships can be combined. For example, a field found in a
    ''' regular set and in the purchasing global set is RegularSet Or PurchasingGlobalSet = 5. Test
    ''' a single kind with And against None, as ValidateData_UserFieldSetEntry does.
    ''' </summary>
    <Flags()>
    Public Enum UserfieldSetMembership
        None = 0
        RegularSet = 1
        AccountingGlobalSet = 2
        PurchasingGlobalSet = 4
    End Enum

    ''' <summary>
    ''' The numeric values do not follow unit size: Minutes is 5, after Months at 4. Never compare
    ''' these values to order intervals by length.
    ''' </summary>
    Public Enum ScheduledTaskRepeat
        Hours = 1
        Days = 2
        Weeks = 3
        Months = 4
        Minutes = 5
    End Enum

    Public Enum MELRETIXEventType
        None = 0
        Insert = 1
        Change = 2
        Delete = 3
    End Enum

    ''' <summary>
    ''' The values from 1000 up (AccrualRebuild, CommitmentRebuild, FileSystem) sit apart from the
    ''' run of 1 to 12 that names document, detail, account and task records.
    ''' </summary>
    Public Enum MELRETIXEventObjectType
        None = 0
        AccountingDocument = 1
        AccountingDetail = 2
        SalesDocument = 3
        SalesDetail = 4
        PurchasingDocument = 5
        PurchasingDetail = 6
        Account = 7
        Nominal = 8
        Ledger = 9
        ScheduledTask = 10
        AccountingHoldDocument = 11
        AccountingHoldDetail = 12
        AccrualRebuild = 1000
        CommitmentRebuild = 1001
        FileSystem = 1002
    End Enum

    ''' <summary>
    ''' The override does nothing; this class keeps no fields of its own to release.
    ''' </summary>
    Protected Overrides Sub Cleanup()
    End Sub

    ''' <summary>
    ''' Only the five listed plain types count as simple; every other UFTypes value returns True.
    ''' That includes keylist and the ledger code types, and any value added to UFTypes later.
    ''' ValidateData_UserFieldDef relies on this split to decide which type changes are refused.
    ''' </summary>
    Protected Shared Function IsComplexType(ByVal userfieldType As UFTypes) As Boolean
        Select Case userfieldType
            Case UFTypes.PSFUFT_YN, UFTypes.PSFUFT_DATE, UFTypes.PSFUFT_DEC, UFTypes.PSFUFT_INT, UFTypes.PSFUFT_TEXT
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Returns OK without any checks when the item is Nothing or marked for deletion. Otherwise it
    ''' checks and normalises columns 1 to 3 in place. Failures are logged to Errors and folded into
    ''' the result through SetUpdateResult, so one failed check does not stop the later defaults
    ''' from being applied.
    ''' </summary>
    Protected Function ValidateData_Task(ByVal taskDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            ' Every BeginUse in this class is paired with EndUse in a Finally block, so Exit Try
            ' and exceptions still close the error scope.
            Errors.BeginUse()
            If (taskDataItem Is Nothing) OrElse (taskDataItem.State = DataStates.PSFDS_FORDELETION) Then
                Exit Try
            End If

            ' Column 1 holds the owning user id. It must name a user known on the current
            ' session's server, otherwise error 1023 is logged with the id.
            Dim userId As String = CUtils.DataValueAsStr(taskDataItem, 1)
            If Not MELRETIXNetSystem.UserExists(ContextUtilities.Session.ServerName, userId, False) Then
                Errors.LogError(1023, userId)
                SetUpdateResult(result, StatusUpdateResult.FatalError)
            End If

            ' The date is read through CUtils.DataValueAsDate and written back into column 2. The
            ' item then holds the converted value rather than whatever was first assigned.
            Dim taskDate As Date = CUtils.DataValueAsDate(taskDataItem, 2, True)
            taskDataItem.SetValue(2, taskDate)
            ' A blank or whitespace-only column 3 is given the default text "A Task", so it is
            ' never left empty after validation.
            If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(taskDataItem, 3)) Then
                taskDataItem.SetValue(3, "A Task")
            End If
        Catch ex As MelretixDataAccessLayerException
            CUtils.TraceException(ex)
            Errors.LogException(ex)
            result = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            result = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Column 1 is the title and column 2 the field type (TEXT when unset). Column 3 is the keylist
    ''' id and column 5 the ledger id. Each optional column is either checked or reset, depending on
    ''' the type.
    ''' </summary>
    Protected Function ValidateData_UserFieldDef(ByVal userfieldDefinitionDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            If (userfieldDefinitionDataItem Is Nothing) OrElse (userfieldDefinitionDataItem.State = DataStates.PSFDS_FORDELETION) Then
                Exit Try
            End If

            Dim title As String = CUtils.DataValueAsStr(userfieldDefinitionDataItem, 1)
            If String.IsNullOrWhiteSpace(title) Then
                Errors.LogError(1048) '§1048|A user defined field requires a title.
                SetUpdateResult(result, StatusUpdateResult.FatalError)
            End If

            Dim type As UFTypes = CType(CUtils.DataValueAsInt(userfieldDefinitionDataItem, 2, UFTypes.PSFUFT_TEXT), UFTypes)
            ' Type change rules apply only to items already stored (state PSFDS_OK) whose column 2
            ' changed. New items may take any type.
            If (userfieldDefinitionDataItem.State = DataStates.PSFDS_OK) AndAlso userfieldDefinitionDataItem.ValueHasChanged(2) Then
                ' if changing from normal field to keylist/account/nominal then fail
                Dim originalType As UFTypes = CType(CUtils.DataOriginalValueAsInt(userfieldDefinitionDataItem, 2, UFTypes.PSFUFT_TEXT), UFTypes)
                ' The two checks cannot both fire, because one needs a complex original and the
                ' other a simple original. Tracing some changes: KEY to TEXT passes both. DATE to
                ' INT passes because DATE is simple and INT is simple. KEY to
                ' ACCOUNT_CODE_FROM_LEDGER fails the first check. TEXT to KEY fails the second.
                If (type <> UFTypes.PSFUFT_TEXT) AndAlso IsComplexType(originalType) Then
                    Errors.LogError(1070, originalType, type) '§1070|The type of a user defined field may not be changed from '§Na§' to '§Nb§'.
                    SetUpdateResult(result, StatusUpdateResult.FatalError)
                End If
                If Not IsComplexType(originalType) AndAlso IsComplexType(type) Then
                    Errors.LogError(1070, originalType, type) '§1070|The type of a user defined field may not be changed from '§Na§' to '§Nb§'.
                    SetUpdateResult(result, StatusUpdateResult.FatalError)
                End If
            End If

            ' A keylist field needs a keylist id in column 3. CheckKeylist returning 0 is treated
            ' as "no such keylist" (2609), and a blank id logs 1068.
            If type = UFTypes.PSFUFT_KEY Then
                Dim keylistId As String = CUtils.DataValueAsStr(userfieldDefinitionDataItem, 3)
                If Not String.IsNullOrWhiteSpace(keylistId) Then
                    ' The keylist business object is created only for this check and disposed by
                    ' the Using block.
                    Using pBK As IPSFBO_Keylists_Base = New PSFBO_Keylists_Base
                        If pBK.CheckKeylist(keylistId) = 0 Then
                            Errors.LogError(2609, keylistId)
                            '§2609|A keylist called '§Na§' does not exist in the database.
                            SetUpdateResult(result, StatusUpdateResult.FatalError)
                        End If
                    End Using
                Else
                    Errors.LogError(1068, "keylist") '§1068|A '§Na§' is needed but has not been specified.
                    SetUpdateResult(result, StatusUpdateResult.FatalError)
                End If
            Else
                ' Any non-keylist type has column 3 reset to empty. A keylist id therefore does
                ' not linger after a type change.
                userfieldDefinitionDataItem.ISV(3, String.Empty)
            End If

            ' Both ledger-based code types need a ledger id in column 5. Integer.MinValue doubles
            ' as the read default and the "not specified" marker, so a missing value logs 1068.
            If (type = UFTypes.PSFUFT_ACCOUNT_CODE_FROM_LEDGER) OrElse (type = UFTypes.PSFUFT_NOMINAL_CODE_FROM_LEDGER) Then
                Dim ledgerId As Integer = CUtils.DataValueAsInt(userfieldDefinitionDataItem, 5, Integer.MinValue)
                If ledgerId <> Integer.MinValue Then
                    Using pBK As IPSFBO_Ledgers_Base = New PSFBO_Ledgers_Base
                        ' CheckLedger returning 0 means the ledger was not found. Error 1069 is
                        ' logged with the id and the column name LEDGER_ID.
                        If pBK.CheckLedger(ledgerId) = 0 Then
                            Errors.LogError(1069, ledgerId.ToString(Globalization.CultureInfo.InvariantCulture), "LEDGER_ID")
                            SetUpdateResult(result, StatusUpdateResult.FatalError)
                        End If
                    End Using
                Else
                    Errors.LogError(1068, "LEDGER_ID") '§1068|A '§Na§' is needed but has not been specified.
                    SetUpdateResult(result, StatusUpdateResult.FatalError)
                End If
            Else
                ' Non-ledger types have column 5 reset to Integer.MinValue, the same "not
                ' specified" marker tested above.
                userfieldDefinitionDataItem.ISV(5, Integer.MinValue)
            End If

        Catch ex As MelretixDataAccessLayerException
            CUtils.TraceException(ex)
            Errors.LogException(ex)
            result = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            result = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Comments have no field rules here. Any non-null comment returns OK, and FatalError comes
    ''' only from a thrown exception.
    ''' </summary>
    Protected Function ValidateData_Comment(ByVal commentDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            If commentDataItem Is Nothing Then
                Exit Try
            End If

            Dim state As DataStates = commentDataItem.State

        Catch ex As MelretixDataAccessLayerException
            CUtils.TraceException(ex)
            Errors.LogException(ex)
            result = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            result = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    Protected Function ValidateData_UserFieldSet(ByVal userfieldSetDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            If (userfieldSetDataItem Is Nothing) OrElse (userfieldSetDataItem.State = DataStates.PSFDS_FORDELETION) Then
                Exit Try
            End If

            Dim setName As String = CUtils.FixMelretixCode(CUtils.DataValueAsStr(userfieldSetDataItem, 1))
            If Not MELRETIXNetSystem.IsCodeValidPattern(setName, 12) Then
                Errors.LogError(1066, setName, "userfield set name") '§1066|'§Na§' is not a valid '§Nb§'.
                SetUpdateResult(result, StatusUpdateResult.FatalError)
            Else
                userfieldSetDataItem.ISV(1, setName)
            End If
            If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(userfieldSetDataItem, 2)) Then
                userfieldSetDataItem.ISV(2, setName)
            End If

            ' Each associated entry is validated against the normalised set name, even when the
            ' name itself failed. All entry results are folded into this set's result, so one bad
            ' entry fails the whole set.
            For Each userfieldSetEntryDataItem As IPSFNetDataItem In userfieldSetDataItem.AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY)
                SetUpdateResult(result, ValidateData_UserFieldSetEntry(setName, userfieldSetEntryDataItem))
            Next

        Catch ex As MelretixDataAccessLayerException
            CUtils.TraceException(ex)
            Errors.LogException(ex)
            result = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            result = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Only entries in state PSFDS_NEW are checked; existing entries pass unchanged. Column 2 holds
    ''' the userfield id, which is checked against the field's current memberships and then for
    ''' existence.
    ''' </summary>
    Protected Function ValidateData_UserFieldSetEntry(ByVal setName As String, ByVal userfieldSetEntryDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            If (userfieldSetEntryDataItem Is Nothing) OrElse (userfieldSetEntryDataItem.State = DataStates.PSFDS_FORDELETION) Then
                Exit Try
            End If

            If userfieldSetEntryDataItem.State = DataStates.PSFDS_NEW Then
                ' The field's current memberships come from UserfieldIsInSet as a combined flag
                ' value, read from the database rather than from other unsaved entries.
                Dim userfieldId As Integer = CUtils.DataValueAsInt(userfieldSetEntryDataItem, 2)

                ' check that we are not mixing nominal sets with global sets

                Dim userfieldSetsUsed As UserfieldSetMembership = UserfieldIsInSet(userfieldId)
                Dim thisSetType As UserfieldSetMembership = UserfieldSetMembership.RegularSet
                ' The set kind is chosen by name, ignoring case. PSFGLOBAL gives
                ' AccountingGlobalSet, PSFGLOBAL_DP gives PurchasingGlobalSet, and any other name
                ' gives RegularSet.
                If [String].Compare(setName, GlobalUserfieldSetName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    thisSetType = UserfieldSetMembership.AccountingGlobalSet
                ElseIf [String].Compare(setName, GlobalUserfieldSetNamePurchasing, StringComparison.OrdinalIgnoreCase) = 0 Then
                    thisSetType = UserfieldSetMembership.PurchasingGlobalSet
                End If

                ' Only regular and accounting global sets are kept apart, and the purchasing
                ' global set has no mixing check. Example: a field in a regular set and
                ' PSFGLOBAL_DP has flags 5. Adding it to PSFGLOBAL gives 5 And 1 = 1, so it fails
                ' with 1081. Adding it to another regular set gives 5 And 2 = 0, so it passes.
                Select Case thisSetType
                    Case UserfieldSetMembership.RegularSet
                        If (userfieldSetsUsed And UserfieldSetMembership.AccountingGlobalSet) <> UserfieldSetMembership.None Then
                            Errors.LogError(1082, userfieldId, setName)
                            '§1082|A user defined field (§Na§) in a global userfield set cannot be added to a nominal userfield set (§Nb§).
                            SetUpdateResult(result, StatusUpdateResult.FatalError)
                            ' Exit Try skips the existence check below once a mixing error is
                            ' logged, so at most one error is reported for the entry.
                            Exit Try
                        End If
                    Case UserfieldSetMembership.AccountingGlobalSet
                        If (userfieldSetsUsed And UserfieldSetMembership.RegularSet) <> UserfieldSetMembership.None Then
                            Errors.LogError(1081, userfieldId)
                            '§1081|A user defined field (§Na§) in a nominal userfield set cannot be added to the global userfield set.
                            SetUpdateResult(result, StatusUpdateResult.FatalError)
                            Exit Try
                        End If
                End Select

                ' CheckUserfieldDef is looked up by id with an empty title. Only the DoesNotExist
                ' outcome is treated as an error here.
                Select Case CheckUserfieldDef(String.Empty, userfieldId, False)
                    Case IsInUse.DoesNotExist
                        Errors.LogError(1074, userfieldId, setName)
                        '§1074|A user defined field with internal ID '§Na§' does not exist.  Cannot add it to user field set '§Nb§'.
                        SetUpdateResult(result, StatusUpdateResult.FatalError)
                End Select

            End If

        Catch ex As MelretixDataAccessLayerException
            CUtils.TraceException(ex)
            Errors.LogException(ex)
            result = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            result = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

#Region "PSFBO_Misc_Base - IPSFBO_Misc_Base"

#Region "PSFBO_Misc_Base - IPSFBO_Misc_Base Public Functions and Properties"

    '
    '   Description:    Get the task with the passed ID.
    '
#If COMPONENT Then
    ''' <summary>
    ''' Column 0 is set to the id and the item is marked PSFDS_OK. This method itself runs no
    ''' existence check on the task.
    ''' </summary>
    <AutoComplete()>
    Public Function Task(ByVal taskId As Integer) As IPSFNetDataItem Implements IPSFBO_Misc_Base.Task
#Else
    Public Function Task(ByVal taskId As Integer) As IPSFNetDataItem Implements IPSFBO_Misc_Base.Task
#End If
        Try
            Dim dataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Task), False)
            dataItem.InitValue(0, taskId)
            dataItem.State = DataStates.PSFDS_OK
            Return dataItem
        Finally
            ' CompleteTransaction(True) sits in Finally so it runs on both return and exception
            ' paths.
            CompleteTransaction(True)
        End Try
    End Function

    '
    '   Description:    Get the tasks which meet the criteria (empty criteria if none required).
    '
#If COMPONENT Then
    <AutoComplete()>
    Public Function TaskList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Misc_Base.TaskList
#Else
    Public Function TaskList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Misc_Base.TaskList
#End If
        ' In admin mode the caller's filter is used unchanged. Otherwise results are limited to
        ' tasks whose USERID is the session user or the session user group.
        Try
            If ContextUtilities.Session.InAdminMode Then
                Return CreateNewDataList(GetType(PSFCL_Tasks), filter, order, False, securityFilter)
            ElseIf Not String.IsNullOrWhiteSpace(filter) Then
                ' The caller's filter is wrapped in brackets so that an OR inside it cannot bypass
                ' the user restriction. For filter "A OR B", user U and group G, the text becomes
                ' "(A OR B) AND [USERID] IN ('U','G')", with quoting done by QuoteForSQL.
                Return CreateNewDataList(GetType(PSFCL_Tasks), String.Format("({0}) AND [USERID] IN ({1},{2})", filter, CUtils.QuoteForSQL(ContextUtilities.Session.UserId), CUtils.QuoteForSQL(ContextUtilities.Session.UserGroup)), order, False, securityFilter)
            Else
                ' With no filter, only the user restriction remains. The session values go through
                ' QuoteForSQL before being placed into the SQL text.
                Return CreateNewDataList(GetType(PSFCL_Tasks), String.Format("[USERID] IN ({0},{1})", CUtils.QuoteForSQL(ContextUtilities.Session.UserId), CUtils.QuoteForSQL(ContextUtilities.Session.UserGroup)), order, False, securityFilter)
            End If
        Finally
            CompleteTransaction(True)
        End Try
    End Function
#If COMPONENT Then
    <AutoComplete()>
    Public Function TaskList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.TaskList
#Else
    Public Function TaskList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.TaskList
#End If
        ' Shorter overloads delegate to the full TaskList with ShowAll security and, where order
        ' is missing, an empty order. The admin and user rules apply to every overload.
        Return TaskList(filter, order, SecurityAccessFilter.ShowAll)
    End Function
#If COMPONENT Then
    <AutoComplete()>
    Public Function TaskList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.TaskList
#Else
    Public Function TaskList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.TaskList
#End If
        Return TaskList(filter, String.Empty, SecurityAccessFilter.ShowAll)
    End Function

    '
    '   Description:    Returns the first user defined field with a matching title.
    '
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldDefinition(ByVal title As String) As IPSFNetDataItem Implements IPSFBO_Misc_Base.UserfieldDefinition
#Else
    Public Function UserfieldDefinition(ByVal title As String) As IPSFNetDataItem Implements IPSFBO_Misc_Base.UserfieldDefinition
#End If
        Try
            Dim dataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_UserFieldDefinition), False)
            ' The title goes into column 1, and the item is marked PSFDS_OK without any lookup in
            ' this method.
            dataItem.InitValue(1, title)
            dataItem.State = DataStates.PSFDS_OK
            Return dataItem
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    '
    '   Description:    Get the user defined field with the passed record ID.
    '
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldDefinition(ByVal recordId As Integer) As IPSFNetDataItem Implements IPSFBO_Misc_Base.UserfieldDefinition
#Else
    Public Function UserfieldDefinition(ByVal recordId As Integer) As IPSFNetDataItem Implements IPSFBO_Misc_Base.UserfieldDefinition
#End If
        Try
            Dim dataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_UserFieldDefinition), False)
            ' The record id goes into column 0, the same key column the Task and UserfieldSet
            ' lookups use.
            dataItem.InitValue(0, recordId)
            dataItem.State = DataStates.PSFDS_OK
            Return dataItem
        Finally
            CompleteTransaction(True)
        End Try
    End Function

#If COMPONENT Then
    <AutoComplete()>
    Public Function GetUserfieldId(ByVal title As String) As Integer Implements IPSFBO_Misc_Base.GetUserfieldId
#Else
    Public Function GetUserfieldId(ByVal title As String) As Integer Implements IPSFBO_Misc_Base.GetUserfieldId
#End If
        ' EnsureHaveSession runs before the Try, so if it throws, CompleteTransaction in the
        ' Finally is not reached.
        EnsureHaveSession()
        Try
            ' Reads at most one ID from M_USERFIELDS for an exact TITLE match, without table
            ' locks. When no row matches, Integer.MinValue is returned.
            Using iSql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                iSql.AddStatement()
                iSql.SetLimit(1)
                iSql.NoTableLocks = True
                iSql.AddTable("[M_USERFIELDS]")
                iSql.AddField("[ID]")
                ' The title is sent as a parameter, not spliced into the SQL text.
                iSql.AddStatementPredicate("[TITLE]=" & iSql.AddParameter(title))
                Return QueryDataItemInteger(iSql, Integer.MinValue)
            End Using
        Finally
            CompleteTransaction(True)
        End Try
    End Function

#If COMPONENT Then
    <AutoComplete()>
    Public Function GetDetailAnalysisFieldsForNominal(ByVal nominalCode As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.GetDetailAnalysisFieldsForNominal
#Else
    Public Function GetDetailAnalysisFieldsForNominal(ByVal nominalCode As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.GetDetailAnalysisFieldsForNominal
#End If
        ' The result combines the nominal's own userfield set with the global set, matching on
        ' SET_ID. Each id is Integer.MinValue when unknown.
        Try
            Dim thisNominalSetId As Integer = Integer.MinValue
            If Not String.IsNullOrWhiteSpace(nominalCode) Then
                ' The nominal comes from the cache as an XML element. A blank code, an uncached
                ' nominal or an unreadable set id attribute all leave thisNominalSetId at
                ' Integer.MinValue.
                Dim nominalNode As XmlElement = GetCachedNominal(nominalCode)
                If nominalNode IsNot Nothing Then
                    thisNominalSetId = CUtils.StrAsInt(nominalNode.GetAttribute(AttributeUserfieldSetId), Integer.MinValue)
                End If
            End If

            Dim GlobalSetId As Integer = GetGlobalUserfieldSetId(ContextUtilities.Session.ActiveDatabase)

            Dim sqlFilter As String
            ' Filter choice, for example: nominal set 12 and global set 3 give "[SET_ID] IN
            ' (12,3)". Only 12 gives "[SET_ID]=12", and only 3 gives "[SET_ID]=3".
            If (thisNominalSetId <> Integer.MinValue) AndAlso (GlobalSetId <> Integer.MinValue) Then
                sqlFilter = String.Format("[SET_ID] IN ({0},{1})", thisNominalSetId, GlobalSetId)
            ElseIf (thisNominalSetId <> Integer.MinValue) Then
                sqlFilter = "[SET_ID]=" & thisNominalSetId.ToString(Globalization.CultureInfo.InvariantCulture)
            ElseIf (GlobalSetId <> Integer.MinValue) Then
                sqlFilter = "[SET_ID]=" & GlobalSetId.ToString(Globalization.CultureInfo.InvariantCulture)
            Else
                ' When neither id is known, the filter "1=0" returns an empty list of the same
                ' type rather than Nothing, so callers can iterate without a null check.
                Return CreateNewDataList(GetType(PSFCL_UserfieldSetEntry), "1=0", String.Empty, False, SecurityAccessFilter.ShowAll)
            End If

            Return CreateNewDataList(GetType(PSFCL_UserfieldSetEntry), sqlFilter, String.Empty, False, SecurityAccessFilter.ShowAll)
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    '
    '   Description:    Get the user defined fields which meet the criteria (empty criteria if none required).
    '
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldDefinitionList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldDefinitionList
#Else
    Public Function UserfieldDefinitionList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldDefinitionList
#End If
        Try
            ' Filter and order are passed through unchanged, and there is no user restriction as
            ' in TaskList. The shorter overloads below fill in empty strings and ShowAll.
            Return CreateNewDataList(GetType(PSFCL_UserFieldDefinitions), filter, order, False, securityFilter)
        Finally
            CompleteTransaction(True)
        End Try
    End Function
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldDefinitionList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldDefinitionList
#Else
    Public Function UserfieldDefinitionList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldDefinitionList
#End If
        Return UserfieldDefinitionList(filter, order, SecurityAccessFilter.ShowAll)
    End Function
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldDefinitionList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldDefinitionList
#Else
    Public Function UserfieldDefinitionList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldDefinitionList
#End If
        Return UserfieldDefinitionList(filter, String.Empty, SecurityAccessFilter.ShowAll)
    End Function
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldDefinitionList() As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldDefinitionList
#Else
    Public Function UserfieldDefinitionList() As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldDefinitionList
#End If
        Return UserfieldDefinitionList(String.Empty, String.Empty, SecurityAccessFilter.ShowAll)
    End Function

    '
    '   Description:    Get the user defined field sets which meet the criteria (empty criteria if none required).
    '
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldSetList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldSetList
#Else
    Public Function UserfieldSetList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldSetList
#End If
        Try
            ' Each UserfieldSetList overload calls CreateNewDataList itself with its own defaults
            ' and Finally, instead of delegating. A change to one overload must be repeated in the
            ' others.
            Return CreateNewDataList(GetType(PSFCL_UserfieldSet), filter, order, False, securityFilter)
        Finally
            CompleteTransaction(True)
        End Try
    End Function
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldSetList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldSetList
#Else
    Public Function UserfieldSetList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldSetList
#End If
        Try
            Return CreateNewDataList(GetType(PSFCL_UserfieldSet), filter, order, False, SecurityAccessFilter.ShowAll)
        Finally
            CompleteTransaction(True)
        End Try
    End Function
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldSetList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldSetList
#Else
    Public Function UserfieldSetList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldSetList
#End If
        Try
            Return CreateNewDataList(GetType(PSFCL_UserfieldSet), filter, String.Empty, False, SecurityAccessFilter.ShowAll)
        Finally
            CompleteTransaction(True)
        End Try
    End Function
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldSetList() As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldSetList
#Else
    Public Function UserfieldSetList() As IPSFNetDataList Implements IPSFBO_Misc_Base.UserfieldSetList
#End If
        Try
            Return CreateNewDataList(GetType(PSFCL_UserfieldSet), String.Empty, String.Empty, False, SecurityAccessFilter.ShowAll)
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    '
    '   Description:    Returns the userfield set with the passed internal ID.
    '
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldSet(ByVal setId As Integer) As IPSFNetDataItem Implements IPSFBO_Misc_Base.UserfieldSet
#Else
    Public Function UserfieldSet(ByVal setId As Integer) As IPSFNetDataItem Implements IPSFBO_Misc_Base.UserfieldSet
#End If
        Try
            Dim dataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_UserfieldSet), False)
            ' The set id goes into column 0 and the item is marked PSFDS_OK; no query is made
            ' here.
            dataItem.InitValue(0, setId)
            dataItem.State = DataStates.PSFDS_OK
            Return dataItem
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    '
    '   Description:    Returns the userfield set with the passed name.
    '
#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldSet(ByVal setName As String) As IPSFNetDataItem Implements IPSFBO_Misc_Base.UserfieldSet
#Else
    Public Function UserfieldSet(ByVal setName As String) As IPSFNetDataItem Implements IPSFBO_Misc_Base.UserfieldSet
#End If
        Try
            Dim dataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_UserfieldSet), False)
            ' The name is put into column 1 as given.
            dataItem.InitValue(1, setName)
            dataItem.State = DataStates.PSFDS_OK
            Return dataItem
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    '
    '   Description:    Returns the global userfield set.
    '
    Public Function UserfieldSet() As IPSFNetDataItem Implements IPSFBO_Misc_Base.UserfieldSet
        ' "The global set" here means the accounting set PSFGLOBAL only, never the purchasing set.
        Return UserfieldSet(GlobalUserfieldSetName)
    End Function

#If COMPONENT Then
    <AutoComplete()>
#End If
    Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As MELRETIXBusinessObjectBase.StatusUpdateResult
        ' Errors.BeginUse runs before the Try, so EndUse in the Finally always has a matching
        ' BeginUse.
        Dim result As MELRETIXBusinessObjectBase.StatusUpdateResult
        Errors.BeginUse()
        Try
            ' A missing list is an error (1041), while an empty list is OK. Comment lists are
            ' refused outright (1047) before any item is examined.
            If dataList Is Nothing Then
                Errors.LogError(1041) '§1041|A data list is required but not provided.
                Return StatusUpdateResult.FatalError
            ElseIf dataList.Count = 0 Then
                Return StatusUpdateResult.OK
            ElseIf dataList.DataType = DataTypes.PSFDT_COMMENT Then
                Errors.LogError(1047) '§1047|Comments may only be validated one at a time.
                Return StatusUpdateResult.FatalError
            End If
            result = StatusUpdateResult.OK
            ' Each item goes through the single-item ValidateData, and the results are folded by
            ' SetUpdateResult. Already validated items are therefore skipped there, not here.
            For idX As Integer = 0 To (dataList.Count - 1)
                SetUpdateResult(result, ValidateData(dataList.Item(idX)))
            Next
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

#If COMPONENT Then
    <AutoComplete()>
#End If
    Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim result As MELRETIXBusinessObjectBase.StatusUpdateResult
        Errors.BeginUse()
        Try
            ' A missing item logs 1043. Items in error, unavailable or not-set state log 1063 and
            ' are never dispatched.
            If dataItem Is Nothing Then
                Errors.LogError(1043) '§1043|A data item is required but not provided.
                Return StatusUpdateResult.FatalError
            End If
            Select Case dataItem.State
                Case DataStates.PSFDS_ERROR, DataStates.PSFDS_UNAVAILABLE, DataStates.PSFDS_NOTSET
                    Errors.LogError(1063, dataItem.DataType, dataItem.State) '§1063|Item of type '§Na§' cannot be validated because it is in state '§Nb§'.
                    Return StatusUpdateResult.FatalError
            End Select
            ' CheckObjectUpdateableState runs before the Validated shortcut, so even an already
            ' validated item is checked for updateable state.
            CheckObjectUpdateableState(dataItem)
            ' An item already flagged Validated returns OK at once, with no repeat of field checks
            ' or type-change rules.
            If dataItem.Validated Then
                Return StatusUpdateResult.OK
            End If
            ' Result starts as FatalError, so an unsupported data type, which only logs 1044,
            ' still fails. Set entries are not dispatched on their own and reach validation only
            ' through their parent set.
            result = StatusUpdateResult.FatalError
            Select Case dataItem.DataType
                Case DataTypes.PSFDT_TASK
                    result = ValidateData_Task(dataItem)
                Case DataTypes.PSFDT_USERFIELDDEF
                    result = ValidateData_UserFieldDef(dataItem)
                Case DataTypes.PSFDT_COMMENT
                    result = ValidateData_Comment(dataItem)
                Case DataTypes.PSFDT_USERFIELD_SET
                    result = ValidateData_UserFieldSet(dataItem)
                Case Else
                    Errors.LogError(1044, dataItem.DataType) '§1044|Validation is not currently supported for data items of type '§Na§'.
            End Select
            ' The Validated flag is set only when the result is OK. Failed items are therefore
            ' checked again in full on the next call.
            dataItem.Validated = (result = StatusUpdateResult.OK)
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

#If COMPONENT Then
    <AutoComplete()>
    Public Function IsUserfieldSetInUse(ByVal setName As String, ByVal checkUsage As Boolean) As MELRETIXBusinessObjectBase.IsInUse Implements IPSFBO_Misc_Base.IsUserfieldSetInUse
#Else
    Public Function IsUserfieldSetInUse(ByVal setName As String, ByVal checkUsage As Boolean) As MELRETIXBusinessObjectBase.IsInUse Implements IPSFBO_Misc_Base.IsUserfieldSetInUse
#End If
        EnsureHaveSession()
        Try
            Errors.BeginUse()
            Using myStatement As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                myStatement.AddStatement()
                myStatement.SetLimit(1)
                myStatement.NoTableLocks = True
                myStatement.AddTable("[M_USERFIELD_SETS]", "[S]")
                myStatement.AddStatementPredicate("[S].[SET_NAME]=" + myStatement.AddParameter(CUtils.FixMelretixCode(setName)))
                ' With checkUsage, the selected value is ISNULL of a one-row subquery on M_NOMINAL
                ' for nominals pointing at this set. It is 2 when such a nominal exists and 1
                ' otherwise. Without checkUsage, the constant 3 is selected and M_NOMINAL is not
                ' touched.
                If checkUsage Then
                    Dim selectPos As Integer = myStatement.AddSelectedField("ISNULL(", ",1)", False)
                    myStatement.SetLimit(selectPos, 1, False)
                    myStatement.AddTable(selectPos, "[M_NOMINAL]", "[N]")
                    myStatement.AddField(selectPos, "2", False)
                    myStatement.AddPredicate(selectPos, String.Empty, "[N].[USERFIELD_SET_ID]=[S].[ID]")
                Else
                    myStatement.AddField("3")
                End If
                ' Values map as 1 to NotInUse, 2 to DefinitelyInUse and 3 to PossiblyInUse. Any
                ' other value is reported as DoesNotExist. Usage is judged only by M_NOMINAL rows.
                Select Case QueryDataItemInteger(myStatement)
                    Case 1
                        Return IsInUse.NotInUse
                    Case 2
                        Return IsInUse.DefinitelyInUse
                    Case 3
                        Return IsInUse.PossiblyInUse
                    Case Else
                        Return IsInUse.DoesNotExist
                End Select
            End Using
        Finally
            Errors.EndUse()
        End Try
    End Function

#If COMPONENT Then
    <AutoComplete()>
    Public Function IsUserfieldSetInUse(ByVal setId As Integer, ByVal checkUsage As Boolean) As MELRETIXBusinessObjectBase.IsInUse Implements IPSFBO_Misc_Base.IsUserfieldSetInUse
#Else
    Public Function IsUserfieldSetInUse(ByVal setId As Integer, ByVal checkUsage As Boolean) As MELRETIXBusinessObjectBase.IsInUse Implements IPSFBO_Misc_Base.IsUserfieldSetInUse
#End If
        EnsureHaveSession()
        Try
            Errors.BeginUse()
            ' Same query and mapping as the name overload, but matched on [S].[ID], with the id
            ' passed as a parameter.
            Using myStatement As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                myStatement.AddStatement()
                myStatement.SetLimit(1)
                myStatement.NoTableLocks = True
                myStatement.AddTable("[M_USERFIELD_SETS]", "[S]")
                myStatement.AddStatementPredicate("[S].[ID]=" + myStatement.AddParameter(setId))
                If checkUsage Then
                    Dim selectPos As Integer = myStatement.AddSelectedField("ISNULL(", ",1)", False)
                    myStatement.SetLimit(selectPos, 1, False)
                    myStatement.AddTable(selectPos, "[M_NOMINAL]", "[N]")
                    myStatement.AddField(selectPos, "2", False)
                    myStatement.AddPredicate(selectPos, String.Empty, "[N].[USERFIELD_SET_ID]=[S].[ID]")
                Else
                    myStatement.AddField("3")
                End If
                Select Case QueryDataItemInteger(myStatement)
                    Case 1
                        Return IsInUse.NotInUse
                    Case 2
                        Return IsInUse.DefinitelyInUse
                    Case 3
                        Return IsInUse.PossiblyInUse
                    Case Else
                        Return IsInUse.DoesNotExist
                End Select
            End Using
        Finally
            Errors.EndUse()
        End Try
    End Function

#If COMPONENT Then
    <AutoComplete()>
    Public Function IsTheGlobalUserfieldSet(ByVal setId As Integer) As Boolean Implements IPSFBO_Misc_Base.IsTheGlobalUserfieldSet
#Else
    Public Function IsTheGlobalUserfieldSet(ByVal setId As Integer) As Boolean Implements IPSFBO_Misc_Base.IsTheGlobalUserfieldSet
#End If
        EnsureHaveSession()
        Try
            Errors.BeginUse()
            ' Returns True only when the row with this id is also named PSFGLOBAL. A purchasing
            ' global set or an unknown id yields False.
            Using iSql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                iSql.AddStatement()
                iSql.SetLimit(1)
                iSql.NoTableLocks = True
                iSql.AddTable("[M_USERFIELD_SETS]", "[S]")
                iSql.AddStatementPredicate("[S].[ID]=" & iSql.AddParameter(setId))
                ' The name is a constant quoted through QuoteForSQL, while the id goes in as a
                ' parameter.
                iSql.AddStatementPredicate("[S].[SET_NAME]=" & CUtils.QuoteForSQL(GlobalUserfieldSetName))
                iSql.AddField("1")
                Return QueryDataItemInteger(iSql) = 1
            End Using
        Finally
            Errors.EndUse()
        End Try
    End Function

#If COMPONENT Then
    <AutoComplete()>
    Public Function IsAnyGlobalUserfieldSet(ByVal setId As Integer) As Boolean Implements IPSFBO_Misc_Base.IsAnyGlobalUserfieldSet
#Else
    Public Function IsAnyGlobalUserfieldSet(ByVal setId As Integer) As Boolean Implements IPSFBO_Misc_Base.IsAnyGlobalUserfieldSet
#End If
        EnsureHaveSession()
        Try
            Errors.BeginUse()
            Using iSql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                iSql.AddStatement()
                iSql.SetLimit(1)
                iSql.NoTableLocks = True
                iSql.AddTable("[M_USERFIELD_SETS]", "[S]")
                iSql.AddStatementPredicate("[S].[ID]=" & iSql.AddParameter(setId))

                ' Both global names are passed as parameters. A set named either one counts, so
                ' PSFGLOBAL_DP returns True here but False from IsTheGlobalUserfieldSet.
                iSql.AddStatementPredicate(String.Format("[S].[SET_NAME] IN ({0},{1})", iSql.AddParameter(GlobalUserfieldSetName), iSql.AddParameter(GlobalUserfieldSetNamePurchasing)))

                iSql.AddField("1")
                Return QueryDataItemInteger(iSql) = 1
            End Using
        Finally
            Errors.EndUse()
        End Try
    End Function

#If COMPONENT Then
    <AutoComplete()>
    Public Function UserfieldIsInSet(ByVal userfieldId As Integer) As UserfieldSetMembership Implements IPSFBO_Misc_Base.UserfieldIsInSet
#Else
    ' Joins the field's set entries in D_USERFIELD_SETS to their sets in M_USERFIELD_SETS. Each
    ' set name is turned into a code: 2 for PSFGLOBAL, 3 for PSFGLOBAL_DP and 1 for any other. The
    ' codes are then combined into flags.
    Public Function UserfieldIsInSet(ByVal userfieldId As Integer) As UserfieldSetMembership Implements IPSFBO_Misc_Base.UserfieldIsInSet
#End If
        EnsureHaveSession()
        Try
            Errors.BeginUse()
            Using iSql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                iSql.AddStatement()
                ' At most three rows are read, one per possible code, with the second SetLimit
                ' argument passed as True.
                iSql.SetLimit(3, True)
                iSql.NoTableLocks = True
                iSql.AddTable("[D_USERFIELD_SETS]", "[E]")
                iSql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_USERFIELD_SETS]", "[S]")
                iSql.AddJoinPredicate("[S].[ID]=[E].[SET_ID]")
                iSql.AddStatementPredicate("[E].[USERFIELD_ID]=" & iSql.AddParameter(userfieldId))

                iSql.AddField(String.Format("CASE [S].[SET_NAME] WHEN {0} THEN 2 WHEN {1} THEN 3 ELSE 1 END", _
                                                CUtils.QuoteForSQL(GlobalUserfieldSetName), _
                                                CUtils.QuoteForSQL(GlobalUserfieldSetNamePurchasing) _
                        ))

                Using pDA As IPSFNetDal = MELRETIXNetDal.CreateInstance
                    Using iDR As IDalDataReader = pDA.GetReader(iSql)
                        Dim result As UserfieldSetMembership = UserfieldSetMembership.None
                        ' Each row adds its flag with Or, so repeated codes change nothing.
                        ' Example: rows 1 and 3 give RegularSet Or PurchasingGlobalSet = 5. No
                        ' rows leave None, and codes outside 1 to 3 are ignored.
                        While iDR.HasRows AndAlso iDR.Read
                            Select Case iDR.GetInt32(0)
                                Case 1
                                    result = result Or UserfieldSetMembership.RegularSet
                                Case 2
                                    result = result Or UserfieldSetMembership.AccountingGlobalSet
                                Case 3
                                    result = result Or UserfieldSetMembership.PurchasingGlobalSet
                            End Select
                        End While
                        Return result
                    End Using
                End Using
            End Using
        Finally
            Errors.EndUse()
        End Try
    End Function

#End Region

#End Region

End Class
