' Validates keylist, keylist key and keylist folder data items, builds those items and lists, and
' runs single-value SQL checks on whether a keylist or key exists or is in use. The public
' ValidateData(item) sends each item, by data type, to one of three private validators. The
' keylist and folder validators write the owning keylist name into their associated keys (field 0)
' and folders (field 1), then validate those lists through ValidateData(list), which comes back
' through ValidateData(item). Each validator brackets its work with Errors.BeginUse and
' Errors.EndUse and folds its checks into one result through SetUpdateResult. The overloads of
' KeylistList and CheckKeylist fill in defaults, with Integer.MinValue meaning "no filter".
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices


''' <summary>
''' Hidden from COM and marked so that COM+ does not run the component inside a transaction.
''' </summary>
<ComVisible(False), Transaction(TransactionOption.NotSupported), MELRETIXContext()>
Public Class PSFBO_Keylists_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Keylists_Base

#Region " System Transactions Code and Generated Code "
    ''' <summary>
    ''' No page-specific state is held here, so there is nothing to release.
    ''' </summary>
    Protected Overrides Sub Cleanup()
        ' Clean up page specific Base code here.
    End Sub

#End Region
#Region " Keylists "

    ''' <summary>
    ''' Field 0 holds the keylist name and field 1 its description. A null item or one marked for
    ''' deletion skips every check and returns OK.
    ''' </summary>
    Private Function ValidateData_Keylist(ByVal keylistDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult

        Dim UpdateResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If keylistDataItem IsNot Nothing AndAlso keylistDataItem.State <> DataStates.PSFDS_FORDELETION Then
                Dim KeylistName As String = CUtils.DataValueAsStr(keylistDataItem, 0)

                ' The name pattern is only checked on new items, so items in any other state pass
                ' with whatever name they hold.
                If keylistDataItem.State = DataStates.PSFDS_NEW AndAlso Not MELRETIXNetSystem.IsCodeValidPattern(KeylistName, 12) Then
                    Errors.LogError(1066, KeylistName, "keylist name")
                    SetUpdateResult(UpdateResult, StatusUpdateResult.FatalError)
                End If

                ' Validation also changes the item: an empty description is filled in, e.g. name
                ' "REGION" gives "Keylist REGION".
                If CUtils.DataValueAsStr(keylistDataItem, 1).Length < 1 Then
                    keylistDataItem.SetValue(1, "Keylist " & KeylistName)
                End If

                ' With a blank name the children are neither stamped nor validated, so a blank
                ' value is never written into them.
                If Not String.IsNullOrWhiteSpace(KeylistName) Then
                    Dim KeylistKeys As IPSFNetDataList = keylistDataItem.AssocList(DataTypes.PSFDT_KEYLISTKEY)

                    ' Each bound key gets the keylist name in field 0, so the keys follow their
                    ' parent's current name before they are checked.
                    For Each BoundKey As IPSFNetDataItem In KeylistKeys
                        BoundKey.ISV(0, KeylistName)
                    Next

                    ' A failure in any child key feeds into this keylist's result.
                    SetUpdateResult(UpdateResult, ValidateData(KeylistKeys))

                    Dim KeylistFolders As IPSFNetDataList = keylistDataItem.AssocList(DataTypes.PSFDT_KEYLISTFOLDER)

                    ' Folders keep the keylist name in field 1, not field 0.
                    For Each BoundFolder As IPSFNetDataItem In KeylistFolders
                        BoundFolder.ISV(1, KeylistName)
                    Next

                    SetUpdateResult(UpdateResult, ValidateData(KeylistFolders))
                End If

            End If

        Catch PdalEx As MelretixDataAccessLayerException
            CUtils.TraceException(PdalEx)
            Errors.LogException(PdalEx)
            ' Assigned directly rather than through SetUpdateResult, so an exception forces
            ' FatalError whatever was gathered before it. Data-access exceptions are logged
            ' without code 1037, and other exceptions are logged with it.
            UpdateResult = StatusUpdateResult.FatalError

        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            UpdateResult = StatusUpdateResult.FatalError

        Finally
            ' Runs on every path, so each BeginUse is matched even when an exception is thrown.
            Errors.EndUse()

        End Try

        Return UpdateResult

    End Function

    ''' <summary>
    ''' Field 1 holds the keylist name and field 3 must not be blank. Unlike the keylist validator,
    ''' a blank name here is logged as error 2605 instead of being passed over.
    ''' </summary>
    Private Function ValidateData_KeylistFolder(ByVal folderDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult

        Dim UpdateResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If folderDataItem IsNot Nothing AndAlso folderDataItem.State <> DataStates.PSFDS_FORDELETION Then
                Dim KeylistName As String = CUtils.DataValueAsStr(folderDataItem, 1)


                ' Both checks always run, so one item can log both 2605 and 2606.
                If String.IsNullOrWhiteSpace(KeylistName) Then
                    Errors.LogError(2605)
                    SetUpdateResult(UpdateResult, StatusUpdateResult.FatalError)
                End If

                If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(folderDataItem, 3)) Then
                    Errors.LogError(2606, KeylistName)
                    SetUpdateResult(UpdateResult, StatusUpdateResult.FatalError)
                End If


                If Not String.IsNullOrWhiteSpace(KeylistName) Then
                    Dim KeylistKeys As IPSFNetDataList = folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTKEY)

                    For Each BoundKey As IPSFNetDataItem In KeylistKeys
                        BoundKey.ISV(0, KeylistName)
                    Next

                    SetUpdateResult(UpdateResult, ValidateData(KeylistKeys))

                    Dim KeylistFolders As IPSFNetDataList = folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTFOLDER)

                    ' Nested folders receive the same keylist name, so a whole folder tree under
                    ' one keylist carries it in field 1, and the recursion goes down every level.
                    For Each BoundFolder As IPSFNetDataItem In KeylistFolders
                        BoundFolder.ISV(1, KeylistName)
                    Next

                    SetUpdateResult(UpdateResult, ValidateData(KeylistFolders))
                End If

            End If

        Catch PdalEx As MelretixDataAccessLayerException
            CUtils.TraceException(PdalEx)
            Errors.LogException(PdalEx)
            UpdateResult = StatusUpdateResult.FatalError

        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            UpdateResult = StatusUpdateResult.FatalError

        Finally
            Errors.EndUse()

        End Try

        Return UpdateResult

    End Function

    ''' <summary>
    ''' Field 0 is the owning keylist name and must not be blank. Field 1 is the key code,
    ''' pattern-checked only when the item is new. Field 2 is the display text.
    ''' </summary>
    Private Function ValidateData_KeylistKey(ByVal keyDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult

        Dim UpdateResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If keyDataItem IsNot Nothing AndAlso keyDataItem.State <> DataStates.PSFDS_FORDELETION Then

                If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(keyDataItem, 0)) Then
                    Errors.LogError(2607)
                    SetUpdateResult(UpdateResult, StatusUpdateResult.FatalError)
                End If

                Dim KeylistKey As String = CUtils.DataValueAsStr(keyDataItem, 1)

                If keyDataItem.State = DataStates.PSFDS_NEW AndAlso Not MELRETIXNetSystem.IsCodeValidPattern(KeylistKey, 12) Then
                    Errors.LogError(1066, KeylistKey, "keylist key")
                    SetUpdateResult(UpdateResult, StatusUpdateResult.FatalError)
                End If

                ' An empty field 2 is copied from the key code, e.g. key "NORTH" gets the text
                ' "NORTH".
                If CUtils.DataValueAsStr(keyDataItem, 2).Length < 1 Then
                    keyDataItem.SetValue(2, CUtils.DataValueAsStr(keyDataItem, 1))
                End If

            End If

        Catch PdalEx As MelretixDataAccessLayerException
            CUtils.TraceException(PdalEx)
            Errors.LogException(PdalEx)
            UpdateResult = StatusUpdateResult.FatalError

        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            UpdateResult = StatusUpdateResult.FatalError

        Finally
            Errors.EndUse()

        End Try

        Return UpdateResult

    End Function

    ''' <summary>
    ''' The item is marked PSFDS_OK rather than PSFDS_NEW, so ValidateData_Keylist will not
    ''' pattern-check the name it holds.
    ''' </summary>
    <AutoComplete()>
    Public Function Keylist(ByVal keylistName As String) As IPSFNetDataItem Implements IPSFBO_Keylists_Base.Keylist
        Try
            Keylist = CreateNewDataItem(GetType(PSFCI_Keylist), False)
            Keylist.InitValue(0, keylistName)
            Keylist.State = DataStates.PSFDS_OK
        Finally
            ' Runs even if creating the item throws.
            CompleteTransaction(True)
        End Try
    End Function

    <AutoComplete()>
    Public Function KeylistList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Keylists_Base.KeylistList
        Try
            ' The filter, order and security filter are passed through unchanged to the list that
            ' is created.
            KeylistList = CreateNewDataList(GetType(PSFCL_Keylists), filter, order, False, securityFilter)
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    <AutoComplete()>
    Public Function KeylistList(ByVal filter As String, ByVal order As String) As IPSFNetDataList _
     Implements IPSFBO_Keylists_Base.KeylistList
        ' The defaults are no security restriction (ShowAll) and, in the one-argument overload, an
        ' empty order.
        Return KeylistList(filter, order, SecurityAccessFilter.ShowAll)
    End Function

    <AutoComplete()>
    Public Function KeylistList(ByVal filter As String) As IPSFNetDataList _
     Implements IPSFBO_Keylists_Base.KeylistList
        Return KeylistList(filter, String.Empty, SecurityAccessFilter.ShowAll)
    End Function

    ''' <summary>
    ''' With a blank keylist name the item gets no names and no key, yet it is still marked
    ''' PSFDS_OK.
    ''' </summary>
    <AutoComplete()>
    Public Function KeyValue(ByVal keylistName As String, ByVal keyName As String) As IPSFNetDataItem Implements IPSFBO_Keylists_Base.KeyValue
        Try
            KeyValue = CreateNewDataItem(GetType(PSFCI_KeylistKey), False)
            If Not String.IsNullOrWhiteSpace(keylistName) Then
                ' The names are set first: setting a key field clears the key.
                KeyValue.InitValue(0, keylistName)
                KeyValue.InitValue(1, keyName)
                ' Both names go through QuoteForSQL. A row whose COMPANY_ID is null matches any
                ' active company, so shared keys are found next to company-specific ones.
                KeyValue.SetKey(String.Format("[KEYLIST]={0} AND [KEYLISTKEY]={1} AND ([COMPANY_ID] IS NULL OR [COMPANY_ID]={2})",
                                              CUtils.QuoteForSQL(keylistName), CUtils.QuoteForSQL(keyName), ContextUtilities.Session.ActiveCompanyId))
            End If
            KeyValue.State = DataStates.PSFDS_OK
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>
    ''' With a blank keyName this checks the keylist itself in M_KEYLIST. Otherwise it looks for a
    ''' matching non-folder key in D_KEYLISTKEY. Each query returns a single integer, and -1 is the
    ''' value used when no row comes back.
    ''' </summary>
    <AutoComplete()>
    Public Function CheckKeylist(ByVal keylistName As String, ByVal keyName As String, ByVal companyId As Integer, ByVal parentNodeId As Integer) As MELRETIXBusinessObjectBase.IsInUse _
     Implements IPSFBO_Keylists_Base.CheckKeylist

        Try

            Using SqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                SqlHelper.NoTableLocks = True
                SqlHelper.AddStatement()               ' Always structure the SQL with namesless tables, and prefixing the table names with the alias.

                If String.IsNullOrWhiteSpace(keyName) Then
                    SqlHelper.AddTable("[M_KEYLIST]", "[K]")
                    SqlHelper.AddStatementPredicate("[KEYLIST]=" & SqlHelper.AddParameter(keylistName))

                    ' No need to check for a Key assocaition as that should be handled in our constraints. We want everything in use.

                    Dim NA As Integer = SqlHelper.AddSelectedField("ISNULL(", ",0) NOMAN")
                    SqlHelper.AddTable(NA, "[D_NOMANALYSIS]", "[NA]")
                    SqlHelper.SetLimit(NA, 1, False)
                    SqlHelper.AddField(NA, "1")
                    SqlHelper.AddPredicate(NA, String.Empty, "[NA].[KEYLIST]=[K].[KEYLIST]")

                    ' Traced: keylist exists and is referenced gives 1, DefinitelyInUse; exists
                    ' but is unreferenced gives 0, PossiblyInUse; no keylist row falls back to -1,
                    ' DoesNotExist.
                    Select Case MELRETIXBusinessObjectBase.QueryDataItemInteger(SqlHelper, -1)
                        Case 0
                            Return IsInUse.PossiblyInUse
                        Case 1
                            Return IsInUse.DefinitelyInUse
                        Case Else
                            Return IsInUse.DoesNotExist
                    End Select
                Else
                    SqlHelper.SetLimit(1)
                    SqlHelper.AddTable("[D_KEYLISTKEY]")
                    SqlHelper.AddField("1")
                    ' FOLDER=0 limits the match to keys, so folder rows never count.
                    SqlHelper.AddStatementPredicate(String.Format("[KEYLIST]={0} AND [KEYLISTKEY]={1} AND [FOLDER]={2}",
                                                                  SqlHelper.AddParameter(keylistName), SqlHelper.AddParameter(keyName), SqlHelper.AddParameter(0)))

                    ' Integer.MinValue switches the company filter off. When the filter is on,
                    ' rows with a null company still match.
                    If companyId <> Integer.MinValue Then
                        SqlHelper.AddStatementPredicate(String.Format("([COMPANY_ID] IS NULL OR [COMPANY_ID]={0})", SqlHelper.AddParameter(companyId)))
                    End If

                    If parentNodeId <> Integer.MinValue Then SqlHelper.AddStatementPredicate("[PARENT_NODE_ID]=" & SqlHelper.AddParameter(parentNodeId))

                    ' A found key is only ever reported as PossiblyInUse, never DefinitelyInUse,
                    ' because usage is not looked up in this mode.
                    If MELRETIXBusinessObjectBase.QueryDataItemInteger(SqlHelper, -1) = 1 Then
                        Return IsInUse.PossiblyInUse
                    Else
                        Return IsInUse.DoesNotExist
                    End If
                End If

            End Using

        Finally
            CompleteTransaction(True)
        End Try
    End Function

    <AutoComplete()>
    Public Function CheckKeylist(ByVal keylistName As String, ByVal keyName As String, ByVal companyId As Integer) As MELRETIXBusinessObjectBase.IsInUse _
     Implements IPSFBO_Keylists_Base.CheckKeylist
        ' Leaves the parent node unfiltered.
        Return CheckKeylist(keylistName, keyName, companyId, Integer.MinValue)
    End Function

    <AutoComplete()>
    Public Function CheckKeylist(ByVal keylistName As String, ByVal keyName As String) As MELRETIXBusinessObjectBase.IsInUse _
     Implements IPSFBO_Keylists_Base.CheckKeylist
        ' Leaves both company and parent node unfiltered.
        Return CheckKeylist(keylistName, keyName, Integer.MinValue, Integer.MinValue)
    End Function

    <AutoComplete()>
    Public Function CheckKeylist(ByVal keylistName As String) As MELRETIXBusinessObjectBase.IsInUse _
     Implements IPSFBO_Keylists_Base.CheckKeylist
        ' An empty key name selects the keylist-level check.
        Return CheckKeylist(keylistName, String.Empty, Integer.MinValue, Integer.MinValue)
    End Function

    ''' <summary>
    ''' The implicit values are DoesNotExist=0, Normal=1 and Hierarchical=2, which differ from the
    ''' HIERARCHICAL column values described below.
    ''' </summary>
    Enum KeylistTypes As Integer
        DoesNotExist
        Normal
        Hierarchical
    End Enum

    ''' <summary>
    ''' Tells Us what type of keylist this is.
    ''' </summary>
    ''' <param name="keylistName"></param>
    ''' <returns>DoesNotExist means no Keylist, 0 means the Normal type and 1 or -1 mean Hierarchical</returns>
    <AutoComplete>
    Public Function KeylistType(ByVal keylistName As String) As KeylistTypes _
     Implements IPSFBO_Keylists_Base.KeylistType

        Try

            Using SqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                SqlHelper.NoTableLocks = True
                SqlHelper.AddTable("[M_KEYLIST]", "[KL]")
                SqlHelper.AddField("[HIERARCHICAL]")
                SqlHelper.AddStatementPredicate("[KEYLIST]=" & SqlHelper.AddParameter(keylistName))

                ' A missing row yields Integer.MinValue and maps to DoesNotExist, as does any
                ' column value other than -1, 0 or 1.
                Select Case MELRETIXBusinessObjectBase.QueryDataItemInteger(SqlHelper, Integer.MinValue)
                    Case 0
                        Return KeylistTypes.Normal
                    Case -1, 1
                        Return KeylistTypes.Hierarchical
                    Case Else
                        Return KeylistTypes.DoesNotExist
                End Select
            End Using
        Finally
            CompleteTransaction(True)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' A null list is error 1041, and an empty list is OK. Every item is validated even after one
    ''' fails, so all errors get logged. This overload also calls CompleteTransaction in its
    ''' Finally, which the item overload does not.
    ''' </summary>
    <AutoComplete()>
    Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult

        Errors.BeginUse()

        Try
            If dataList Is Nothing Then
                Errors.LogError(1041)
                Return StatusUpdateResult.FatalError
            ElseIf dataList.Count = 0 Then
                Return StatusUpdateResult.OK
            Else
                Dim UpdateResult As StatusUpdateResult = StatusUpdateResult.OK
                For Index As Integer = 0 To dataList.Count - 1
                    SetUpdateResult(UpdateResult, ValidateData(dataList.Item(Index)))
                Next
                Return UpdateResult
            End If
        Finally
            Errors.EndUse()
            CompleteTransaction(True)
        End Try

    End Function


    <AutoComplete()>
    Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult

        Errors.BeginUse()

        Try
            If dataItem Is Nothing Then
                Errors.LogError(1043)
                Return StatusUpdateResult.FatalError
            ElseIf dataItem.State = DataStates.PSFDS_ERROR OrElse
                   dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse
                   dataItem.State = DataStates.PSFDS_NOTSET Then
                ' Items in error, unavailable or not-set states are rejected with 1063 before any
                ' type-specific check runs.
                Errors.LogError(1063, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            Else
                CheckObjectUpdateableState(dataItem)

                ' Items that already passed are not checked again, which also stops repeated work
                ' when the same child is reached more than once.
                If dataItem.Validated Then
                    Return StatusUpdateResult.OK
                Else
                    ' Starts as FatalError, so an unknown data type fails after logging 1044.
                    Dim UpdateResult As StatusUpdateResult = StatusUpdateResult.FatalError

                    Select Case dataItem.DataType
                        Case DataTypes.PSFDT_KEYLIST
                            UpdateResult = ValidateData_Keylist(dataItem)

                        Case DataTypes.PSFDT_KEYLISTKEY
                            UpdateResult = ValidateData_KeylistKey(dataItem)

                        Case DataTypes.PSFDT_KEYLISTFOLDER
                            UpdateResult = ValidateData_KeylistFolder(dataItem)

                        Case Else
                            Errors.LogError(1044, dataItem.DataType)
                    End Select

                    ' Validated is set only on OK, so an item that failed is checked again on the
                    ' next call.
                    dataItem.Validated = UpdateResult = StatusUpdateResult.OK
                    Return UpdateResult
                End If
            End If
        Finally
            Errors.EndUse()
        End Try

    End Function

End Class
