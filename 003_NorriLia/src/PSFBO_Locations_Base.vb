Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports System.Transactions
Imports MELRETIXNetComp
Imports MELRETIXLicenceClient
Imports MELRETIXLicenceValidation
Imports MELRETIXCommonValidation
Imports MELRETIXNetData
Imports MELRETIXNetSystem
Imports MELRETIXNetFramework
Imports ContextUtilities
Imports MELRETIXNetDataAccess
Imports SecurityAccessFilter = MELRETIXNetDataAccess.SecurityAccessFilter
Imports System.EnterpriseServices


''' <summary>
''' Business object for trading locations and their contacts. It checks whether codes are used
''' on documents, generates unique codes, validates locations with their contacts, and builds
''' location items and lists. Transaction enlistment is NotSupported, and several methods call
''' CompleteTransaction explicitly in a Finally block.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
<Transaction(TransactionOption.NotSupported)>
<MELRETIXContext()>
Public Class PSFBO_Locations_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Locations_Base

    ''' <summary>
    ''' Numbers of the messages this object logs; the texts are in MelretixErrors.resx.
    ''' </summary>
    Friend Enum MELRETIXErrNumbers
        PSFERR_INV_DATA_VALUE_PP = 3200
        PSFERR_INV_VALUE_PP = 3201
        PSFERR_NO_ACCESS_PERM_P = 3202
        PSFERR_NO_A_ACCESS_PERM_PP = 3203
        PSFERR_NO_DATA_ITEM = 3204
        PSFERR_NO_DATA_LIST = 3205
        PSFERR_NO_PROJ_ACCESS_PERM_P = 3206
        PSFERR_OBJECT_TYPE_NOT_SUPPORTED_P = 3207
        PSFERR_UNEXPECTED_ERROR = 3208
    End Enum

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Cleanup()
    End Sub

    ''' <summary>
    ''' Returns PossiblyInUse when the location row exists but no document references it, and
    ''' DefinitelyInUse when a document does. Any other query result falls through to
    ''' DoesNotExist.
    ''' </summary>
    Protected Function CheckLocation(ByVal locationCode As String) As IsInUse
        'Document line dependency check
        'Status: OK
        'DocLine: Updated 21/09/2016
        Try
            Using sh As New MelretixSqlHelper(Session.ActiveDatabase)
                sh.AddStatement()
                sh.NoTableLocks = True
                sh.AddTable(TableName(Session.AppMode, TableNames.TBL_LOCN), "L")
                sh.AddStatementPredicate("[LOCATION]=" & sh.AddParameter(locationCode))
                sh.AddCompanyPredicate(Session.ActiveCompany, "L")
                ' Distribution mode checks both document tables on their LOCATION column.
                ' Otherwise only MP_DOCUMENT is checked, and its ACCOUNT column is matched
                ' against the location code.
                If Session.AppMode = AppModes.APPMODE_DIST Then
                    sh.AddField(String.Format("CASE WHEN EXISTS(SELECT * FROM [{0}]..[MP_DOCUMENT] D1 WHERE [D1].[LOCATION]=[L].[LOCATION]) OR EXISTS(SELECT * FROM [{1}]..[MS_DOCUMENT] D2 WHERE [D2].[LOCATION]=[L].[LOCATION]) THEN 2 ELSE 1 END", Session.ActiveDatabase, Session.ActiveDatabase))
                Else
                    sh.AddField(String.Format("CASE WHEN EXISTS(SELECT * FROM [{0}]..[MP_DOCUMENT] D1 WHERE [D1].[ACCOUNT]=[L].[LOCATION]) THEN 2 ELSE 1 END", Session.ActiveDatabase))
                End If
                Select Case QueryDataItemInteger(sh)
                    Case 1
                        Return IsInUse.PossiblyInUse

                    Case 2
                        Return IsInUse.DefinitelyInUse
                End Select
            End Using

        Finally
            ' Runs on every exit path, including the early returns from the Select Case.
            CompleteTransaction(True)
        End Try
        Return IsInUse.DoesNotExist
    End Function

    ''' <summary>
    ''' Same result rules as CheckLocation, but the contact is keyed by location and contact
    ''' code together.
    ''' </summary>
    Protected Function CheckContact(ByVal locationCode As String, ByVal contactCode As String) As IsInUse
        'Document line dependency check
        'Status: OK
        'DocLine: Updated 21/09/2016
        Try
            Using sh As New MelretixSqlHelper(Session.ActiveDatabase)
                sh.AddStatement()
                sh.NoTableLocks = True
                sh.AddTable(TableName(Session.AppMode, TableNames.TBL_CONT), "[C]")
                sh.AddStatementPredicate(String.Format("[LOCATION]={0} AND [CONTACTCODE]={1}", sh.AddParameter(locationCode), sh.AddParameter(contactCode)))
                If Session.AppMode = AppModes.APPMODE_DIST Then
                    sh.AddField(String.Format("CASE WHEN EXISTS(SELECT * FROM [{0}]..[MP_DOCUMENT] D1 WHERE [D1].[LOCATION]=[C].[LOCATION] AND [D1].[CONTACTCODE]=[C].[CONTACTCODE]) OR EXISTS(SELECT * FROM [{1}]..[MS_DOCUMENT] D2 WHERE [D2].[LOCATION]=[C].[LOCATION] AND [D2].[CONTACTCODE]=[C].[CONTACTCODE]) THEN 2 ELSE 1 END", Session.ActiveDatabase, Session.ActiveDatabase))
                Else
                    ' Outside distribution mode no document check is made, so an existing
                    ' contact gives 1 (PossiblyInUse) and never DefinitelyInUse.
                    sh.AddField("1")
                    sh.SetLimit(1)
                End If
                Select Case QueryDataItemInteger(sh)
                    Case 1
                        Return IsInUse.PossiblyInUse

                    Case 2
                        Return IsInUse.DefinitelyInUse
                End Select
            End Using

        Finally
            CompleteTransaction(True)
        End Try
        Return IsInUse.DoesNotExist
    End Function

    ''' <summary>
    ''' Validates one location and then its contacts. Null items and items marked for deletion
    ''' return OK with no checks. Blank type and tax names are filled in as a side effect.
    ''' </summary>
    Protected Function ValidateData_Location(ByVal locationDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim uRes As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            If locationDataItem Is Nothing OrElse locationDataItem.State = DataStates.PSFDS_FORDELETION Then Exit Try

            'Perform simple checks on our main data object before looking at associated ones
            Dim locnCode As String = DataValueAsStr(locationDataItem, CInt(PSFCI_Location.FieldIndices.ciLocation))
            'Generate location code if necessary. This doesn't need an identity allocation so we can do it at validation time.
            If String.IsNullOrWhiteSpace(locnCode) Then
                ' The generated code is written back into the item, so later steps and the
                ' contacts see it. The pattern check below applies only to codes the caller
                ' supplied on new items.
                locnCode = GenerateLocationCode(locationDataItem)
            ElseIf locationDataItem.State = DataStates.PSFDS_NEW AndAlso Not IsCodeValidPattern(locnCode, MELRETIXNetSystem.PatternCheckCode.LocationCode) Then
                Errors.LogError(MELRETIXErrNumbers.PSFERR_INV_VALUE_PP, locnCode, "location code")
                SetUpdateResult(uRes, StatusUpdateResult.FatalError)
            End If
            Dim locnType As String = DataValueAsStr(locationDataItem, CInt(PSFCI_Location.FieldIndices.ciLocationType))
            ' A blank type defaults by app mode. The tax billing and delivery names then
            ' default to the same type value when blank.
            If String.IsNullOrWhiteSpace(locnType) Then
                If Session.AppMode = AppModes.APPMODE_DIST Then
                    locnType = "COMPANY"
                Else
                    locnType = "SUPPLIERS"
                End If
                locationDataItem.ISV(PSFCI_Location.FieldIndices.ciLocationType, locnType)
            End If
            If String.IsNullOrWhiteSpace(DataValueAsStr(locationDataItem, CInt(PSFCI_Location.FieldIndices.ciTaxBillingName))) Then
                locationDataItem.ISV(PSFCI_Location.FieldIndices.ciTaxBillingName, locnType)
            End If
            If String.IsNullOrWhiteSpace(DataValueAsStr(locationDataItem, CInt(PSFCI_Location.FieldIndices.ciTaxDeliveryName))) Then
                locationDataItem.ISV(PSFCI_Location.FieldIndices.ciTaxDeliveryName, locnType)
            End If
            Using nbo As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
                'Check existing nominal access permission for this operator. This raises the appropriate error if not ok.
                Dim nomCode As String = DataValueAsStr(locationDataItem, CInt(PSFCI_Location.FieldIndices.ciNominal))
                ' After a failed nominal check nomCode is cleared, so the account check below
                ' is skipped for that nominal.
                If Not String.IsNullOrWhiteSpace(nomCode) AndAlso nbo.CheckNominalAccess(SecurityCheckType.NoCheck, nomCode) = NominalAccessStatus.InvalidNominal Then
                    Errors.LogError(MELRETIXErrNumbers.PSFERR_NO_ACCESS_PERM_P, nomCode)
                    SetUpdateResult(uRes, StatusUpdateResult.FatalError)
                    nomCode = String.Empty
                End If
                'Check existing account access permission for this combo if account is specified.
                If Not String.IsNullOrWhiteSpace(nomCode) Then
                    Dim accCode As String = DataValueAsStr(locationDataItem, CInt(PSFCI_Location.FieldIndices.ciAccount))
                    If Not String.IsNullOrWhiteSpace(accCode) AndAlso nbo.CheckNominalAccountAccess(SecurityCheckType.NoCheck, nomCode, accCode) <= NominalAccountAccessStatus.InvalidNominal Then
                        Errors.LogError(MELRETIXErrNumbers.PSFERR_NO_A_ACCESS_PERM_PP, nomCode, accCode)
                        SetUpdateResult(uRes, StatusUpdateResult.FatalError)
                    End If
                End If
                'Check existing nominal access permission for this operator. This raises the appropriate error if not ok.
                Dim plNom As Integer = DataValueAsInt(locationDataItem, CInt(PSFCI_Location.FieldIndices.ciVatNominalId), Integer.MinValue)
                If plNom <> Integer.MinValue AndAlso nbo.CheckNominalAccess(SecurityCheckType.NoCheck, plNom) = NominalAccessStatus.InvalidNominal Then
                    Errors.LogError(MELRETIXErrNumbers.PSFERR_NO_PROJ_ACCESS_PERM_P, plNom)
                    SetUpdateResult(uRes, StatusUpdateResult.FatalError)
                End If
                '06/06/2016 Performance 600.21
                Using aBO As IPSFBO_Accounts_Base = New PSFBO_Accounts_Base
                    Dim accTitle As String = DataValueAsStr(locationDataItem, CInt(PSFCI_Location.FieldIndices.ciTitle))
                    ' The account name is looked up only when blank, so a caller-supplied name
                    ' is kept.
                    If String.IsNullOrWhiteSpace(accTitle) Then
                        accTitle = aBO.AccountTitle(nbo.Ledger(nomCode), DataValueAsStr(locationDataItem, CInt(PSFCI_Location.FieldIndices.ciAccount)))
                        locationDataItem.ISV(PSFCI_Location.FieldIndices.ciTitle, accTitle)
                    End If
                End Using
            End Using
            'Manage associated objects if we are a valid object state here.
            If Not String.IsNullOrWhiteSpace(locnCode) Then
                Dim contactList As IPSFNetDataList = locationDataItem.AssocList(DataTypes.PSFDT_CONTACT)
                For Each contactDataItem As IPSFNetDataItem In contactList
                    contactDataItem.ISV(PSFCI_Contact.FieldIndices.ciLocation, locnCode)
                    SetUpdateResult(uRes, ValidateData_Contact(contactDataItem))
                Next
            End If

        Catch ex As MelretixDataAccessLayerException
            TraceException(ex)
            Errors.LogException(ex)
            uRes = StatusUpdateResult.FatalError

        Catch ex As Exception
            TraceException(ex)
            Errors.LogException(ex, MELRETIXErrNumbers.PSFERR_UNEXPECTED_ERROR)
            uRes = StatusUpdateResult.FatalError

        Finally
            ' In a Finally block, so BeginUse and EndUse stay paired on Exit Try and on
            ' exceptions.
            Errors.EndUse()
        End Try
        Return uRes
    End Function

    ''' <summary>
    ''' Builds a unique location code within the active company, trying the account code as it
    ''' stands first, then with suffixes (2)-(9), then (10)-(99). Each suffixed form is capped
    ''' at 14 characters. If all 99 suffixes are taken, the code written back is empty.
    ''' </summary>
    Protected Shared Function GenerateLocationCode(ByVal locationDataItem As IPSFNetDataItem) As String
        Dim newCode As String = String.Empty
        Dim baseCode As String = DataValueAsStr(locationDataItem, PSFCI_Location.FieldIndices.ciAccount)
        ' With no account code the base is the literal NEWLOCN.
        If String.IsNullOrWhiteSpace(baseCode) Then baseCode = "NEWLOCN"
        Using sh As New MelretixSqlHelper(Session.ActiveDatabase)
            'See if we can use the account code as the base of the location code
            sh.NoTableLocks = True
            sh.AddTable(TableName(Session.AppMode, TableNames.TBL_LOCN))
            sh.AddField("1")
            sh.AddStatementPredicate("[LOCATION]=" & sh.AddParameter(baseCode))
            sh.AddCompanyPredicate(Session.ActiveCompany)
            ' The untruncated base is used when no row with exactly that code exists.
            If QueryDataItemInteger(sh) <> 1 Then newCode = baseCode
            'See if we can use the code with a simple prefix
            If String.IsNullOrWhiteSpace(newCode) Then
                ' 11 characters plus "(n)" gives at most 14.
                If baseCode.Length > 11 Then baseCode = baseCode.Substring(0, 11)
                sh.Reset()
                sh.NoTableLocks = True
                sh.AddTable(TableName(Session.AppMode, TableNames.TBL_LOCN))
                sh.AddField("MAX([LOCATION])")
                ' In LIKE, the parentheses are literal and [1-9] matches one digit.
                ' Single-digit suffixes therefore sort so that MAX gives the highest number.
                sh.AddStatementPredicate("[LOCATION] LIKE " & sh.AddParameter(baseCode & "([1-9])"))
                sh.AddCompanyPredicate(Session.ActiveCompany)
                Dim curCodeMax As String = QueryDataItemString(sh)
                If String.IsNullOrWhiteSpace(curCodeMax) Then
                    newCode = baseCode & "(2)"
                Else
                    ' Reads the single digit after the last "(". For example, with ACC001(2)
                    ' and ACC001(5) present, MAX is ACC001(5) and the new code is ACC001(6).
                    ' At 9 this step gives up and falls through to the two-digit form.
                    Dim codeSuffix As Integer = CUtils.StrAsInt(curCodeMax.Substring(curCodeMax.LastIndexOf("("c) + 1, 1))
                    If codeSuffix < 9 Then
                        newCode = String.Format("{0}({1})", baseCode, codeSuffix + 1)
                    End If
                End If
            End If
            'See if we can use the code with a numeric prefix
            If String.IsNullOrWhiteSpace(newCode) Then
                ' 10 characters plus "(nn)" gives at most 14. The base may already have been
                ' cut to 11 above.
                If baseCode.Length > 10 Then baseCode = baseCode.Substring(0, 10)
                sh.Reset()
                sh.NoTableLocks = True
                sh.AddTable(TableName(Session.AppMode, TableNames.TBL_LOCN))
                sh.AddField("MAX([LOCATION])")
                ' [1-9][0-9] matches only 10-99, so the one-digit codes from the previous step
                ' are not counted here.
                sh.AddStatementPredicate("[LOCATION] LIKE " & sh.AddParameter(baseCode & "([1-9][0-9])"))
                sh.AddCompanyPredicate(Session.ActiveCompany)
                Dim curCodeMax As String = QueryDataItemString(sh)
                If String.IsNullOrWhiteSpace(curCodeMax) Then
                    newCode = baseCode & "(10)"
                Else
                    ' For example, with ACC001(10) to ACC001(17) present, the new code is
                    ' ACC001(18). At 99 newCode stays empty.
                    Dim codeSuffix As Integer = CUtils.StrAsInt(curCodeMax.Substring(curCodeMax.LastIndexOf("("c) + 1, 2))
                    If codeSuffix < 99 Then
                        newCode = String.Format("{0}({1})", baseCode, codeSuffix + 1)
                    End If
                End If
            End If
        End Using
        locationDataItem.ISV(PSFCI_Location.FieldIndices.ciLocation, newCode)
        Return newCode
    End Function

    ''' <summary>
    ''' Builds a contact code unique within one location. The base is the contact name plus the
    ''' first letter of the surname, or the surname alone, capped at 12 characters, or CONTACT
    ''' when both are blank. For example, John and Smith give JohnS, and then JohnS(2), JohnS(3)
    ''' and so on when taken.
    ''' </summary>
    Protected Shared Function GenerateContactCode(ByVal locationCode As String, ByVal contactDataItem As IPSFNetDataItem) As String
        Dim newCode As String = DataValueAsStr(contactDataItem, PSFCI_Contact.FieldIndices.ciForenames)
        If Not String.IsNullOrWhiteSpace(newCode) Then
            Dim endName As String = DataValueAsStr(contactDataItem, PSFCI_Contact.FieldIndices.ciSurname)
            If Not String.IsNullOrWhiteSpace(endName) Then
                newCode = newCode & endName.Substring(0, 1)
            End If
        Else
            'No contact name - fall back on surname instead.
            newCode = DataValueAsStr(contactDataItem, PSFCI_Contact.FieldIndices.ciSurname)
        End If
        If Not String.IsNullOrWhiteSpace(newCode) Then
            If newCode.Length > 12 Then newCode = newCode.Substring(0, 12)
        Else
            newCode = "CONTACT"
        End If
        Dim autoCode As String = String.Empty
        Using sh As New MelretixSqlHelper(Session.ActiveDatabase)
            sh.AddStatement()
            'See if we can use the contact name as the base of the contact code
            sh.NoTableLocks = True
            sh.AddTable(TableName(Session.AppMode, TableNames.TBL_CONT))
            sh.AddField("1")
            sh.AddStatementPredicate(String.Format("[LOCATION]={0} AND [CONTACTCODE]={1}", sh.AddParameter(locationCode), sh.AddParameter(newCode)))
            sh.SetLimit(1)
            If QueryDataItemInteger(sh) <> 1 Then autoCode = newCode
            'See if we can use the code with a simple prefix
            If String.IsNullOrWhiteSpace(autoCode) Then
                ' 9 characters plus "(n)" keeps the code within the 12-character cap.
                If newCode.Length > 9 Then newCode = newCode.Substring(0, 9)
                sh.Reset()
                sh.AddStatement()
                sh.NoTableLocks = True
                sh.AddTable(TableName(Session.AppMode, TableNames.TBL_CONT))
                sh.AddField("MAX([CONTACTCODE])")
                sh.AddStatementPredicate(String.Format("[LOCATION]={0} AND [CONTACTCODE] LIKE {1}", sh.AddParameter(locationCode), sh.AddParameter(newCode & "([1-9])")))
                Dim curCodeMax As String = QueryDataItemString(sh)
                If String.IsNullOrWhiteSpace(curCodeMax) Then
                    autoCode = newCode & "(2)"
                Else
                    ' An unparsable suffix gives 999, which is not below 9, so the code falls
                    ' through to the two-digit step.
                    Dim codeSuffix As Integer = CUtils.StrAsInt(curCodeMax.Substring(curCodeMax.LastIndexOf("("c) + 1, 1), 999)
                    If codeSuffix < 9 Then
                        autoCode = String.Format("{0}({1})", newCode, codeSuffix + 1)
                    End If
                End If
            End If
            'See if we can use the code with a numeric prefix
            If String.IsNullOrWhiteSpace(autoCode) Then
                ' 8 characters plus "(nn)" keeps the code within 12 characters.
                If newCode.Length > 8 Then newCode = newCode.Substring(0, 8)
                sh.Reset()
                sh.AddStatement()
                sh.NoTableLocks = True
                sh.AddTable(TableName(Session.AppMode, TableNames.TBL_CONT))
                sh.AddField("MAX(CONTACTCODE)")
                sh.AddStatementPredicate(String.Format("[LOCATION]={0} AND [CONTACTCODE] LIKE {1}", sh.AddParameter(locationCode), sh.AddParameter(newCode & "([1-9][0-9])")))
                Dim curCodeMax As String = QueryDataItemString(sh)
                If String.IsNullOrWhiteSpace(curCodeMax) Then
                    autoCode = newCode & "(10)"
                Else
                    ' As with locations, at 99 or on an unparsable suffix the code stays empty
                    ' and an empty contact code is written.
                    Dim codeSuffix As Integer = CUtils.StrAsInt(curCodeMax.Substring(curCodeMax.LastIndexOf("("c) + 1, 2), 999)
                    If codeSuffix < 99 Then
                        autoCode = String.Format("{0}({1})", newCode, codeSuffix + 1)
                    End If
                End If
            End If
        End Using
        contactDataItem.ISV(PSFCI_Contact.FieldIndices.ciContactCode, autoCode)
        ' Returns the value as read back from the item, not the local autoCode.
        Return DataValueAsStr(contactDataItem, PSFCI_Contact.FieldIndices.ciContactCode)
    End Function

    ''' <summary>
    ''' Only new contacts have their code checked against the contact code pattern. Nothing here
    ''' generates a missing code.
    ''' </summary>
    Private Function ValidateData_Contact(ByVal contactDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim uRes As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            If contactDataItem Is Nothing OrElse contactDataItem.State = DataStates.PSFDS_FORDELETION Then Exit Try

            'Perform simple checks on our main data object before looking at associated ones
            Dim contCode As String = DataValueAsStr(contactDataItem, PSFCI_Contact.FieldIndices.ciContactCode)
            If contactDataItem.State = DataStates.PSFDS_NEW AndAlso Not IsCodeValidPattern(contCode, MELRETIXNetSystem.PatternCheckCode.ContactCode) Then
                Errors.LogError(MELRETIXErrNumbers.PSFERR_INV_VALUE_PP, contCode, "contact code")
                SetUpdateResult(uRes, StatusUpdateResult.FatalError)
                Exit Try
            End If

        Catch ex As MelretixDataAccessLayerException
            TraceException(ex)
            Errors.LogException(ex)
            uRes = StatusUpdateResult.FatalError

        Catch ex As Exception
            TraceException(ex)
            Errors.LogException(ex, MELRETIXErrNumbers.PSFERR_UNEXPECTED_ERROR)
            uRes = StatusUpdateResult.FatalError

        Finally
            Errors.EndUse()
        End Try
        Return uRes
    End Function

#Region "IPSFBO_Locations_Base"

    ''' <summary>
    ''' Creates a new instance of a location data item.
    ''' </summary>
    ''' <param name="locationCode">Location code used as key for this item.</param>
    ''' <returns>An IPSFNetDataItem object</returns>
    ''' <remarks><para>The new data object has a key value filled in for the locationCode 
    ''' parameter as specified, but no other values associated with the item are set. The 
    ''' data item returned is of the <see cref="PSFCI_Location"></see> class.</para></remarks>
    <AutoComplete()>
    Public Function Location(ByVal locationCode As String) As IPSFNetDataItem Implements IPSFBO_Locations_Base.Location
        Try
            ' The item is returned with state OK rather than NEW, so ValidateData_Location
            ' does not apply the new-item code pattern check to it.
            Dim returnData As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Location), False)
            returnData.InitValue(PSFCI_Location.FieldIndices.ciLocation, locationCode)
            returnData.State = DataStates.PSFDS_OK
            Return returnData

        Finally
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>
    ''' Creates a new instance of a filled location data list.
    ''' </summary>
    ''' <param name="filter">SQL filter string used to define the list's contents.</param>
    ''' <param name="order">SQL order string used to define the list's contents.</param>
    ''' <param name="securityFilter">Description of the access type that this list
    ''' is designed to be used with. This influences the SQL filters applied to 
    ''' the returned data.</param>
    ''' <returns>An IPSFNetDataList object.</returns>
    ''' <remarks><para>New child data items are automatically created within this data list 
    ''' based on the filter and order specified.</para></remarks>
    <AutoComplete()>
    Public Function LocationList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Locations_Base.LocationList
        Return CreateNewDataList(GetType(PSFCL_Locations), filter, order, False, securityFilter)
    End Function

    ''' <summary>
    ''' Creates a new instance of a filled location data list.
    ''' </summary>
    ''' <param name="filter">SQL filter string used to define the list's contents.</param>
    ''' <param name="order">SQL order string used to define the list's contents.</param>
    ''' <returns>An IPSFNetDataList object.</returns>
    ''' <remarks><para>New child data items are automatically created within this data list 
    ''' based on the filter and order specified.</para></remarks>
    <AutoComplete()>
    Public Function LocationList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Locations_Base.LocationList
        ' Callers that omit the security filter get ShowAll.
        Return LocationList(filter, order, SecurityAccessFilter.ShowAll)
    End Function

    ''' <summary>
    ''' Creates a new instance of a filled location data list.
    ''' </summary>
    ''' <param name="filter">SQL filter string used to define the list's contents.</param>
    ''' <returns>An IPSFNetDataList object.</returns>
    ''' <remarks><para>New child data items are automatically created within this data list 
    ''' based on the filter and order specified.</para></remarks>
    <AutoComplete()>
    Public Function LocationList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Locations_Base.LocationList
        ' An empty order string is passed, and the filter as ShowAll.
        Return LocationList(filter, String.Empty, SecurityAccessFilter.ShowAll)
    End Function

    ''' <summary>
    ''' Creates a new instance of a contact data item.
    ''' </summary>
    ''' <param name="locationCode">Location code part of the new items 
    ''' composite key.</param>
    ''' <param name="contactCode">Contact code part of the new items 
    ''' composite key.</param>
    ''' <remarks><para>The new data object has a key value filled in for the locationCode 
    ''' and contactCode parameters, but no other values associated with the item are set. 
    ''' The data item returned is of the <see cref="PSFCI_Contact"></see> class.</para></remarks>
    <AutoComplete()>
    Public Function Contact(ByVal locationCode As String, ByVal contactCode As String) As IPSFNetDataItem Implements IPSFBO_Locations_Base.Contact
        Dim returnData As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Contact), False)
        returnData.InitValue(PSFCI_Contact.FieldIndices.ciLocation, locationCode)
        returnData.InitValue(PSFCI_Contact.FieldIndices.ciContactCode, contactCode)
        returnData.State = DataStates.PSFDS_OK
        Return returnData
    End Function

    <AutoComplete()>
    Public Function LocnFromAccount(ByVal ledgerCode As String, ByVal accountCode As String) As String Implements IPSFBO_Locations_Base.LocnFromAccount
        Using HelpObj As New MelretixSqlHelper(Session.ActiveDatabase)
            HelpObj.NoTableLocks = True
            HelpObj.AddStatement()
            HelpObj.AddTable(TableName(Session.AppMode, TableNames.TBL_LOCN), "[L]")
            ' Only the first match is returned when several locations share the account. The
            ' inner join on M_NOMINAL limits matches to nominals in the given ledger and the
            ' same company.
            HelpObj.SetLimit(1)
            HelpObj.AddField("[L].[LOCATION]")
            HelpObj.AddCompanyPredicate(Session.ActiveCompany, "L")
            HelpObj.AddStatementPredicate("[L].[ACCOUNT]=" & HelpObj.AddParameter(accountCode))
            HelpObj.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_NOMINAL]", "[N]")
            HelpObj.AddJoinPredicate("[N].[NOMINAL]=[L].[NOMINAL] AND [N].[COMPANYCODE]=[L].[COMPANYCODE] AND [N].[LEDGER]=" & HelpObj.AddParameter(ledgerCode))
            Return QueryDataItemString(HelpObj)
        End Using
    End Function

    <AutoComplete()>
    Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
        Errors.BeginUse()
        Try
            ' A null list is an error, but an empty list is valid and returns OK.
            If dataList Is Nothing Then
                Errors.LogError(MELRETIXErrNumbers.PSFERR_NO_DATA_LIST)
                Return StatusUpdateResult.FatalError
            ElseIf dataList.Count = 0 Then
                Return StatusUpdateResult.OK
            End If
            Dim uRes As StatusUpdateResult = StatusUpdateResult.OK
            For lp As Integer = 0 To dataList.Count - 1
                ' Each item goes through the single-item overload, so the Validated
                ' short-circuit and the type checks apply per item.
                SetUpdateResult(uRes, ValidateData(dataList.Item(lp)))
            Next
            Return uRes
        Finally
            Errors.EndUse()
        End Try
    End Function

    <AutoComplete()>
    Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
        Errors.BeginUse()
        Try
            If dataItem Is Nothing Then
                Errors.LogError(MELRETIXErrNumbers.PSFERR_NO_DATA_ITEM)
                Return StatusUpdateResult.FatalError
            End If
            CheckObjectUpdateableState(dataItem)
            ' Items already validated are not checked again. The flag is set only when the
            ' result is OK, so failed items are re-checked on the next call.
            If dataItem.Validated Then Return StatusUpdateResult.OK
            If dataItem.State = DataStates.PSFDS_ERROR OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
                Errors.LogError(MELRETIXErrNumbers.PSFERR_INV_DATA_VALUE_PP, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            End If
            ' Starts as FatalError, so any data type other than location fails. Contacts are
            ' validated only through their parent location's associated list.
            Dim uRes As StatusUpdateResult = StatusUpdateResult.FatalError
            Select Case dataItem.DataType
                Case DataTypes.PSFDT_LOCATION
                    uRes = ValidateData_Location(dataItem)

                Case Else
                    Errors.LogError(MELRETIXErrNumbers.PSFERR_OBJECT_TYPE_NOT_SUPPORTED_P, dataItem.DataType)
            End Select
            dataItem.Validated = uRes = StatusUpdateResult.OK
            Return uRes
        Finally
            Errors.EndUse()
        End Try
    End Function

#End Region

End Class
