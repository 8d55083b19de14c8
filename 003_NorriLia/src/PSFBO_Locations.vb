Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports MELRETIXNetDataObjects

''' <summary>
''' Saves locations and their contacts inside a COM+ transaction that is required, so calls from
''' another enlisted object join the caller's transaction instead of starting their own.
''' </summary>
<ComVisible(False), Transaction(TransactionOption.Required), MELRETIXContext()> Public Class PSFBO_Locations
    '''
    ''' Inherits from <see cref="PSFBO_Locations_Base">PSFBO_Locations_Base</see>, implements
    ''' <seealso cref="IPSFBO_Locations"/>
    ''' 
    Inherits PSFBO_Locations_Base
    Implements IPSFBO_Locations

#Region "Private methods"

    ''' <summary>
    ''' Dispatches one location to add, update or delete by its state. A state that matches no case
    ''' leaves result at OK.
    ''' </summary>
    Private Function UpdateData_Location(ByVal locationDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            ' Each BeginUse here is matched by EndUse in Finally, so early returns still close the
            ' Errors scope.
            Errors.BeginUse()
            ' An unchanged item is left as it is and counts as success.
            If Not locationDataItem.Modified Then
                'No output modifications not a failure
                Return result
            End If

            Select Case locationDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(result, Add_Location(locationDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(result, Update_Location(locationDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(result, Delete_Location(locationDataItem))
            End Select
            ' State and change flags are reset only on OK. A failed item keeps its state and
            ' flags, so the same changes are sent again on the next save.
            If result = StatusUpdateResult.OK Then
                locationDataItem.State = DataStates.PSFDS_OK
                'We have saved all the changes to the database
                locationDataItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Inserts a location row, then saves its contacts under the same code. A blank or
    ''' whitespace-only code in field 1 is replaced by a generated one before the in-use check.
    ''' </summary>
    Private Function Add_Location(ByVal locationDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Dim locationCode As String
            Errors.BeginUse()

            locationCode = CUtils.DataValueAsStr(locationDataItem, 1)
            If String.IsNullOrWhiteSpace(locationCode) Then
                locationCode = GenerateLocationCode(locationDataItem)
            End If
            ' An add goes ahead only when CheckLocation finds no such code. Any other answer
            ' refuses it, whereas a delete is refused only on DefinitelyInUse.
            If CheckLocation(locationCode) <> IsInUse.DoesNotExist Then '>Has been used previously
                Errors.LogError(1260, locationCode)
                SetUpdateResult(result, StatusUpdateResult.FatalError)
                Return result
            End If

            'go for it ....
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sqlHelper.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_LOCN))
                'insert
                sqlHelper.AddValue("[LOCATION]", sqlHelper.AddParameter(locationCode))
                sqlHelper.AddValue("[COMPANYCODE]", sqlHelper.AddParameter(ContextUtilities.Session.ActiveCompany))
                sqlHelper.AddValue("[TITLE]", sqlHelper.AddParameter(CUtils.DataValueAsStr(locationDataItem, 12)))
                sqlHelper.AddValue("[PARENT]", sqlHelper.AddParameter(CUtils.DataValueAsStr(locationDataItem, 9)))
                sqlHelper.AddValue("[NAME]", sqlHelper.AddParameter(CUtils.DataValueAsStr(locationDataItem, 6)))
                sqlHelper.AddValue("[NOMINAL]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 8)), True)
                sqlHelper.AddValue("[ACCOUNT]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 2)), True)
                sqlHelper.AddValue("[DELIVERYADDRESS]", sqlHelper.AddParameter(CUtils.DataValueAsStr(locationDataItem, 4)))
                sqlHelper.AddValue("[CONTACT]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 3)), True)
                sqlHelper.AddValue("[DELIVERYDETAILS]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 5)), True)
                sqlHelper.AddValue("[ROUTE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 10)), True)
                sqlHelper.AddValue("[TAXTYPE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 11)), True)
                sqlHelper.AddValue("[VAT_NOMINAL_ID]", sqlHelper.AddParameterN(CUtils.DataValueAsInt(locationDataItem, 13, Integer.MinValue)))

                ' Because SelectIdentity is added to the batch, the value ExecQuery returns is
                ' taken as the new row's ID. It is stored in field 0, and later updates and
                ' deletes of this location match on that field.
                sqlHelper.SelectIdentity()

                Dim newID As Integer = ExecQuery(sqlHelper)
                locationDataItem.ISV(0, newID)
            End Using

            ' Contacts are saved only after the location row is inserted, and they are given
            ' locationCode. When the code was generated above, that generated value is the one
            ' they get, not the blank field 1.
            For Each contactDataItem As IPSFNetDataItem In locationDataItem.AssocList(DataTypes.PSFDT_CONTACT)
                SetUpdateResult(result, UpdateData_Contact(locationCode, contactDataItem))
            Next contactDataItem

        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    Private Function Update_Location(ByVal locationDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Dim locationCode As String
        Try
            Errors.BeginUse()

            ' The location row is rewritten only when one of its own values changed. The contact
            ' loop below still runs, because the item can count as modified through a contact
            ' change alone.
            If locationDataItem.DataChanged Then 'set if any property value has changed

                'Execute SQL to update Location
                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    sqlHelper.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_LOCN))
                    ' The row is matched on ID. LOCATION and COMPANYCODE are not in the SET list,
                    ' so a changed field 1 is not written back, while the contacts below are still
                    ' keyed with the field 1 value.
                    sqlHelper.AddStatementPredicate("[ID]=" & sqlHelper.AddParameter(CUtils.DataValueAsInt(locationDataItem, 0, Integer.MinValue)))
                    sqlHelper.AddValue("[TITLE]", sqlHelper.AddParameter(CUtils.DataValueAsStr(locationDataItem, 12)))
                    sqlHelper.AddValue("[PARENT]", sqlHelper.AddParameter(CUtils.DataValueAsStr(locationDataItem, 9)))
                    sqlHelper.AddValue("[NAME]", sqlHelper.AddParameter(CUtils.DataValueAsStr(locationDataItem, 6)))
                    sqlHelper.AddValue("[NOMINAL]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 8)))
                    sqlHelper.AddValue("[ACCOUNT]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 2)))
                    sqlHelper.AddValue("[DELIVERYADDRESS]", sqlHelper.AddParameter(CUtils.DataValueAsStr(locationDataItem, 4)))
                    sqlHelper.AddValue("[CONTACT]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 3)))
                    sqlHelper.AddValue("[DELIVERYDETAILS]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 5)))
                    sqlHelper.AddValue("[ROUTE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 10)))
                    sqlHelper.AddValue("[TAXTYPE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(locationDataItem, 11)))
                    sqlHelper.AddValue("[VAT_NOMINAL_ID]", sqlHelper.AddParameterN(CUtils.DataValueAsInt(locationDataItem, 13, Integer.MinValue)))
                    ExecQuery(sqlHelper)
                End Using
            End If

            locationCode = CUtils.DataValueAsStr(locationDataItem, 1)

            'Update the contact records associated with this Location data item.
            For Each contactItem As IPSFNetDataItem In locationDataItem.AssocList(DataTypes.PSFDT_CONTACT)
                SetUpdateResult(result, UpdateData_Contact(locationCode, contactItem))
            Next contactItem
        Finally
            Errors.EndUse()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes a location together with its contacts, but only after the in-use check. On success
    ''' the caller marks the item OK and resets it.
    ''' </summary>
    Private Function Delete_Location(ByVal locationDataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()

            Dim locationcode As String = CUtils.DataValueAsStr(locationDataItem, 1)

            ' Only DefinitelyInUse blocks the delete, so any other answer from CheckLocation lets
            ' the cascade below run.
            If CheckLocation(locationcode) = IsInUse.DefinitelyInUse Then
                Errors.LogError(1259, locationcode)
                SetUpdateResult(result, StatusUpdateResult.FatalError)
                Return result
            End If

            ' Also need to delete all sub-locations and their contacts!
            ' Since with V6 Enterprise parenting MUST be tree-like (ie parents cannot have parents)
            ' we have what can be expressed as a simple 2-level structure in any organisation.
            ' If we wish to delete a location then 2 things need to happen.
            ' 1) All contacts associated with the location need to be deleted
            ' 2) All sub-locations are then found and contacts deleted and then the sub-locations themselves.
            ' Having done all this the original parent location can be deleted.
            ' This must all be done under the control of a single transaction.
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)


                'Implement cascading deletes.
                With sqlHelper
                    ' All DELETE statements go into one helper and run in a single ExecQuery.
                    ' Contacts of the sub-locations are removed first, then the sub-locations,
                    ' then contacts filed under this location code, then the location row itself,
                    ' matched by ID from field 0.
                    .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    .AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_CONT))
                    .AddStatementPredicate("[LOCATION] IN (SELECT [LOCATION] FROM [" & ContextUtilities.Session.ActiveDatabase & "].." & MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_LOCN) & " WHERE [PARENT]=" & .AddParameter(locationcode) & " AND [COMPANYCODE]=" & .AddParameter(ContextUtilities.Session.ActiveCompany) & ")")
                    .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    .AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_LOCN))
                    .AddStatementPredicate("[PARENT]=" & .AddParameter(locationcode) & " AND [COMPANYCODE]=" & .AddParameter(ContextUtilities.Session.ActiveCompany))
                    .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    .AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_CONT))
                    .AddStatementPredicate("[LOCATION]=" & .AddParameter(locationcode))
                    .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    .AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_LOCN))
                    .AddStatementPredicate("[ID]=" & .AddParameter(CUtils.DataValueAsInt(locationDataItem, 0, Integer.MinValue)))
                End With

                ExecQuery(sqlHelper)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Dispatches one contact by its state and resets it only on OK. The result is merged into the
    ''' parent location's result through SetUpdateResult.
    ''' </summary>
    Private Function UpdateData_Contact(ByVal locationCode As String, ByVal contactDataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            If Not contactDataItem.Modified Then
                'No output modifications not a failure
                Return result
            End If

            '<UPD23252 date=2008.06.23>
            ' First time a contact is added for a new parent fascia, the parent fascia code
            ' hasn't been put in the contact data item. The code in the case statement below
            ' writes the property value to the database, but, as that's all items and related
            ' properties, the property is still showing as modified !
            contactDataItem.ISV(0, locationCode)
            '</UPD23252>

            Select Case contactDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(result, Add_Contact(contactDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(result, Update_Contact(contactDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(result, Delete_Contact(contactDataItem))
            End Select

            If result = StatusUpdateResult.OK Then
                contactDataItem.State = DataStates.PSFDS_OK
                'We have saved all the changes to the database
                contactDataItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Adds a contact row keyed by its parent code in field 0 and its contact code in field 1. A
    ''' blank contact code is generated within that parent.
    ''' </summary>
    Private Function Add_Contact(ByVal contactDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Dim contactCode As String
            Dim parentCode As String

            Errors.BeginUse()

            contactCode = CUtils.DataValueAsStr(contactDataItem, 1)
            parentCode = CUtils.DataValueAsStr(contactDataItem, 0)
            If String.IsNullOrWhiteSpace(contactCode) Then
                contactCode = GenerateContactCode(parentCode, contactDataItem)
            End If
            ' Uniqueness is checked per parent and contact code pair. Exit Try still runs the
            ' Finally block, and FatalError is then returned.
            If CheckContact(parentCode, contactCode) <> IsInUse.DoesNotExist Then '>Has been used previously
                Errors.LogError(1261, parentCode, contactCode)
                SetUpdateResult(result, StatusUpdateResult.FatalError)
                Exit Try
            End If

            'go for it ....
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sqlHelper.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_CONT))

                sqlHelper.AddValue("[LOCATION]", sqlHelper.AddParameter(parentCode))
                sqlHelper.AddValue("[CONTACTCODE]", sqlHelper.AddParameter(contactCode))
                sqlHelper.AddValue("[FORENAMES]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 5)), True)
                sqlHelper.AddValue("[SURNAME]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 8)), True)
                sqlHelper.AddValue("[PERSONTITLE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 7)), True)
                sqlHelper.AddValue("[DEPARTMENT]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 2)), True)
                sqlHelper.AddValue("[OFFICE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 6)), True)
                sqlHelper.AddValue("[TELEPHONE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 9)), True)
                sqlHelper.AddValue("[FAXNO]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 4)), True)
                sqlHelper.AddValue("[EMAIL]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 3)), True)

                ExecQuery(sqlHelper)
            End Using

        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    Private Function Update_Contact(ByVal contactDataItem As IPSFNetDataItem) As StatusUpdateResult
        Try
            Errors.BeginUse()
            Dim contactcode As String
            Dim locationCode As String
            contactcode = CUtils.DataValueAsStr(contactDataItem, 1)
            locationCode = CUtils.DataValueAsStr(contactDataItem, 0)
            If contactDataItem.DataChanged Then 'set if any property value has changed

                'Execute SQL to update item
                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    sqlHelper.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_CONT))

                    ' Contacts are matched on the location and contact code pair, and neither key
                    ' column is in the SET list.
                    sqlHelper.AddStatementPredicate(String.Format("[LOCATION]={0} AND [CONTACTCODE]={1}", sqlHelper.AddParameter(locationCode), sqlHelper.AddParameter(contactcode)))
                    sqlHelper.AddValue("[FORENAMES]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 5)))
                    sqlHelper.AddValue("[SURNAME]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 8)))
                    sqlHelper.AddValue("[PERSONTITLE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 7)))
                    sqlHelper.AddValue("[DEPARTMENT]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 2)))
                    sqlHelper.AddValue("[OFFICE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 6)))
                    sqlHelper.AddValue("[TELEPHONE]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 9)))
                    sqlHelper.AddValue("[FAXNO]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 4)))
                    sqlHelper.AddValue("[EMAIL]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(contactDataItem, 3)))

                    ExecQuery(sqlHelper)
                End Using
            End If
        Finally
            Errors.EndUse()
        End Try
        ' This always returns OK, so on its own an update never makes the caller's result fail.
        Return StatusUpdateResult.OK

    End Function


    Private Function Delete_Contact(ByVal contactDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            Dim contactcode As String
            Dim locationCode As String
            contactcode = CUtils.DataValueAsStr(contactDataItem, 1)
            locationCode = CUtils.DataValueAsStr(contactDataItem, 0)

            ' As with locations, only DefinitelyInUse blocks a contact delete.
            If CheckContact(locationCode, contactcode) = IsInUse.DefinitelyInUse Then
                Errors.LogError(1262, locationCode, contactcode)
                SetUpdateResult(result, StatusUpdateResult.FatalError)
                Exit Try
            End If

            'go for it ....
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlHelper.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_CONT))

                sqlHelper.AddStatementPredicate(String.Format("[LOCATION]={0} AND [CONTACTCODE]={1}", sqlHelper.AddParameter(locationCode), sqlHelper.AddParameter(contactcode)))

                ExecQuery(sqlHelper)
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

#End Region

#Region "Interface Implementation IPSFBO (protected methods for MELRETIXBusinessObject)"
    ''' -----------------------------------------------------------------------------
    ''' Project	 : PSFBO_Locations
    ''' Class	 : PSFBO_Locations
    ''' Method	 : InternalUpdateData(List)
    ''' 
    ''' Description: This method has the distinction that it can call the same or
    '''               another business object method to perform further processing.
    '''              if this happens the methods must be carefully structured
    '''              in respect of which bo issues the database connection and
    '''              which one normally sets non-fatal errors back to the outer
    '''               interface.
    ''' <param name="dataList"></param>
    ''' <returns>StatusUpdateResult.Error if te update fails else .OK, .Error_Warning,
    ''' .Error_Info</returns>
    ''' <remarks>
    ''' 1) Where a public interface method returns a value, all errors should be
    ''' returned in this value, and not added to the Errors collection. (The caller
    ''' will simply discard the value it they don't want it.)
    ''' Conversely all updatexxx methods MUST add any errors to the Errors collection
    ''' and not return any error value - as the errors as reported via the setting
    ''' of the state of the data item(list) passed to it.
    ''' 
    ''' ADDITIONAL COMMENTS .. (31 Oct 06)
    ''' 
    ''' 1) It seems that errors, if returned at all will always be returned via 
    ''' the return parameter, but they may also be copied into the Errors collection
    ''' as this process makes it easier for the calling code to handle errors ...
    ''' 
    ''' 2) If all the data items in a list item need to be updated, then the entire
    ''' list needs to be updated within a transaction, so that the updates aren't 
    ''' committed to the database until all data items have been processed.
    ''' 
    ''' THIS HAS TO BE DONE: these methods MUST set the success bit if no errors
    ''' are found on entry.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    <AutoComplete> _
     Public Overloads Function UpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Locations.UpdateData
        ' Public entry point. AutoComplete and the transaction vote are handled through
        ' InternalUpdateData.
        Return Me.InternalUpdateData(dataList)
    End Function
    '''****************************************************************************************
    ''' <summary>
    ''' updates the underlying data to reflect any changes made to the data items 
    ''' in the data list
    ''' </summary>
    ''' <param name="dataList">the list containing any data items to be updated</param>
    ''' <returns>StatusUpdateResult.Error if the update fails - Otherwise please refer to 
    ''' StatusUpdateResult documentation for more information</returns>
    ''' <remarks>
    ''' 1) Where a public interface method returns a value, all errors should be
    ''' returned in this value, and not added to the Errors collection. (The caller
    ''' will simply discard the value it they don't want it.)
    ''' Conversely all updatexxx methods MUST add any errors to the Errors collection
    ''' and not return any error value - as the errors as reported via the setting
    ''' of the state of the data item(list) passed to it.
    ''' </remarks>
    '''****************************************************************************************
    Protected Overrides Function InternalUpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
        Dim result As StatusUpdateResult
        Dim success As Boolean = True
        ' BeginUse is called outside the Try, so if it throws, neither EndUse nor
        ' CompleteTransaction runs.
        Errors.BeginUse()
        Try

            'Check update permissions

            If Not Me.CheckUpdateAccess("PSFBO_Locations.UpdateData(List)") Then
                ' Access is checked before the null check, so a null list from a caller without
                ' rights fails only on access.
                success = False
                Return StatusUpdateResult.FatalError
            End If

            If dataList Is Nothing Then
                Errors.LogError(1041)
                success = False
                Return StatusUpdateResult.FatalError
            End If
            ' An empty list is a success and completes the transaction as successful.
            If dataList.Count = 0 Then
                Return StatusUpdateResult.OK
            End If

            'some validation 
            result = ValidateData(dataList)
            ' The whole list is validated before any item is written. Any non-OK validation
            ' result, including a warning, stops every write, and that validation result is what
            ' gets returned.
            If result <> StatusUpdateResult.OK Then
                success = False
            End If

            'update 
            If success Then
                result = StatusUpdateResult.OK
                For index As Integer = 0 To dataList.Count - 1
                    ' This goes through the public item overload, so each item also calls
                    ' CompleteTransaction with its own outcome. For example, with three items
                    ' where the second returns Error_Warning, the third is never processed and
                    ' this method returns Error_Warning.
                    result = UpdateData(dataList.Item(index))
                    If result <> StatusUpdateResult.OK Then
                        success = False
                        Exit For
                    End If
                Next
            End If

            Return result

        Finally
            Errors.EndUse()
            ' This runs on every exit, including the early returns. A denied access or a null list
            ' passes False here. An empty list passes True. A non-OK item stops the loop after
            ' earlier items have already been written, and success False is then passed for the
            ' whole batch.
            CompleteTransaction(success)
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : PSFBO_Locations
    ''' Class	 : PSFBO_Locations
    ''' Method	 : InternalUpdateData(item)
    ''' 
    ''' Description: This method has the distinction that it can call the same or
    '''               another business object method to perform further processing.
    '''              if this happens the methods must be carefully structured
    '''              in respect of which bo issues the database connection and
    '''              which one normally sets non-fatal errors back to the outer
    '''               interface.
    ''' <param name="dataItem"></param>
    ''' <returns>StatusUpdateResult.Error if te update fails else .OK, .Error_Warning,
    ''' .Error_Info</returns>
    ''' <remarks>
    ''' 1) Where a public interface method returns a value, all errors should be
    ''' returned in this value, and not added to the Errors collection. (The caller
    ''' will simply discard the value it they don't want it.)
    ''' Conversely all updatexxx methods MUST add any errors to the Errors collection
    ''' and not return any error value - as the errors as reported via the setting
    ''' of the state of the data item(list) passed to it.
    ''' 
    ''' ADDITIONAL COMMENTS .. (31 Oct 06)
    '''  
    ''' 1) It seems that errors, if returned at all will always be returned via 
    ''' the return parameter, but they may also be copied into the Errors collection
    ''' as this process makes it easier for the calling code to handle errors ...
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    <AutoComplete> _
     Public Overloads Function UpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Locations.UpdateData

        ' Public entry point for a single location item.
        Return Me.InternalUpdateData(dataItem)
    End Function


    <AutoComplete> _
    Protected Overrides Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
        ' result starts as FatalError, so any exit that never assigns it counts as a failure in
        ' the Finally block.
        Dim result As StatusUpdateResult = StatusUpdateResult.FatalError

        Dim success As Boolean = True

        Try
            Errors.BeginUse()

            'Validate params
            If dataItem Is Nothing Then
                Errors.LogError(1043)
                result = StatusUpdateResult.FatalError
                Return result
            End If

            If Not dataItem.HasSession Then
                ' The thrown exception still passes through the Finally block with success False.
                success = False
                'If contextobject is nothing, then this is not allowed
                Throw New MelretixNullSessionStateException(TypeName(dataItem))
            End If

            ' Items in error, unavailable or never set are refused before anything else, whether
            ' or not they are modified.
            If (dataItem.State = DataStates.PSFDS_ERROR) OrElse _
                (dataItem.State = DataStates.PSFDS_UNAVAILABLE) OrElse _
                (dataItem.State = DataStates.PSFDS_NOTSET) Then
                Errors.LogError(1063, dataItem.DataType, dataItem.State)
                result = StatusUpdateResult.FatalError
                Return result
            End If

            CheckObjectUpdateableState(dataItem)

            'more specific checks - modified?
            If Not dataItem.Modified Then
                'No modifications, therefore we have successfully updated
                result = StatusUpdateResult.OK
                Return result
            End If


            If Not CheckUpdateAccess("PSFBO_Locations.UpdateData(Item)") Then
                result = StatusUpdateResult.FatalError
                Return result
            End If


            'some validation 
            result = ValidateData(dataItem)
            If result <> StatusUpdateResult.OK Then
                ' some authories do not apply if fatal errors
                success = False
            End If

            If success Then
                'prepare for commonly used variables (retai default assignments)
                result = StatusUpdateResult.OK
                ' Only location items are handled here. Contacts are saved through their parent
                ' location's AssocList, never on their own.
                Select Case dataItem.DataType
                    Case DataTypes.PSFDT_LOCATION
                        result = UpdateData_Location(dataItem)
                    Case Else
                        Errors.LogError(1044, dataItem.DataType)
                        result = StatusUpdateResult.FatalError
                End Select
            End If

            Return result
        Finally
            '---------------------------------------------------------------------------------
            'When the primary business object has completed its update processing
            'It will complete its transaction which will have been started by the Primary
            'update methods. If this method succeeds then the
            'primary transaction will succeed and all updates will be committed to db.
            'Therefore it never needs to deal with aborting and rolling back an enlisted
            'transaction
            '---------------------------------------------------------------------------------
            Errors.EndUse()
            ' Every exit from this method reaches this line: a null item, a bad state, a denied
            ' access or a thrown exception all leave result at FatalError or success False, so the
            ' transaction is completed as failed. Only an OK result with success still True
            ' completes it as successful.
            CompleteTransaction(success AndAlso result = StatusUpdateResult.OK)
        End Try
    End Function
#End Region

End Class
