Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

#Region "Ledger Business Objects"

''' <summary>Ledger business component</summary>
<ComVisible(False), Transaction(TransactionOption.NotSupported)> _
<MELRETIXContext> _
Public Class PSFBO_Ledgers_Base
  Inherits MELRETIXBusinessObjectBase
  Implements IPSFBO_Ledgers_Base

#Region "Class Constants"

  ''' <summary>
  ''' The valid "Types" for ledgers, held in the type attribute of the ledger data item
  ''' </summary>
  ''' <remarks>
  ''' These correspect to local constant values defined at the root object in LedgerTypes.XML
  ''' </remarks>
  Protected Const ValidLedgerTypes As String = "SPAYTXC"


  ''' <summary>
  ''' The valid account ranges for ledgers, held in the account range attribute of the ledger data item
  ''' </summary>
  Protected Const ValidAcctRanges As String = "OUV"

  ''' <summary>
  ''' Statuses that can be applied to nominals as a deault at the ledger level
  ''' </summary>
  Protected Const ValidDetailStatuses As String = "NOH"

#End Region

  ''' <summary>Constructor</summary>
  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>Called by `MyBase.Dispose` during Dispose method</summary>
  Protected Overrides Sub Cleanup()
  End Sub

#Region "Class Helper methods"

  ''' <summary>Determines the binding status of the ledger userfield given a ledger and user field identifier</summary>
  ''' <param name="ledgerId">The ID of the ledger to check</param>
  ''' <param name="userFieldId">The identifier of the userfield to check</param>
  ''' <returns>Returns a <c>MELRETIXBusinessObjectBase.IsInUse</c></returns>
  Protected Shared Function CheckLedgerUserFieldDef(ByVal ledgerId As Integer, ByVal userFieldId As Integer) As MELRETIXBusinessObjectBase.IsInUse
    Using pSql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
      'First we try to  find the userfield attached to active accounts on the given ledger
      pSql.AddStatement()

      'Security implications?
      pSql.NoTableLocks = True

      pSql.AddTable("[M_LEDGERUSERFIELDS]", "[LF]")
      ' Both ids go in as parameters, not as text in the SQL.
      pSql.AddStatementPredicate(String.Format("[LF].[LEDGER_ID]={0} AND [LF].[USERFIELD_ID]={1}", pSql.AddParameter(ledgerId), pSql.AddParameter(userFieldId)))

      'This alias is used to return "0" for not in use.. if we can't find it returns a null which maps to -1 meaning doesn't exist..
      pSql.SetLimit(1) 'Obviously we need to limit to 1 but this returns the predicate alias we can use..
      Dim cAlias As Integer = pSql.AddSelectedField("ISNULL(", ",0) AUF")
      pSql.AddTable(cAlias, "[D_ACCOUNTUSERFIELDS]", "[AF]")
      pSql.SetLimit(cAlias, 1, False)
      pSql.AddField(cAlias, "1")
      pSql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_ACCOUNT]", "[A]")
      pSql.AddJoinPredicate(String.Format("[A].[ID]=[AF].[ACCOUNT_ID] AND [A].[LEDGER_ID]={0}", pSql.AddParameter(ledgerId)))
      pSql.AddPredicate(cAlias, String.Empty, "[AF].[USERFIELD_ID]=[LF].[USERFIELD_ID]")

      ' The outer row exists only when the ledger has this user field linked. The inner select
      ' gives 1 if any account on that ledger carries the field, and ISNULL turns no such account
      ' into 0. No link row yields the -1 default, which falls through to DoesNotExist.
      Select Case QueryDataItemInteger(pSql, -1)
        Case 1
          Return IsInUse.DefinitelyInUse
        Case 0
          Return IsInUse.PossiblyInUse
      End Select
    End Using

    Return IsInUse.DoesNotExist
  End Function 'CheckLedgerUserFieldDef

#End Region

#Region "Ledger Data Item Validation"

  ''' <summary>Validate a given <c>PSFDT_LEDGER</c></summary>
  ''' <param name="ledgerDataItem"></param>
  ''' <returns>A <c>StatusUpdateResult</c></returns>
  Protected Function ValidateData_Ledger(ByVal ledgerDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
    Dim returnStatus As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK 'Default return is A-OK
    Try
      Errors.BeginUse()

      ' A missing item and an item being deleted both return OK without any checks.
      If ledgerDataItem Is Nothing Then Exit Try
      If ledgerDataItem.State = DataStates.PSFDS_FORDELETION Then Exit Try 'Nothing to do

      'Validate the ledger code pattern
      Dim ledgerCode As String = DataValueAsStr(ledgerDataItem, 0)
      ' Only new ledgers have their code pattern checked. The code of an existing ledger is
      ' accepted as stored.
      If ledgerDataItem.State = DataStates.PSFDS_NEW AndAlso Not MELRETIXNetSystem.IsCodeValidPattern(ledgerCode, 12) Then
        Errors.LogError(1066, ledgerCode, "ledger code") 'Valid ledger codes need to consist of A-Z,0-9 and .-# only
        SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
      End If

      'If no description, set the ledger code
      If DataValueAsStr(ledgerDataItem, 1).Length < 1 Then ledgerDataItem.SetValue(1, "Ledger " & ledgerCode)

      'Validate the Ledger Type
      Dim ledgerType As String = DataValueAsStr(ledgerDataItem, 2)
      ' IndexOf tests for a substring, so a run of adjacent letters such as "SP" is accepted as
      ' well as a single letter.
      If ValidLedgerTypes.IndexOf(ledgerType, StringComparison.OrdinalIgnoreCase) < 0 Then
        Errors.LogError(1219, ledgerType)
        SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError)
      End If

      'Validate the default nominal, nothing to validate if nothing is given
      Dim defaultNominal As String = DataValueAsStr(ledgerDataItem, 3)
      ' A blank default nominal is allowed and is not checked.
      If Not String.IsNullOrWhiteSpace(defaultNominal) Then
        Using bo As New PSFBO_Nominals_Base
          'We need to know the nominal exsists on at least one ledger and is not deleted..
          If CInt(bo.CheckNominalAccess(SecurityCheckType.NoCheck, defaultNominal)) = 0 Then
            Errors.LogError(1200, defaultNominal)
            SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
          End If
        End Using
      End If

      Dim acctRange As String = DataValueAsStr(ledgerDataItem, 7)
      If ValidAcctRanges.IndexOf(acctRange, StringComparison.OrdinalIgnoreCase) < 0 Then
        Errors.LogError(1220, acctRange)
        SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError)
      End If

      'Now validate the user's right to create the object at the given level.
      Dim requestedAccessLevel As Integer = DataValueAsInt(ledgerDataItem, 4)
      ' The range is inclusive on both ends. With a group access level of 5, levels 0 to 5 pass
      ' and 6 or -1 fail.
      If requestedAccessLevel < 0 OrElse requestedAccessLevel > ContextUtilities.Session.GroupAccessLevel Then
        Errors.LogError(1038, requestedAccessLevel, ContextUtilities.Session.GroupAccessLevel) '"Nominal Access Level of %1 is out of range [0-%2], access denied."
        SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError)
      End If
      ' An unknown status gets no error. It is silently replaced with "N".
      Dim status As String = DataValueAsStr(ledgerDataItem, 5)
      If ValidDetailStatuses.IndexOf(status, StringComparison.OrdinalIgnoreCase) < 0 Then
        'Default to "New"
        ledgerDataItem.SetValue(5, "N")
      End If

      'Horizonal security extras.. restricting to explicitly granted
      Dim hSec As String = DataValueAsStr(ledgerDataItem, 13)
      ' Anything other than N or E is reset to "N" without an error.
      If "NE".IndexOf(hSec, StringComparison.OrdinalIgnoreCase) < 0 Then
        'Default to "New"
        ledgerDataItem.SetValue(13, "N")
      End If

      'Sanity check that we don't set the default ledger status per record to "E"
      If hSec = "E" Then
        ledgerDataItem.SetValue(5, "O")
      End If

      'Check the document types on primary and secondary payment
      Using bo As New PSFBO_Documents_Base
        Dim dt As String = DataValueAsStr(ledgerDataItem, 15)
        ' The primary payment document type is optional. It is only checked when given.
        If Not String.IsNullOrWhiteSpace(dt) Then
          If CInt(bo.CheckDocType(dt)) = 0 Then
            Errors.LogError(1400, dt)
            SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
          End If
        End If

        dt = DataValueAsStr(ledgerDataItem, 16)
        If Not String.IsNullOrWhiteSpace(dt) Then
          If CInt(bo.CheckDocType(dt)) = 0 Then
            Errors.LogError(1400, dt)
            SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
          End If
        End If
      End Using

      'Validate the entered regex, if there is one and is not empty
      Dim re As String = DataValueAsStr(ledgerDataItem, 21)
      If Not String.IsNullOrWhiteSpace(re) Then
        Try
          ' The Regex is built only to test the pattern's syntax and is then discarded. An invalid
          ' pattern throws, which is recoverable.
          Dim validator As Regex = New Regex(re)
        Catch ex As Exception
          Errors.LogError(1221, re)
          Errors.LogException(ex)
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError)
        End Try
      End If

      'Check the roles
      Dim role As String = DataValueAsStr(ledgerDataItem, 25)
      ' Roles are looked up only when non-blank and changed. A stored role that is left unchanged
      ' is not checked again.
      If Not String.IsNullOrWhiteSpace(role) AndAlso ledgerDataItem.ValueHasChanged(25) Then
        If GetCachedRole(role) Is Nothing Then
          Errors.LogError(8014, "View", role)
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
        End If
      End If

      ' Same rule as above, for the Modify role.
      role = DataValueAsStr(ledgerDataItem, 26)
      If Not String.IsNullOrWhiteSpace(role) AndAlso ledgerDataItem.ValueHasChanged(26) Then
        If GetCachedRole(role) Is Nothing Then
          Errors.LogError(8014, "Modify", role)
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
        End If
      End If

      ' Same rule as above, for the Post role.
      role = DataValueAsStr(ledgerDataItem, 29)
      If Not String.IsNullOrWhiteSpace(role) AndAlso ledgerDataItem.ValueHasChanged(29) Then
        If GetCachedRole(role) Is Nothing Then
          Errors.LogError(8014, "Post", role)
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
        End If
      End If

      ' Same rule as above, for the View Account role.
      role = DataValueAsStr(ledgerDataItem, 27)
      If Not String.IsNullOrWhiteSpace(role) AndAlso ledgerDataItem.ValueHasChanged(27) Then
        If GetCachedRole(role) Is Nothing Then
          Errors.LogError(8014, "View Account", role)
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
        End If
      End If

      ' Same rule as above, for the Modify Account role.
      role = DataValueAsStr(ledgerDataItem, 28)
      If Not String.IsNullOrWhiteSpace(role) AndAlso ledgerDataItem.ValueHasChanged(28) Then
        If GetCachedRole(role) Is Nothing Then
          Errors.LogError(8014, "Modify Account", role)
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
        End If
      End If

      ' Ledger field checks all run and each logs its own error before this point. A failure in
      ' any of them stops here, so user-field and payment-term errors only show once the ledger
      ' fields pass.
      If Not returnStatus = MELRETIXBusinessObjectBase.StatusUpdateResult.OK Then Return returnStatus

      'Now the associated user field didding
      Dim ufdefn As IPSFNetDataList = ledgerDataItem.AssocList(DataTypes.PSFDT_LEDGERUFDEFN)
      If ufdefn.Count > 0 Then
        Dim lustDefn As New List(Of Integer)(ufdefn.Count)
        For Each ufield As IPSFNetDataItem In ufdefn
          ' Items being deleted are neither checked nor added, so removing one link and adding the
          ' same id again is not a duplicate.
          If ufield.State = DataStates.PSFDS_FORDELETION Then Continue For
          Dim defnId As Integer = DataValueAsInt(ufield, 1)
          If ufield.Modified Then
            'Duplicate detection..
            If lustDefn.Contains(defnId) Then
              Errors.LogError(1222) 'User Field allocations for ledgers must be unique
              SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
              ' Only the first duplicate is reported. Later items in the list are not validated.
              Exit For
            End If
            'Exists..
            If CheckUserfieldDef(String.Empty, defnId, False) = MELRETIXBusinessObjectBase.IsInUse.DoesNotExist Then
              Errors.LogError(1223, defnId) 'Invalid user field code specified.
              SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
            End If
          End If
          lustDefn.Add(defnId)

        Next
      End If

      'Now check the payment terms.. we can hold up to 3 templates in the ledger..
      Dim pterm As IPSFNetDataList = ledgerDataItem.AssocList(DataTypes.PSFDT_ACCTTERMS)
      If pterm.Count > 0 Then
        Dim paymentTermNames As New List(Of String)(pterm.Count)
        For Each terms As IPSFNetDataItem In pterm
          If terms.State = DataStates.PSFDS_FORDELETION Then Continue For
          Dim templ As String = DataValueAsStr(terms, 3)
          If terms.Modified Then
            'Duplicate detection..
            If paymentTermNames.Contains(templ) Then
              ' The error carries the ledger code, not the duplicated template name.
              Errors.LogError(1288, ledgerCode) '"Payment Terms Duplicate Entry
              SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
              Exit For
            End If
            'Validate them..
            SetUpdateResult(returnStatus, ValidatePaymentTermProfile(terms))
          End If
          paymentTermNames.Add(templ)
        Next
      End If

    Catch ex As MelretixDataAccessLayerException
      TraceException(ex)
      Errors.LogException(ex)
      returnStatus = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    Catch ex As Exception
      TraceException(ex)
      Errors.LogException(ex, 1037)
      returnStatus = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    Finally
      Errors.EndUse()
    End Try
    Return returnStatus
  End Function

  ''' <summary>Validate a given payment term template profile for a ledger</summary>
  ''' <param name="paymentTermProfile">The data item to sanity check</param>
  ''' <returns></returns>
  Private Function ValidatePaymentTermProfile(ByVal paymentTermProfile As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
    ' Unmodified items and items being deleted pass unchanged, so the method can be called on any
    ' item in the list.
    If Not paymentTermProfile.Modified OrElse paymentTermProfile.State = DataStates.PSFDS_FORDELETION Then Return MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    Dim returnStatus As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK 'Default return is A-OK
    Try
      ' Pairs with EndUse in Finally, including when an exception or early exit leaves the Try.
      Errors.BeginUse()
      Using bo As New PSFBO_Nominals_Base

        Dim templateName As String = DataValueAsStr(paymentTermProfile, 3)
        If String.IsNullOrWhiteSpace(templateName) Then
          ' The template name is blank here, so the error reports the description field.
          Errors.LogError(1289, DataValueAsStr(paymentTermProfile, 5)) '"Missing template identifier for payment terms"
          returnStatus = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
        End If
        ' A new term with no description takes its template name as the description.
        If String.IsNullOrWhiteSpace(DataValueAsStr(paymentTermProfile, 5)) AndAlso templateName.Length >= 0 AndAlso paymentTermProfile.State = DataStates.PSFDS_NEW Then
          paymentTermProfile.ISV(5, templateName)
        End If

        Dim defaultNominal As String = DataValueAsStr(paymentTermProfile, 13)
        ' Unlike the ledger's own default nominal, a blank value here is not skipped and still
        ' goes to the check.
        If CInt(bo.CheckNominalAccess(SecurityCheckType.NoCheck, defaultNominal)) = 0 Then
          Errors.LogError(1200, defaultNominal)
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
        End If

        Dim vendorType As String = DataValueAsStr(paymentTermProfile, 4)
        ' A blank value is rejected explicitly before the IndexOf test, because IndexOf of an
        ' empty string returns 0 and would otherwise pass.
        If String.IsNullOrWhiteSpace(vendorType) OrElse "ONDM".IndexOf(vendorType, StringComparison.OrdinalIgnoreCase) < 0 Then
          Errors.LogError(1212, vendorType, "O,N,D,M") '"Invalid vendor type %1, expected one of %2"
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError)
        End If

        Dim daysPayment As Integer = DataValueAsInt(paymentTermProfile, 7)
        ' Negative day counts are clamped and written back, so -5 is stored as 0.
        If daysPayment < 0 Then daysPayment = 0
        paymentTermProfile.ISV(7, daysPayment)

        Dim daysVAT As Integer = DataValueAsInt(paymentTermProfile, 8)
        If daysVAT < 0 Then daysVAT = 0
        paymentTermProfile.ISV(8, daysVAT)

        Dim maxValuePayment As Decimal = DataValueAsDecimal(paymentTermProfile, 9)
        ' A negative maximum is clamped to 0 and written back. There is no upper limit.
        If maxValuePayment < 0 Then maxValuePayment = 0
        paymentTermProfile.ISV(9, maxValuePayment)

        Dim payMethod As String = DataValueAsStr(paymentTermProfile, 6)
        If String.IsNullOrWhiteSpace(payMethod) OrElse "NG".IndexOf(payMethod, StringComparison.OrdinalIgnoreCase) < 0 Then
          Errors.LogError(1213, payMethod, "N,G") '"Invalid Legacy Payment Method %1 expected one of %2"
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError)
        End If


        Dim stlDisc As Integer = DataValueAsInt(paymentTermProfile, 10)
        ' A negative value is clamped to 0 and written back.
        If stlDisc < 0 Then stlDisc = 0
        paymentTermProfile.ISV(10, stlDisc)


        Dim settlementType As String = DataValueAsStr(paymentTermProfile, 11)
        If String.IsNullOrWhiteSpace(settlementType) OrElse "PA".IndexOf(settlementType, StringComparison.OrdinalIgnoreCase) < 0 Then
          Errors.LogError(1215, settlementType, "P,A") '"Invalid Settlement Terms Method %1 expected one of %2"
          SetUpdateResult(returnStatus, MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError)
        End If

        Dim stlDiscPc As Decimal = DataValueAsDecimal(paymentTermProfile, 12)
        paymentTermProfile.ISV(12, stlDiscPc)

      End Using

    Catch ex As MelretixDataAccessLayerException
      TraceException(ex)
      Errors.LogException(ex)
      returnStatus = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    Catch ex As Exception
      TraceException(ex)
      Errors.LogException(ex, 1037)
      returnStatus = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    Finally
      Errors.EndUse()
    End Try
    Return returnStatus

  End Function

#End Region

#Region "Ledger actions"

#Region "Ledger definition"

  ''' <summary>Returns a new <c>PSFCI_Ledger</c></summary>
  ''' <param name="ledgerCode">The code of the ledger to return</param>
  ''' <returns>A <c>IPSFNetDataItem</c> instance of a <c>PSFCI_Ledger</c></returns>
  ''' <remarks>
  ''' If given a blank or invalid ledger code a new empty <c>PSFCI_Ledger</c> is returned.<br/>
  ''' If given a valid ledger code, a filled <c>PSFCI_Ledger</c> is returned
  ''' </remarks>
  <AutoComplete()> _
  Public Function Ledger(ByVal ledgerCode As String) As IPSFNetDataItem Implements IPSFBO_Ledgers_Base.Ledger
    Try
      Dim ldg As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Ledger), False)
      ' Field 0 holds the ledger code. The overload taking an id sets field 18 instead.
      ldg.InitValue(0, ledgerCode)
      ' The item is marked OK rather than new, so it is not treated as a ledger to be created.
      ldg.State = DataStates.PSFDS_OK
      Return ldg
    Finally
      'Consider this auto_complete (regardless of the outcome) as we really don't need the transaction.
      CompleteTransaction(True)
    End Try
  End Function

  ''' <summary>Returns a new <c>PSFCI_Ledger</c></summary>
  ''' <param name="ledgerId">The Id of the ledger to return</param>
  ''' <returns>A <c>IPSFNetDataItem</c> instance of a <c>PSFCI_Ledger</c></returns>
  ''' <remarks>
  ''' If given a blank or invalid ledger Id a new empty <c>PSFCI_Ledger</c> is returned.<br/>
  ''' If given a valid ledger Id, a filled <c>PSFCI_Ledger</c> is returned
  ''' </remarks>
  <AutoComplete()> _
  Public Function Ledger(ByVal ledgerId As Integer) As IPSFNetDataItem Implements IPSFBO_Ledgers_Base.Ledger
    Try
      Dim ldg As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Ledger), False)
      ' Field 18 holds the ledger id.
      ldg.InitValue(18, ledgerId)
      ldg.State = DataStates.PSFDS_OK
      Return ldg
    Finally
      'Consider this auto_complete (regardless of the outcome) as we really don't need the transaction.
      CompleteTransaction(True)
    End Try
  End Function

  ''' <summary>Returns a list or ledgers</summary>
  ''' <param name="filter">The filter to apply</param>
  ''' <param name="order">The order to apply</param>
  ''' <param name="securityFilter">The security filter to apply</param>
  ''' <returns>Returns a list of ledgers</returns>
  ''' <remarks>
  ''' Applies the relevant <c>ReadLedger</c> access based on the group access level to filter the list based on privilege
  ''' </remarks>
  <AutoComplete()> _
  Public Function LedgerList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Ledgers_Base.LedgerList
    Try
      Return CreateNewDataList(GetType(PSFCL_Ledgers), filter, order, False, securityFilter)
    Catch ex As Exception
      TraceException(ex)
      Throw
    Finally
      ' Completes the transaction whether the list is built or the exception is rethrown.
      CompleteTransaction(True)
    End Try
  End Function

  ''' <summary>Returns a list or ledgers</summary>
  ''' <param name="filter">The filter to apply</param>
  ''' <param name="order">The order to apply</param>
  ''' <returns>Returns a list of ledgers</returns>
  ''' <remarks>
  ''' Applies the relevant <c>ReadLedger</c> access based on the group access level to filter the list based on privilege
  ''' </remarks>
  <AutoComplete()> _
  Public Function LedgerList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Ledgers_Base.LedgerList
    ' No security filter is applied when none is given.
    Return LedgerList(filter, order, SecurityAccessFilter.ShowAll)
  End Function

  ''' <summary>Returns a list or ledgers</summary>
  ''' <param name="filter">The filter to apply</param>
  ''' <returns>Returns a list of ledgers</returns>
  ''' <remarks>
  ''' Applies the relevant <c>ReadLedger</c> access based on the group access level to filter the list based on privilege
  ''' </remarks>
  <AutoComplete()> _
  Public Function LedgerList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Ledgers_Base.LedgerList
    ' No order and no security filter are applied when none are given.
    Return LedgerList(filter, String.Empty, SecurityAccessFilter.ShowAll)
  End Function

  ''' <summary>Checks for the existance and usage of the given ledger code</summary>
  ''' <param name="ledgerCode">The ledger code to check</param>
  ''' <returns>A <c>IsInUse</c> result</returns>
  <AutoComplete()> _
  Public Function CheckLedger(ByVal ledgerCode As String) As IsInUse Implements IPSFBO_Ledgers_Base.CheckLedger
    ' A blank code returns DoesNotExist without querying.
    If String.IsNullOrWhiteSpace(ledgerCode) Then Return IsInUse.DoesNotExist
    Try
      Using pSql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
        'Security implications? - There site is essnetially trusted
        pSql.NoTableLocks = True

        Dim cAlias As Integer
        'This query basically looks for use on the ledger in the following possible places..
        pSql.AddStatement()

        'This one tests for the ledger entries, so if the ledger is not in use at all..
        pSql.AddTable("[M_LEDGER]", "[L]")
        ' The code goes in as a parameter, not as text in the SQL.
        pSql.AddStatementPredicate("[L].[LEDGER]=" & pSql.AddParameter(ledgerCode))

        'Is it a default nominal on a ledger? (This is an open ended relationship and is actually ok) 
        'Return immediately as a possibly inuse anyway..
        ' This alias is used to return "0" for not in use.. if we can't find it returns a null which maps to -1 meaning doesn't exist..
        cAlias = pSql.AddSelectedField("ISNULL(", ",0)") 'Obviously we need to limit to 1 but this returns the predicate alias we can use..
        pSql.SetLimit(cAlias, 1, False)
        pSql.AddTable(cAlias, "[M_NOMINAL]")
        pSql.AddField(cAlias, "1")
        ' The subselect is correlated on the outer ledger row's ID, since the code alone does not
        ' identify nominals.
        pSql.AddPredicate(cAlias, String.Empty, "[LEDGER_ID]=[L].[ID]")

        'Does it have any accounts on the ledger? - Returning inuse as the likelihood of an account ID being entered 
        'on the ledger besides access to this function is low enough for us to skip vetting every id in the system against every single account..
        cAlias = pSql.AddSelectedField("ISNULL(", ",0)", True) 'Obviously we need to limit to 1 but this returns the predicate alias we can use..
        pSql.SetLimit(cAlias, 1, False)
        pSql.AddTable(cAlias, "[M_ACCOUNT]")
        pSql.AddField(cAlias, "1")
        pSql.AddPredicate(cAlias, String.Empty, "[LEDGER_ID]=[L].[ID]")


        ' 0 means the ledger row exists but has no nominals or accounts. 1 or 2 means at least one
        ' of them was found. No ledger row gives the -1 default, which is reported as
        ' DoesNotExist.
        Select Case QueryDataItemInteger(pSql, -1)
          Case 0
            Return IsInUse.NotInUse
          Case 1, 2
            Return IsInUse.DefinitelyInUse
          Case Else
            'Not in use, verify does not exist.. (Query failed)
            Return IsInUse.DoesNotExist
        End Select
      End Using

    Finally
      CompleteTransaction(True)
    End Try
  End Function

  ''' <summary>Checks for the existance and usage of the given ID</summary>
  ''' <param name="ledgerId">The ledger ID to check</param>
  ''' <returns>A <c>IsInUse</c> result</returns>
  <AutoComplete()> _
  Public Function CheckLedger(ByVal ledgerId As Integer) As IsInUse Implements IPSFBO_Ledgers_Base.CheckLedger
    ' Integer.MinValue is treated as "no id" and returns DoesNotExist without querying.
    If ledgerId = Integer.MinValue Then Return IsInUse.DoesNotExist
    Try
      Using pSql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
        'Security implications? - There site is essnetially trusted
        pSql.NoTableLocks = True

        Dim cAlias As Integer
        'This query basically looks for use on the ledger in the following possible places..
        pSql.AddStatement()

        'This one tests for the ledger entries, so if the ledger is not in use at all..
        pSql.AddTable("[M_LEDGER]", "[L]")
        pSql.AddStatementPredicate("[L].[ID]=" & pSql.AddParameter(ledgerId))

        'Is it a default nominal on a ledger? (This is an open ended relationship and is actually ok) 
        'Return immediately as a possibly inuse anyway..
        ' This alias is used to return "0" for not in use.. if we can't find it returns a null which maps to -1 meaning doesn't exist..
        cAlias = pSql.AddSelectedField("ISNULL(", ",0)") 'Obviously we need to limit to 1 but this returns the predicate alias we can use..
        pSql.SetLimit(cAlias, 1, False)
        pSql.AddTable(cAlias, "[M_NOMINAL]")
        pSql.AddField(cAlias, "1")
        ' The id is passed in directly, so the subselects filter on the parameter instead of
        ' correlating on the outer row.
        pSql.AddPredicate(cAlias, String.Empty, "[LEDGER_ID]=" & pSql.AddParameter(ledgerId))

        'Does it have any accounts on the ledger? - Returning inuse as the likelihood of an account ID being entered 
        'on the ledger besides access to this function is low enough for us to skip vetting every id in the system against every single account..
        cAlias = pSql.AddSelectedField("ISNULL(", ",0)", True) 'Obviously we need to limit to 1 but this returns the predicate alias we can use..
        pSql.SetLimit(cAlias, 1, False)
        pSql.AddTable(cAlias, "[M_ACCOUNT]")
        pSql.AddField(cAlias, "1")
        pSql.AddPredicate(cAlias, String.Empty, "[LEDGER_ID]=" & pSql.AddParameter(ledgerId))


        Select Case QueryDataItemInteger(pSql, -1)
          Case 0
            Return IsInUse.NotInUse
          Case 1, 2
            Return IsInUse.DefinitelyInUse
          Case Else
            'Not in use, verify does not exist.. (Query failed)
            Return IsInUse.DoesNotExist
        End Select
      End Using

    Finally
      CompleteTransaction(True)
    End Try
  End Function

#End Region

#Region "Ledger like properties"

  ''' <summary>Returns the ledger title(description) for a given ledger code</summary>
  ''' <param name="ledgerCode">The code for the ledger title</param>
  ''' <returns>A string containing the ledger title.</returns>
  <AutoComplete()> _
  Public Function LedgerTitle(ByVal ledgerCode As String) As String Implements IPSFBO_Ledgers_Base.LedgerTitle
    If String.IsNullOrWhiteSpace(ledgerCode) Then Return String.Empty
    Try
      Dim ledger As XmlElement = GetCachedLedger(ledgerCode)
      If ledger Is Nothing Then Return String.Empty
      ' GetAttribute returns an empty string when the attribute is absent, so a ledger with no
      ' title also returns empty.
      Return ledger.GetAttribute("d")
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  ''' <summary>Returns the ledger type given a ledger code</summary>
  ''' <param name="ledgerCode">The code for the ledger title</param>
  ''' <returns>A string containing the ledger type (from <c>LedgerTypes.XML</c>).</returns>
  <AutoComplete()> _
  Public Function [Type](ByVal ledgerCode As String) As String Implements IPSFBO_Ledgers_Base.Type
    If String.IsNullOrWhiteSpace(ledgerCode) Then Return String.Empty

    Dim ledger As XmlElement = GetCachedLedger(ledgerCode)
    If ledger Is Nothing Then Return String.Empty
    ' GetAttribute returns an empty string when the attribute is absent.
    Return ledger.GetAttribute("h")
  End Function

#End Region

#End Region

#Region "IPSFBusinessObject members"

  ''' <summary>Validates an updateable set of data items in memory ready for an update (commit)</summary>
  ''' <param name="dataList">A <c>PSFNetClasses.PSFDataList</c> containing the list to validate</param>
  ''' <returns>A <c>StatusUpdateResult</c> informing the caller if the data is valid or not</returns>
  <AutoComplete()> _
  Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
    Errors.BeginUse()
    Try
      'Check against nothingness first...
      If dataList Is Nothing Then
        Errors.LogError(1041)
        Return StatusUpdateResult.FatalError
      End If
      If dataList.Count = 0 Then Return StatusUpdateResult.OK 'Nothing to do

      Dim returnResult As StatusUpdateResult = StatusUpdateResult.OK
      For itemCounter As Integer = 0 To dataList.Count - 1
        ' Every item is validated even after one fails, so all errors are logged in one pass.
        SetUpdateResult(returnResult, ValidateData(dataList.Item(itemCounter)))
      Next
      Return returnResult
    Finally
      Errors.EndUse()
    End Try
  End Function

  ''' <summary>Validates an updateable data items in memory ready for an update (commit)</summary>
  ''' <param name="dataItem">A <c>PSFNetClasses.PSFDataItem</c> containing the item to validate</param>
  ''' <returns>A <c>StatusUpdateResult</c> informing the caller if the data is valid or not</returns>
  <AutoComplete()> _
  Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
    Errors.BeginUse()
    Try
      ResetCache()

      'In the unlikely event that an empty or unloaded data item is passed...
      If dataItem Is Nothing Then
        Errors.LogError(1043)
        Return StatusUpdateResult.FatalError
      End If
      ' Items in error, unavailable or never set cannot be validated and fail at once.
      If dataItem.State = DataStates.PSFDS_ERROR OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
        Errors.LogError(1063, dataItem.DataType, dataItem.State)
        Return StatusUpdateResult.FatalError
      End If
      'Is the dataItem or any child of the dataitem updateable according to state and related updating data process...
      CheckObjectUpdateableState(dataItem)

      ' A previously validated item returns OK without re-running any check, even if its values
      ' changed since.
      If dataItem.Validated Then Return StatusUpdateResult.OK 'Nothing to do

      ' Defaults to fatal, so any data type other than a ledger fails after logging 1044.
      Dim returnResult As StatusUpdateResult = StatusUpdateResult.FatalError
      Select Case dataItem.DataType
        Case DataTypes.PSFDT_LEDGER
          returnResult = ValidateData_Ledger(dataItem)
        Case Else
          Errors.LogError(1044, dataItem.DataType)
      End Select

      ' Only a clean OK marks the item as validated. An item with a recoverable error is checked
      ' again in full on the next call.
      dataItem.Validated = (returnResult = StatusUpdateResult.OK)
      Return returnResult
    Finally
      Errors.EndUse()
    End Try
  End Function

#End Region

End Class
#End Region
