' Saves keylists, their keys and their folder trees by writing rows to M_KEYLIST for headers and
' D_KEYLISTKEY for both keys and folders, where the FOLDER column is 0 for keys and 1 for folders.
' The public UpdateData methods take either a list or a single item, check access, validate, and
' pass each item to a state dispatcher that routes it to an Add, Update or Delete method. Folder
' methods recurse through child folders and keys, and each child reads its parent folder's
' database ID from the parent item's slot 0. Every method wraps its work in
' Errors.BeginUse/EndUse, and only the InternalUpdateData entry points call CompleteTransaction.
Imports System
Imports System.EnterpriseServices
Imports System.Linq
Imports MELRETIX.Utilities
Imports System.Collections.Generic

''' <summary>
''' Under EnterpriseServices, Transaction(Required) runs each call inside a COM+ transaction and
''' joins the caller's transaction when there is one. CompleteTransaction in the entry points then
''' votes on the outcome of that shared transaction.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
<Transaction(TransactionOption.Required)>
<MELRETIXContext>
Public Class PSFBO_Keylists
    Inherits PSFBO_Keylists_Base
    Implements IPSFBO_Keylists

    ''' <summary>
    ''' Routes a keylist item by its State: NEW goes to Add_Keylist, OK goes to Update_Keylist and
    ''' FORDELETION goes to Delete_Keylist. Any other state runs none of the three and leaves sur at
    ''' OK, so the item is still marked OK and reset below.
    ''' </summary>
    Private Function UpdateData_Keylist(ByVal keylistDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            ' An unmodified item returns OK with no database work and keeps its state.
            If Not keylistDataItem.Modified Then
                Return sur
            End If
            Select Case keylistDataItem.State
                Case DataStates.PSFDS_NEW
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, Add_Keylist(keylistDataItem))
                Case DataStates.PSFDS_OK
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, Update_Keylist(keylistDataItem))
                Case DataStates.PSFDS_FORDELETION
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, Delete_Keylist(keylistDataItem))
            End Select
            ' The item is reset only on success. After a failure it keeps its state and pending
            ' changes, so a later save sees them again.
            If sur = MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                keylistDataItem.State = DataStates.PSFDS_OK
                keylistDataItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function

    ''' <summary>
    ''' Same dispatch as UpdateData_Keylist, but for a key item. The keylist code and parent folder
    ''' are passed through only to Add_KeylistKey, because updates and deletes locate the row by ID
    ''' instead.
    ''' </summary>
    Private Function UpdateData_KeylistKey(ByVal keyDataItem As IPSFNetDataItem,
                                           ByVal keylistName As String, ByVal parentFolderDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            If Not keyDataItem.Modified Then
                Return sur
            End If
            Select Case keyDataItem.State
                Case DataStates.PSFDS_NEW
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, Add_KeylistKey(keyDataItem, keylistName, parentFolderDataItem))
                Case DataStates.PSFDS_OK
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, Update_KeylistKey(keyDataItem))
                Case DataStates.PSFDS_FORDELETION
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, Delete_KeylistKey(keyDataItem))
            End Select
            If sur = MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                keyDataItem.State = DataStates.PSFDS_OK
                keyDataItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function

    ''' <summary>
    ''' Used for keys directly under a keylist, so the parent is Nothing and the key is stored with
    ''' no parent folder.
    ''' </summary>
    Private Function UpdateData_KeylistKey(ByVal keyDataItem As IPSFNetDataItem,
                                           ByVal keylistName As String) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Return UpdateData_KeylistKey(keyDataItem, keylistName, Nothing)
    End Function

    ''' <summary>
    ''' Used when a key item is saved on its own. With an empty code, Add_KeylistKey keeps whatever
    ''' code is already in slot 0.
    ''' </summary>
    Private Function UpdateData_KeylistKey(ByVal keyDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Return UpdateData_KeylistKey(keyDataItem, String.Empty, Nothing)
    End Function

    ''' <summary>
    ''' Inserts one key row. Slot 0 holds the keylist code, slot 1 the key, slots 2 to 5 the title,
    ''' number, value and text, and slot 6 the company ID. The parent folder's slot 0 must already
    ''' hold that folder's database ID.
    ''' </summary>
    Private Function Add_KeylistKey(ByVal keyDataItem As IPSFNetDataItem,
                                    ByVal keylistCode As String, ByVal parentFolderDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            ' A non-blank code from the caller overwrites slot 0 and is then read back, so the
            ' item and the inserted row agree. A blank code leaves slot 0 as it is.
            If Not String.IsNullOrWhiteSpace(keylistCode) Then
                keyDataItem.ISV(0, keylistCode)
            End If
            keylistCode = CUtils.DataValueAsStr(keyDataItem, 0)
            Dim keylistKey As String = CUtils.DataValueAsStr(keyDataItem, 1)
            ' Integer.MinValue means "no parent folder". CheckKeylist receives this value and so
            ' does the PARENT_NODE_ID parameter.
            Dim parendNodeId As Integer = Integer.MinValue
            If parentFolderDataItem IsNot Nothing Then
                parendNodeId = CUtils.DataValueAsInt(parentFolderDataItem, 0)
            End If

            ' The insert is refused unless the check answers DoesNotExist, so an uncertain
            ' answer also blocks it. The check is scoped to the active company and the parent
            ' node.
            If CheckKeylist(keylistCode, keylistKey,
                            ContextUtilities.Session.ActiveCompanyId, parendNodeId) <> MELRETIXBusinessObjectBase.IsInUse.DoesNotExist Then
                Errors.LogError(2610, keylistCode, keylistKey)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
                Return sur
            End If

            ' Number and value default to 0 when blank, while text, parent and company go through
            ' AddParameterN.
            Using hlp As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                hlp.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                hlp.AddTable("[D_KEYLISTKEY]")
                hlp.AddValue("[KEYLIST]", hlp.AddParameter(keylistCode))
                hlp.AddValue("[KEYLISTKEY]", hlp.AddParameter(keylistKey))
                hlp.AddValue("[TITLE]", hlp.AddParameter(CUtils.DataValueAsStr(keyDataItem, 2)))
                hlp.AddValue("[KEYLISTNUMBER]", hlp.AddParameter(CUtils.DataValueAsInt(keyDataItem, 3, 0)))
                hlp.AddValue("[KEYLISTVALUE]", hlp.AddParameter(CUtils.DataValueAsDecimal(keyDataItem, 4, 0D)))
                hlp.AddValue("[KEYLISTTEXT]", hlp.AddParameterN(CUtils.DataValueAsStr(keyDataItem, 5)), True)
                hlp.AddValue("[PARENT_NODE_ID]", hlp.AddParameterN(parendNodeId))
                ' FOLDER = 0 marks this row as a key. Add_KeylistFolder writes 1 into the same
                ' table.
                hlp.AddValue("[FOLDER]", hlp.AddParameter(0))
                ' A missing company ID reads as Integer.MinValue, the same "absent" default used
                ' for the parent node.
                hlp.AddValue("[COMPANY_ID]", hlp.AddParameterN(CUtils.DataValueAsInt(keyDataItem, 6, Integer.MinValue)))
                MELRETIXBusinessObjectBase.ExecQuery(hlp)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function

    ''' <summary>
    ''' Always returns OK. It writes only when DataChanged, and then only title, number, value and
    ''' text. KEYLIST, KEYLISTKEY, parent and company keep their inserted values.
    ''' </summary>
    Private Function Update_KeylistKey(ByVal keyDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Try
            Errors.BeginUse()
            If keyDataItem.DataChanged Then
                Using hlp As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    hlp.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    hlp.AddTable("[D_KEYLISTKEY]")
                    ' The row is found by its database ID in slot 7, not by keylist and key.
                    hlp.AddStatementPredicate("[ID]=" & hlp.AddParameter(CUtils.DataValueAsInt(keyDataItem, 7)))
                    hlp.AddValue("[TITLE]", hlp.AddParameter(CUtils.DataValueAsStr(keyDataItem, 2)))
                    hlp.AddValue("[KEYLISTNUMBER]", hlp.AddParameter(CUtils.DataValueAsInt(keyDataItem, 3, 0)))
                    hlp.AddValue("[KEYLISTVALUE]", hlp.AddParameter(CUtils.DataValueAsDecimal(keyDataItem, 4, 0)))
                    hlp.AddValue("[KEYLISTTEXT]", hlp.AddParameterN(CUtils.DataValueAsStr(keyDataItem, 5)))
                    MELRETIXBusinessObjectBase.ExecQuery(hlp)
                End Using
            End If
        Finally
            Errors.EndUse()
        End Try
        Return MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    End Function

    ''' <summary>
    ''' Deletes one key row by the ID in slot 7 after checking the key is not in use.
    ''' </summary>
    Private Function Delete_KeylistKey(ByVal keyListKeyItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            Dim key As String = CUtils.DataValueAsStr(keyListKeyItem, 0)
            Dim keylist As String = CUtils.DataValueAsStr(keyListKeyItem, 1)
            ' Only DefinitelyInUse blocks the delete and logs 2611. Any other answer from
            ' CheckKeylist lets the row be removed.
            If CheckKeylist(key, keylist) = MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse Then
                Errors.LogError(2611, key, keylist)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
                Return sur
            End If

            Using hlp As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                hlp.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                hlp.AddTable("[D_KEYLISTKEY]")
                ' Keys and folders share this table, so the ID predicate alone picks the exact
                ' row.
                hlp.AddStatementPredicate("[ID]=" & hlp.AddParameter(CUtils.DataValueAsInt(keyListKeyItem, 7)))
                MELRETIXBusinessObjectBase.ExecQuery(hlp)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function

    ''' <summary>
    ''' Inserts the keylist header, then saves its top-level keys and, for a hierarchical keylist,
    ''' its folder tree. Every child gets this keylist's code from slot 0.
    ''' </summary>
    Private Function Add_Keylist(ByVal keyListDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            ' Slot 2 is the hierarchical flag. Slot 0 is the keylist code and slot 1 its title.
            Dim hierarchical As Boolean = CUtils.DataValueAsBoolean(keyListDataItem, 2)
            Dim keylist As String = CUtils.DataValueAsStr(keyListDataItem, 0)
            If CheckKeylist(keylist) <> MELRETIXBusinessObjectBase.IsInUse.DoesNotExist Then
                Errors.LogError(2612, keylist)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
                Return sur
            End If

            Using hdr As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                hdr.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                hdr.AddTable("[M_KEYLIST]")
                hdr.AddValue("[KEYLIST]", hdr.AddParameter(keylist))
                hdr.AddValue("[TITLE]", hdr.AddParameter(CUtils.DataValueAsStr(keyListDataItem, 1)))
                hdr.AddValue("[HIERARCHICAL]", hdr.AddParameter10(hierarchical))
                MELRETIXBusinessObjectBase.ExecQuery(hdr)
            End Using

            ' All key children are processed even after one fails. SetUpdateResult folds each
            ' child's result into sur.
            For Each item As IPSFNetDataItem In keyListDataItem.AssocList(DataTypes.PSFDT_KEYLISTKEY)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistKey(item, keylist))
            Next
            ' Folders are saved only when the keylist is hierarchical and all keys succeeded. For
            ' a flat keylist, folder children are ignored.
            If hierarchical AndAlso sur = MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                For Each item As IPSFNetDataItem In keyListDataItem.AssocList(DataTypes.PSFDT_KEYLISTFOLDER)
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistFolder(item, keylist, Nothing))
                Next
            End If
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function
    ''' <summary>
    ''' Rewrites only the title, and only when DataChanged. HIERARCHICAL is not updated, so it keeps
    ''' the value written at insert. The children are walked whether or not the header changed.
    ''' </summary>
    Private Function Update_Keylist(ByVal keyListDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            Dim keylist As String = CUtils.DataValueAsStr(keyListDataItem, 0)
            Dim hierarchical As Boolean = CUtils.DataValueAsBoolean(keyListDataItem, 2)
            If keyListDataItem.DataChanged Then
                Using hdr As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    hdr.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    hdr.AddTable("[M_KEYLIST]")
                    hdr.AddStatementPredicate("[KEYLIST]=" & hdr.AddParameter(keylist))
                    hdr.AddValue("[TITLE]", hdr.AddParameter(CUtils.DataValueAsStr(keyListDataItem, 1)))
                    MELRETIXBusinessObjectBase.ExecQuery(hdr)
                End Using
            End If

            ' Children are still dispatched by their own state, so new, changed and deleted keys
            ' under an unchanged header are saved too.
            For Each item As IPSFNetDataItem In keyListDataItem.AssocList(DataTypes.PSFDT_KEYLISTKEY)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistKey(item, keylist))
            Next
            If hierarchical AndAlso sur = MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                For Each item As IPSFNetDataItem In keyListDataItem.AssocList(DataTypes.PSFDT_KEYLISTFOLDER)
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistFolder(item, keylist, Nothing))
                Next
            End If
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function
    ''' <summary>
    ''' Deletes the header and all of its key rows, after marking the in-memory key items deleted.
    ''' </summary>
    Private Function Delete_Keylist(ByVal keyListItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            ' Marking the key items deleted keeps the in-memory list consistent. The database rows
            ' themselves are removed by the bulk DELETE on KEYLIST below, not one by one.
            keyListItem.AssocList(DataTypes.PSFDT_KEYLISTKEY).MarkAllDeleted()
            Dim keylist As String = CUtils.DataValueAsStr(keyListItem, 0)
            ' The keylist is deleted only when the check returns something other than
            ' DoesNotExist. Otherwise 2609 is logged and nothing is removed.
            If CheckKeylist(keylist) = MELRETIXBusinessObjectBase.IsInUse.DoesNotExist Then
                Errors.LogError(2609, keylist)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
                Return sur
            End If
            Using hdl As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                hdl.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                hdl.AddTable("[M_KEYLIST]")
                hdl.AddStatementPredicate("[KEYLIST]=" & hdl.AddParameter(keylist))

                ' Both DELETE statements are queued on the same helper and run by one ExecQuery
                ' call. The second removes every D_KEYLISTKEY row with this keylist code, which
                ' includes folder rows.
                hdl.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                hdl.AddTable("[D_KEYLISTKEY]")
                hdl.AddStatementPredicate("[KEYLIST]=" & hdl.AddParameter(keylist))
                MELRETIXBusinessObjectBase.ExecQuery(hdl)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function

    ''' <summary>
    ''' Same state dispatch as for keys, but for a folder item. The parent folder is passed only to
    ''' Add_KeylistFolder, because the other operations find the folder by its own ID.
    ''' </summary>
    Private Function UpdateData_KeylistFolder(ByVal folderDataItem As IPSFNetDataItem,
                                              ByVal keyListCode As String, ByVal parentFolderDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            If Not folderDataItem.Modified Then
                Return sur
            End If
            Select Case folderDataItem.State
                Case DataStates.PSFDS_NEW
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, Add_KeylistFolder(folderDataItem, keyListCode, parentFolderDataItem))
                Case DataStates.PSFDS_OK
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, Update_KeylistFolder(folderDataItem, keyListCode))
                Case DataStates.PSFDS_FORDELETION
                    MELRETIXBusinessObjectBase.SetUpdateResult(sur, Delete_KeylistFolder(folderDataItem))
            End Select
            If sur = MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                folderDataItem.State = DataStates.PSFDS_OK
                folderDataItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function

    ''' <summary>
    ''' Inserts a folder row, stores its new identity in slot 0, then saves its child folders and
    ''' keys under it. For folders, slot 1 holds the keylist code, slot 2 the company, slot 3 the
    ''' title and slot 4 an optional explicit key.
    ''' </summary>
    Private Function Add_KeylistFolder(ByVal folderDataItem As IPSFNetDataItem,
                                       ByVal keyListCode As String, ByVal parentFolderDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()

            ' As with keys, a non-blank caller code overwrites the item's own code, here in slot 1
            ' rather than slot 0.
            If Not String.IsNullOrWhiteSpace(keyListCode) Then
                folderDataItem.ISV(1, keyListCode)
            End If
            keyListCode = CUtils.DataValueAsStr(folderDataItem, 1)

            Using hdF As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                hdF.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                hdF.AddTable("[D_KEYLISTKEY]")
                hdF.AddValue("[KEYLIST]", hdF.AddParameter(keyListCode))
                hdF.AddValue("[FOLDER]", hdF.AddParameter(1))
                ' The folder key is built by GenerateFolderKey, so a folder item needs no key of
                ' its own.
                hdF.AddValue("[KEYLISTKEY]", hdF.AddParameter(GenerateFolderKey(folderDataItem)))
                ' A top-level folder gets a literal NULL parent. A nested folder gets the parent's
                ' slot 0 ID, which the parent's own insert has already filled.
                If parentFolderDataItem IsNot Nothing Then
                    hdF.AddValue("[PARENT_NODE_ID]", hdF.AddParameter(CUtils.DataValueAsInt(parentFolderDataItem, 0)))
                Else
                    hdF.AddValue("[PARENT_NODE_ID]", "NULL")
                End If
                hdF.AddValue("[TITLE]", hdF.AddParameter(CUtils.DataValueAsStr(folderDataItem, 3)))
                hdF.AddValue("[KEYLISTNUMBER]", hdF.AddParameter(0))
                hdF.AddValue("[KEYLISTVALUE]", hdF.AddParameter(0D))
                hdF.AddValue("[KEYLISTTEXT]", hdF.AddParameter("Folder"))
                hdF.AddValue("[COMPANY_ID]", hdF.AddParameterN(CUtils.DataValueAsInt(folderDataItem, 2, Integer.MinValue)))
                ' SelectIdentity makes ExecQuery return the new row's ID. Writing that ID into
                ' slot 0 before the child loops is what gives nested folders and keys their
                ' PARENT_NODE_ID.
                hdF.SelectIdentity()
                Dim newFolderId As Integer = MELRETIXBusinessObjectBase.ExecQuery(hdF)
                folderDataItem.ISV(0, newFolderId)
            End Using

            'Do children
            For Each item As IPSFNetDataItem In folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTFOLDER)
                ' Child folders run before keys, and each receives this folder as its parent. A
                ' failing child does not stop its siblings.
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistFolder(item, keyListCode, folderDataItem))
            Next
            For Each item As IPSFNetDataItem In folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTKEY)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistKey(item, keyListCode, folderDataItem))
            Next
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function

    ''' <summary>
    ''' Updates only the folder title by its slot 0 ID, then walks its children. New children
    ''' receive this folder's existing ID as their parent.
    ''' </summary>
    Private Function Update_KeylistFolder(ByVal folderDataItem As IPSFNetDataItem,
                                          ByVal keyListCode As String) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()

            ' A blank code falls back to the folder's own slot 1, so children still get a keylist
            ' code.
            If String.IsNullOrWhiteSpace(keyListCode) Then
                keyListCode = CUtils.DataValueAsStr(folderDataItem, 1)
            End If

            If folderDataItem.DataChanged Then
                Using hdF As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    hdF.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    hdF.AddTable("[D_KEYLISTKEY]")
                    hdF.AddStatementPredicate("[ID]=" & hdF.AddParameter(CUtils.DataValueAsInt(folderDataItem, 0)))
                    hdF.AddValue("[TITLE]", hdF.AddParameter(CUtils.DataValueAsStr(folderDataItem, 3)))
                    MELRETIXBusinessObjectBase.ExecQuery(hdF)
                End Using
            End If
            'Do children
            For Each item As IPSFNetDataItem In folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTFOLDER)
                ' Passing this folder as the parent lets any new descendant read its ID from slot
                ' 0.
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistFolder(item, keyListCode, folderDataItem))
            Next
            For Each item As IPSFNetDataItem In folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTKEY)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistKey(item, keyListCode, folderDataItem))
            Next

        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function

    ''' <summary>
    ''' Deletes a folder depth-first: all child folders, then all keys, then the folder row itself.
    ''' It stops before the folder row if any child delete fails.
    ''' </summary>
    Private Function Delete_KeylistFolder(ByVal folderDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Try
            Errors.BeginUse()

            Dim keyListCode As String = CUtils.DataValueAsStr(folderDataItem, 1)

            'Remove Children
            folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTFOLDER).MarkAllDeleted()
            ' Marking the children deleted makes the state dispatcher send each one to
            ' Delete_KeylistFolder, which repeats this for each subtree.
            For Each item As IPSFNetDataItem In folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTFOLDER)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistFolder(item, keyListCode, folderDataItem))
            Next

            ' The folder row is kept when a child folder could not be deleted, so no row is left
            ' pointing to a missing parent.
            If sur <> MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                Return sur
            End If

            'Remove KeylistKeys
            folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTKEY).MarkAllDeleted()
            For Each item As IPSFNetDataItem In folderDataItem.AssocList(DataTypes.PSFDT_KEYLISTKEY)
                MELRETIXBusinessObjectBase.SetUpdateResult(sur, UpdateData_KeylistKey(item, keyListCode, folderDataItem))
            Next

            If sur <> MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                Return sur
            End If

            ' Slot 0 holds the folder's database ID, the same value that its children stored as
            ' their parent.
            Dim folderId As Integer = CUtils.DataValueAsInt(folderDataItem, 0)

            Using hdF As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                hdF.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                hdF.AddTable("[D_KEYLISTKEY]")
                hdF.AddStatementPredicate("[ID]=" & hdF.AddParameter(folderId))
                MELRETIXBusinessObjectBase.ExecQuery(hdF)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return sur
    End Function

    ''' <summary>
    ''' Slot 4 is used as the key when it is not blank. Otherwise the key is slot 2 joined with the
    ''' upper-cased title from slot 3, with spaces removed and cut to 6 characters, then
    ''' Environment.TickCount appended with its leading characters dropped so the whole fits in 12.
    ''' For example, "7" and "main group" give "7MAING"; with tick count 123456789 only the last
    ''' 6 digits are kept, giving "7MAING456789".
    ''' </summary>
    Private Shared Function GenerateFolderKey(ByVal folderDataItem As IPSFNetDataItem) As String
        ' An explicit key in slot 4 is returned as it is, with no length limit or space removal.
        Dim fk As String = CUtils.DataValueAsStr(folderDataItem, 4)
        If String.IsNullOrWhiteSpace(fk) Then
            Dim tmp As String = String.Join(String.Empty, {CUtils.DataValueAsStr(folderDataItem,
                                                       2),
                                                       CUtils.MakeUpper(CUtils.DataValueAsStr(folderDataItem, 3))})
            If tmp.Contains(" ") Then
                tmp = tmp.Replace(" ", String.Empty)
            End If
            If tmp.Length > 6 Then
                tmp = tmp.Substring(0, 6)
            End If
            ' Invariant culture keeps the digits independent of the server's locale. TickCount is
            ' an Int32 and can be negative, in which case a minus sign may enter the key.
            Dim ticks As String = Environment.TickCount.ToString(Globalization.CultureInfo.InvariantCulture)
            ' When the prefix is short, the whole tick count fits. For example, "7A" with ticks
            ' 123456789 gives 2 + 9 = 11 characters, which is not over 12, so the key is
            ' "7A123456789".
            If tmp.Length + ticks.Length > 12 Then
                ticks = ticks.Substring(tmp.Length + ticks.Length - 12)
            End If
            tmp += ticks
            fk = tmp
        End If
        Return fk
    End Function


    ''' <summary>
    ''' COM-visible entry point for a list. The cast does not change the type, so this passes
    ''' straight through to InternalUpdateData.
    ''' </summary>
    <AutoComplete>
    Public Function UpdateData(ByVal dataList As IPSFNetDataList
              ) As MELRETIXBusinessObjectBase.StatusUpdateResult Implements IPSFBO_Keylists.UpdateData
        Return InternalUpdateData(DirectCast(dataList, IPSFNetDataList))
    End Function

    Protected Overrides Function InternalUpdateData(ByVal dataList As IPSFNetDataList
                                     ) As MELRETIXBusinessObjectBase.StatusUpdateResult
        ' cleanLeave is the single success vote passed to CompleteTransaction in Finally. Every
        ' failure path must clear it before returning.
        Dim cleanLeave As Boolean = True
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult
        Errors.BeginUse()
        Try
            If Not CheckUpdateAccess("PSFBO_Keylists.UpdateData(List)") Then
                cleanLeave = False
                Return MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
            End If

            ' A missing list logs 1041 and aborts the transaction.
            If dataList Is Nothing Then
                Errors.LogError(1041)
                cleanLeave = False
                Return MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
            End If

            ' An empty list returns OK with cleanLeave still True, so the transaction completes as
            ' successful with nothing written.
            If dataList.Count = 0 Then
                Return MELRETIXBusinessObjectBase.StatusUpdateResult.OK
            End If

            ' The whole list is validated before any item is written, so a validation failure
            ' writes nothing.
            sur = ValidateData(dataList)
            If sur <> MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                cleanLeave = False
            End If

            If cleanLeave Then
                For i As Integer = 0 To dataList.Count - 1
                    ' Each item goes through the public single-item UpdateData, which runs its own
                    ' checks and its own CompleteTransaction vote. The loop stops at the first
                    ' failure, and sur then holds that failure.
                    sur = UpdateData(dataList.Item(i))
                    If sur <> MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                        cleanLeave = False
                        Exit For
                    End If
                Next
            End If
            Return sur
        Finally
            Errors.EndUse()
            ' The vote is taken after Errors.EndUse. False is passed for a denied access check, a
            ' null list, a validation failure or a failing item.
            MELRETIXBusinessObjectBase.CompleteTransaction(cleanLeave)
        End Try
    End Function

    ''' <summary>
    ''' UpdateData: Updates the DB based upon the contents of the DataObject.
    ''' </summary>
    <AutoComplete>
    Public Function UpdateData(ByVal dataItem As IPSFNetDataItem
                  ) As MELRETIXBusinessObjectBase.StatusUpdateResult Implements IPSFBO_Keylists.UpdateData
        Return InternalUpdateData(DirectCast(dataItem, IPSFNetDataItem))
    End Function

    ''' <summary>
    ''' Saves a single keylist or key item after checks on null, session, state, modification,
    ''' access and validation, then dispatches by data type.
    ''' </summary>
    <AutoComplete>
    Protected Overrides Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem
                  ) As MELRETIXBusinessObjectBase.StatusUpdateResult
        ' sur starts as FatalError, so any return before it is set to OK votes to abort. For
        ' example, a denied access check returns with cleanLeave True but sur FatalError, and
        ' CompleteTransaction receives False.
        Dim sur As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
        Dim cleanLeave As Boolean = True
        Try
            Errors.BeginUse()

            If dataItem Is Nothing Then
                Errors.LogError(1043)
                Return MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
            End If

            ' A missing session throws rather than returning a status. Finally still runs and
            ' votes False, because sur is still FatalError.
            If Not dataItem.HasSession Then
                Throw New MelretixNullSessionStateException(TypeName(dataItem))
            End If

            ' Items in the ERROR, UNAVAILABLE or NOTSET state are refused with 1063 and never
            ' reach the dispatch.
            If dataItem.State = DataStates.PSFDS_ERROR OrElse
             dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse
             dataItem.State = DataStates.PSFDS_NOTSET Then
                Errors.LogError(1063, dataItem.DataType, dataItem.State)
                Return MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
            End If

            MELRETIXBusinessObjectBase.CheckObjectUpdateableState(dataItem)

            ' An unmodified item is accepted as OK before the access check, so it completes the
            ' transaction without needing update rights.
            If Not dataItem.Modified Then
                sur = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
                Return sur
            End If

            If Not CheckUpdateAccess("PSFBO_Keylists.UpdateData(Item)") Then
                Return MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
            End If

            sur = ValidateData(dataItem)
            If sur <> MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then
                cleanLeave = False
            End If

            If cleanLeave Then
                sur = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
                ' Only keylists and keys can be saved directly. A folder item is saved only
                ' through its keylist or its parent folder.
                Select Case dataItem.DataType
                    Case NorriLia.DataTypes.PSFDT_KEYLIST
                        sur = UpdateData_Keylist(dataItem)
                    Case NorriLia.DataTypes.PSFDT_KEYLISTKEY
                        sur = UpdateData_KeylistKey(dataItem)
                    Case Else
                        ' Any other data type, including a folder, logs 1044 and aborts.
                        Errors.LogError(1044, dataItem.DataType)
                        sur = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                        Return sur
                End Select
            End If
            Return sur
        Finally
            ' The vote requires both a clean validation and an OK result from the dispatch. Here
            ' the vote comes before Errors.EndUse, the reverse of the list version.
            MELRETIXBusinessObjectBase.CompleteTransaction(cleanLeave AndAlso sur = MELRETIXBusinessObjectBase.StatusUpdateResult.OK)
            Errors.EndUse()
        End Try
    End Function

End Class
