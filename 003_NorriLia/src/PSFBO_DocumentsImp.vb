' Accepts or rejects authorisation for the current user on accounting documents, document details,
' interim documents, purchasing documents and details, and nominal splits. After marking, it
' recomputes the document's overall authorisation status from its parts and saves the document.
' Each interface method ensures a session and hands off to an AcceptOrReject* wrapper. The wrapper
' checks the item type, application mode and admin override, opens an error scope and an event
' queue, and refuses documents whose authorisation is already complete. It then marks the matching
' items top-down (document, details, splits) and saves, while the status recomputation reads that
' same hierarchy back. Each wrapper's Finally block passes one ok flag to EndEventQueue and
' CompleteTransaction, so the event queue and the transaction both end with the call's result.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Json
Imports MELRETIXLicenceClient
Imports MELRETIXLicenceClient.LicenceUtilities
Imports MELRETIXLogger
Imports System.Web
Imports System.Transactions
Imports System.Data.SqlTypes
Imports System.util
Imports System.EnterpriseServices
Imports MELRETIXNetSystem

<System.Runtime.InteropServices.ComVisible(False)>
<Transaction(TransactionOption.Required)>
<MELRETIXContext()>
Partial Public Class PSFBO_Documents
	Inherits PSFBO_Documents_Base
	Implements IPSFBO_Documents
	Implements IPSFBO_Authorisation

    Private _documentEventQueueUsage As Integer = 0

    ''' <summary>
    ''' Message numbers for the texts in MelretixErrors.resx.
    ''' </summary>
    Private Enum ErrorNumbers
        ''' <summary>
        ''' Logged when detail-level authorisation finishes but the document's order processing
        ''' status differs from the requested one, and that requested status's cached definition has
        ''' AttributeSetDetails set.
        ''' </summary>
        ErriAuthByBlocksStatusTransition = 3400
        ''' <summary>
        ''' Passed alongside any exception other than MelretixDataAccessLayerException caught while
        ''' saving authorisation changes.
        ''' </summary>
        ErriUnexpectedError = 3401
    End Enum

    ''' <summary>
    ''' The class implements IPSFBO_Authorisation itself, so callers reaching authorisation through
    ''' the documents interface work on this same instance and its session.
    ''' </summary>
    Public ReadOnly Property Authorisation() As IPSFBO_Authorisation Implements IPSFBO_Documents.Authorisation
        Get
            ' Returning Me rather than a new object keeps the same session and transaction context
            ' for the authorisation calls.
            Return Me
        End Get
    End Property

    '' IPSFBO_Authorisation implementations - those which rely on all of the batch's changes becoming active at once (since all succeed or all fail).
    <AutoComplete()>
    Private Function AcceptAccountingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.AcceptAccountingDocument

        ' A session is ensured before delegating because the helpers read ContextUtilities.Session
        ' for the app mode and admin flag before doing any work.
        EnsureHaveSession()
        ' The accept and reject entry points differ only in the accept flag they pass; all
        ' validation lives in the shared helper.
        Return AcceptOrRejectAccountingDocument(mode, document, True, adminOverride)
    End Function

    ''' <summary>
    ''' AutoComplete makes the COM+ transaction vote to commit when the method returns normally and
    ''' to abort when it throws.
    ''' </summary>
    <AutoComplete()>
    Private Function RejectAccountingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.RejectAccountingDocument

        EnsureHaveSession()
        Return AcceptOrRejectAccountingDocument(mode, document, False, adminOverride)
    End Function

    <AutoComplete()>
    Private Function AcceptAccountingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.AcceptAccountingDetail

        EnsureHaveSession()
        ' A single detail is marked, but the parent document is validated and saved, as in the
        ' helper below.
        Return AcceptOrRejectAccountingDetail(mode, detail, True, adminOverride)
    End Function

    <AutoComplete()>
    Private Function RejectAccountingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.RejectAccountingDetail

        EnsureHaveSession()
        Return AcceptOrRejectAccountingDetail(mode, detail, False, adminOverride)
    End Function

    <AutoComplete()>
    Private Function AcceptInterimDocument(ByVal document As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.AcceptInterimDocument

        EnsureHaveSession()
        ' The interim path has no mode parameter; the helper always works in Standard mode.
        Return AcceptOrRejectInterimDocument(document, True, adminOverride)
    End Function

    <AutoComplete()>
    Private Function RejectInterimDocument(ByVal document As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.RejectInterimDocument

        EnsureHaveSession()
        Return AcceptOrRejectInterimDocument(document, False, adminOverride)
    End Function

    <AutoComplete()>
    Private Function AcceptPurchasingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, Optional ByVal acceptOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.AcceptPurchasingDocument

        EnsureHaveSession()
        ' Order processing statuses are forwarded unchanged; Nothing or blank means no order
        ' processing status is stamped later.
        Return AcceptOrRejectPurchasingDocument(mode, document, True, acceptOrderProcessingStatus, mixedOrderProcessingStatus, adminOverride)
    End Function

    <AutoComplete()>
    Private Function RejectPurchasingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, Optional ByVal rejectOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.RejectPurchasingDocument

        EnsureHaveSession()
        Return AcceptOrRejectPurchasingDocument(mode, document, False, rejectOrderProcessingStatus, mixedOrderProcessingStatus, adminOverride)
    End Function

    <AutoComplete()>
    Private Function AcceptPurchasingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, Optional ByVal acceptOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.AcceptPurchasingDetail

        EnsureHaveSession()
        Return AcceptOrRejectPurchasingDetail(mode, detail, True, acceptOrderProcessingStatus, mixedOrderProcessingStatus, adminOverride)
    End Function

    <AutoComplete()>
    Private Function RejectPurchasingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, Optional ByVal rejectOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.RejectPurchasingDetail

        EnsureHaveSession()
        ' Reject uses the same pair of status parameters, so the caller chooses which status
        ' rejected items should get.
        Return AcceptOrRejectPurchasingDetail(mode, detail, False, rejectOrderProcessingStatus, mixedOrderProcessingStatus, adminOverride)
    End Function

    <AutoComplete()>
    Private Function AcceptNominalSplit(ByVal mode As AuthorisationMode, ByVal split As IPSFNetDataItem, Optional ByVal acceptOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.AcceptNominalSplit

        EnsureHaveSession()
        ' Only the split is marked, but the whole owning document is recomputed and saved.
        Return AcceptOrRejectNominalSplit(mode, split, True, acceptOrderProcessingStatus, mixedOrderProcessingStatus, adminOverride)
    End Function

    <AutoComplete()>
    Private Function RejectNominalSplit(ByVal mode As AuthorisationMode, ByVal split As IPSFNetDataItem, Optional ByVal rejectOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean _
        Implements IPSFBO_Authorisation.RejectNominalSplit

        EnsureHaveSession()
        Return AcceptOrRejectNominalSplit(mode, split, False, rejectOrderProcessingStatus, mixedOrderProcessingStatus, adminOverride)
    End Function

    <AutoComplete()>
    Private Overloads Function IsAuthorisationMatch(ByVal authorisingUser As String) As Boolean _
       Implements IPSFBO_Authorisation.IsAuthorisationMatch

        ' Delegates to the two-argument overload with no admin override.
        Return IsAuthorisationMatch(authorisingUser, False)
    End Function

    ''' <summary>
    ''' Marks the document header and all of its details for the current user, then saves. It
    ''' returns False when the document is already complete, is not in the register period, or the
    ''' save fails. When no item was assigned to the user, nothing is saved and True is returned.
    ''' </summary>
    Private Function AcceptOrRejectAccountingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, ByVal accept As Boolean, ByVal adminOverride As Boolean) As Boolean
        If document Is Nothing Then
            Throw New ArgumentNullException("document")
        End If
        ' Only full documents are accepted here; interim documents use a different data type and
        ' go through AcceptOrRejectInterimDocument.
        If document.DataType <> DataTypes.PSFDT_DOCUMENT Then
            Throw New ArgumentException("A document was expected", "document")
        End If
        If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACC Then
            Throw New System.InvalidOperationException("This method is only valid in Accounting mode")
        End If
        ' A non-admin session asking for an override fails at once instead of the flag being
        ' silently ignored.
        If adminOverride AndAlso Not ContextUtilities.Session.InAdminMode Then
            Throw New ArgumentException("Only admin users can override authorisation", "adminOverride")
        End If

        ' The Finally block reads ok, so each early failure must assign it before leaving; the
        ' Ensure* checks do this through the assignment on the line that calls them.
        Dim ok As Boolean = True
        Try
            ' BeginUse is paired with EndUse in Finally; the Ensure* checks and the save log their
            ' errors into Errors between the two.
            Errors.BeginUse()

            MELRETIXBusinessObjectBase.BeginEventQueue()

            ' AndAlso short-circuits, so once the document is found complete the register check
            ' and its error number are skipped; each check logs its own error.
            ok = EnsureAuthorisationNotComplete(document) AndAlso EnsureDocumentBeingAuthorisedInRegister(document)
            If Not ok Then
                Return False
            End If

            ' A False result means nothing matched the user, so no save happens and ok stays True.
            If AcceptOrRejectDocumentItem(mode, document, accept, adminOverride) Then
                ok = SaveDocumentAuthorisationChanges(mode, document)
            End If

            Return ok
        Finally
            ' In Finally, the event queue is ended and the error scope closed before the
            ' transaction is completed, all with the same ok value.
            MELRETIXBusinessObjectBase.EndEventQueue(ok)
            Errors.EndUse()

            MELRETIXBusinessObjectBase.CompleteTransaction(ok)
        End Try
    End Function

    ''' <summary>
    ''' Marks one detail (and, in Purchasing mode, its nominal splits). The completeness and
    ''' register checks and the recomputed status all use the parent document header, so that is
    ''' what gets validated and saved.
    ''' </summary>
    Private Function AcceptOrRejectAccountingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, ByVal accept As Boolean, ByVal adminOverride As Boolean) As Boolean
        If detail Is Nothing Then
            Throw New ArgumentNullException("detail")
        End If
        If detail.DataType <> DataTypes.PSFDT_DOCDETAIL Then
            Throw New ArgumentException("A document detail was expected", "detail")
        End If
        If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACC Then
            Throw New System.InvalidOperationException("This method is only valid in Accounting mode")
        End If
        If adminOverride AndAlso Not ContextUtilities.Session.InAdminMode Then
            Throw New ArgumentException("Only admin users can override authorisation", "adminOverride")
        End If

        Dim ok As Boolean = True
        Try
            Errors.BeginUse()
            MELRETIXBusinessObjectBase.BeginEventQueue()

            ' The parent is found through the detail's association. A detail without one sets ok
            ' to False before throwing, so the Finally block ends the queue and transaction as
            ' failed.
            Dim document As IPSFNetDataItem = detail.AssocItem(DataTypes.PSFDT_DOCUMENT)
            If document Is Nothing Then
                ok = False
                Throw New System.InvalidOperationException("Document detail item is not correctly parented to a document")
            End If

            ' The checks apply to the parent document, not the detail, because the status fields
            ' they read live on the document.
            ok = EnsureAuthorisationNotComplete(document) AndAlso EnsureDocumentBeingAuthorisedInRegister(document)
            If Not ok Then
                Return False
            End If

            ' Only this detail and its splits are marked, yet the save recomputes the document
            ' status over every detail.
            If AcceptOrRejectDocumentDetailItem(mode, detail, accept, adminOverride) Then
                ok = SaveDocumentAuthorisationChanges(mode, document)
            End If

            Return ok
        Finally
            MELRETIXBusinessObjectBase.EndEventQueue(ok)
            Errors.EndUse()

            MELRETIXBusinessObjectBase.CompleteTransaction(ok)
        End Try
    End Function

    ''' <summary>
    ''' Interim documents skip the app-mode and register-period checks. Mode is fixed to Standard
    ''' because the interim path reads only field 5 and writes only field 6.
    ''' </summary>
    Private Function AcceptOrRejectInterimDocument(ByVal document As IPSFNetDataItem, ByVal accept As Boolean, ByVal adminOverride As Boolean) As Boolean
        If document Is Nothing Then
            Throw New ArgumentNullException("document")
        End If
        If document.DataType <> DataTypes.PSFDT_INTERIMDOC Then
            Throw New ArgumentException("An interim document was expected", "document")
        End If
        If adminOverride AndAlso Not ContextUtilities.Session.InAdminMode Then
            Throw New ArgumentException("Only admin users can override authorisation", "adminOverride")
        End If

        Dim ok As Boolean = True
        Try
            Errors.BeginUse()

            MELRETIXBusinessObjectBase.BeginEventQueue()

            ok = EnsureAuthorisationNotComplete(document)
            If Not ok Then
                Return False
            End If

            ' AcceptOrRejectDocumentItem leaves through its interim branch, so no details are
            ' visited.
            If AcceptOrRejectDocumentItem(AuthorisationMode.Standard, document, accept, adminOverride) Then
                ok = SaveDocumentAuthorisationChanges(AuthorisationMode.Standard, document)
            End If

            Return ok
        Finally
            MELRETIXBusinessObjectBase.EndEventQueue(ok)
            Errors.EndUse()

            MELRETIXBusinessObjectBase.CompleteTransaction(ok)
        End Try
    End Function

    ''' <summary>
    ''' Like the accounting variant, but it requires Purchasing mode and validates both order
    ''' processing statuses. It saves through SaveDistributionDocumentAuthorisationChanges, which
    ''' may also stamp the document's order processing status once authorisation is complete.
    ''' </summary>
    Private Function AcceptOrRejectPurchasingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, _
                                                      ByVal accept As Boolean, ByVal orderProcessingStatus As String, ByVal mixedOrderProcessingStatus As String, _
                                                      ByVal adminOverride As Boolean) As Boolean
        If document Is Nothing Then
            Throw New ArgumentNullException("document")
        End If
        If document.DataType <> DataTypes.PSFDT_DOCUMENT Then
            Throw New ArgumentException("A document was expected", "document")
        End If
        If ContextUtilities.Session.AppMode <> AppModes.APPMODE_PURCH Then
            Throw New System.InvalidOperationException("This method is only valid in Purchasing mode")
        End If
        If adminOverride AndAlso Not ContextUtilities.Session.InAdminMode Then
            Throw New ArgumentException("Only admin users can override authorisation", "adminOverride")
        End If

        Dim ok As Boolean = True
        Try
            Errors.BeginUse()

            MELRETIXBusinessObjectBase.BeginEventQueue()

            ' Blank statuses pass validation; a non-blank status must satisfy DocStatusExists,
            ' otherwise error 10266 is logged with that code.
            ok = EnsureAuthorisationNotComplete(document) AndAlso _
                EnsureAuthorisationOrderProcessingStatusValid(orderProcessingStatus) AndAlso EnsureAuthorisationOrderProcessingStatusValid(mixedOrderProcessingStatus)
            If Not ok Then
                Return False
            End If

            ' Both statuses travel down to the detail level, where DetailLevel mode can stamp them
            ' on individual details.
            If AcceptOrRejectDocumentItem(mode, document, accept, adminOverride, orderProcessingStatus, mixedOrderProcessingStatus) Then
                ok = SaveDistributionDocumentAuthorisationChanges(mode, document, orderProcessingStatus, mixedOrderProcessingStatus)
            End If

            Return ok
        Finally
            MELRETIXBusinessObjectBase.EndEventQueue(ok)
            Errors.EndUse()

            MELRETIXBusinessObjectBase.CompleteTransaction(ok)
        End Try
    End Function

    Private Function AcceptOrRejectPurchasingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, _
                                                    ByVal accept As Boolean, ByVal orderProcessingStatus As String, ByVal mixedOrderProcessingStatus As String, _
                                                    ByVal adminOverride As Boolean) As Boolean
        If detail Is Nothing Then
            Throw New ArgumentNullException("detail")
        End If
        If detail.DataType <> DataTypes.PSFDT_DOCDETAIL Then
            Throw New ArgumentException("A document detail was expected", "detail")
        End If
        If ContextUtilities.Session.AppMode <> AppModes.APPMODE_PURCH Then
            Throw New System.InvalidOperationException("This method is only valid in Purchasing mode")
        End If
        If adminOverride AndAlso Not ContextUtilities.Session.InAdminMode Then
            Throw New ArgumentException("Only admin users can override authorisation", "adminOverride")
        End If

        Dim ok As Boolean = True
        Try
            Errors.BeginUse()
            MELRETIXBusinessObjectBase.BeginEventQueue()

            ' The same parent lookup as the accounting detail path; ok is cleared before the throw
            ' so Finally reports failure.
            Dim document As IPSFNetDataItem = detail.AssocItem(DataTypes.PSFDT_DOCUMENT)
            If document Is Nothing Then
                ok = False
                Throw New System.InvalidOperationException("Document detail item is not correctly parented to a document")
            End If

            ok = EnsureAuthorisationNotComplete(document) AndAlso _
                 EnsureAuthorisationOrderProcessingStatusValid(orderProcessingStatus) AndAlso EnsureAuthorisationOrderProcessingStatusValid(mixedOrderProcessingStatus)
            If Not ok Then
                Return False
            End If

            ' In DetailLevel mode the marked detail may receive its own order processing status
            ' before the document is recomputed.
            If AcceptOrRejectDocumentDetailItem(mode, detail, accept, adminOverride, orderProcessingStatus, mixedOrderProcessingStatus) Then
                ok = SaveDistributionDocumentAuthorisationChanges(mode, document, orderProcessingStatus, mixedOrderProcessingStatus)
            End If

            Return ok
        Finally
            MELRETIXBusinessObjectBase.EndEventQueue(ok)
            Errors.EndUse()

            MELRETIXBusinessObjectBase.CompleteTransaction(ok)
        End Try
    End Function

    ''' <summary>
    ''' Walks from split to detail to document and marks only the split. In DetailLevel mode it may
    ''' then stamp the owning detail's order processing status before the whole document is
    ''' recomputed and saved.
    ''' </summary>
    Private Function AcceptOrRejectNominalSplit(ByVal mode As AuthorisationMode, ByVal split As IPSFNetDataItem, _
                                                ByVal accept As Boolean, ByVal orderProcessingStatus As String, ByVal mixedOrderProcessingStatus As String, _
                                                ByVal adminOverride As Boolean) As Boolean
        If split Is Nothing Then
            Throw New ArgumentNullException("split")
        End If
        If split.DataType <> DataTypes.PSFDT_NOMSPLIT Then
            Throw New ArgumentException("A nominal split was expected", "split")
        End If
        If ContextUtilities.Session.AppMode <> AppModes.APPMODE_PURCH Then
            Throw New System.InvalidOperationException("This method is only valid in Purchasing mode")
        End If
        If adminOverride AndAlso Not ContextUtilities.Session.InAdminMode Then
            Throw New ArgumentException("Only admin users can override authorisation", "adminOverride")
        End If

        Dim ok As Boolean = True
        Try
            Errors.BeginUse()

            MELRETIXBusinessObjectBase.BeginEventQueue()

            If ContextUtilities.Session.AppMode <> AppModes.APPMODE_PURCH Then
                ok = False
                Throw New System.InvalidOperationException("Nominal split item is not correctly parented to a document detail")
            End If
            ' Each link in the chain is required; a missing link clears ok and throws, so the
            ' transaction completes as failed.
            Dim docDetail As IPSFNetDataItem = split.AssocItem(DataTypes.PSFDT_DOCDETAIL)
            If docDetail Is Nothing Then
                ok = False
                Throw New System.InvalidOperationException("Unable to determine ownding detail for split")
            End If
            Dim document As IPSFNetDataItem = docDetail.AssocItem(DataTypes.PSFDT_DOCUMENT)
            If document Is Nothing Then
                ok = False
                Throw New System.InvalidOperationException("Document detail item is not correctly parented to a document")
            End If

            ok = EnsureAuthorisationNotComplete(document) AndAlso _
                 EnsureAuthorisationOrderProcessingStatusValid(orderProcessingStatus) AndAlso EnsureAuthorisationOrderProcessingStatusValid(mixedOrderProcessingStatus)
            If Not ok Then
                Return False
            End If

            ' A split that does not match the user returns False, which skips the save and leaves
            ' ok True.
            If AcceptOrRejectNominalSplitItem(split, accept, adminOverride) Then
                ' Only DetailLevel mode stamps per-detail statuses; Standard mode leaves that to
                ' the document-level save.
                If (mode = AuthorisationMode.DetailLevel) AndAlso (docDetail IsNot Nothing) Then
                    SetDetailOrderProcessingStatusIfComplete(docDetail, orderProcessingStatus, mixedOrderProcessingStatus)
                End If
                ' The save recomputes status across every detail and split of the document, not
                ' just this split's detail.
                ok = SaveDistributionDocumentAuthorisationChanges(mode, document, orderProcessingStatus, mixedOrderProcessingStatus)
            End If

            Return ok
        Finally
            MELRETIXBusinessObjectBase.EndEventQueue(ok)
            Errors.EndUse()

            MELRETIXBusinessObjectBase.CompleteTransaction(ok)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one field on the document or below it matched the user and was
    ''' overwritten. The loop does not stop at the first match, so every detail is visited and
    ''' marked.
    ''' </summary>
    Private Function AcceptOrRejectDocumentItem(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, ByVal accept As Boolean, _
                                              ByVal adminOverride As Boolean, Optional ByVal orderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing) As Boolean
        Dim relevantItem As Boolean = False

        ' Interim documents hold a single user field and no details, so they are handled and
        ' returned here.
        If (document.DataType() = DataTypes.PSFDT_INTERIMDOC) Then
            'interim document authorisation
            If IsAuthorisationMatch(CUtils.DataValueAsStr(document, 5), adminOverride) Then
                ' The field is overwritten with the accept or reject marker; only these two marker
                ' values are later counted as decided.
                document.ISV(5, IIf(accept, AuthorisationUserAuthorised, AuthorisationUserRejected))
                relevantItem = True
            End If
            Return relevantItem
        End If

        ' Field 29 on a full document header holds the header-level authoriser value; a header
        ' match alone is enough to make the call relevant.
        If IsAuthorisationMatch(CUtils.DataValueAsStr(document, 29), adminOverride) Then
            document.ISV(29, IIf(accept, AuthorisationUserAuthorised, AuthorisationUserRejected))
            relevantItem = True
        End If

        ' The detail helper's mode and statuses are passed through, so DetailLevel stamping also
        ' happens when a whole document is marked.
        For Each detail As IPSFNetDataItem In document.AssocList(DataTypes.PSFDT_DOCDETAIL)
            If AcceptOrRejectDocumentDetailItem(mode, detail, accept, adminOverride, orderProcessingStatus, mixedOrderProcessingStatus) Then
                relevantItem = True
            End If
        Next
        Return relevantItem
    End Function

    ''' <summary>
    ''' Marks the detail's own field 48 and, in Purchasing mode, each of its nominal splits. It
    ''' returns True if any of them matched the user.
    ''' </summary>
    Private Function AcceptOrRejectDocumentDetailItem(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, ByVal accept As Boolean, _
                                               ByVal adminOverride As Boolean, Optional ByVal orderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing) As Boolean
        Dim relevantItem As Boolean = False

        'detail's level of authorisation
        If IsAuthorisationMatch(CUtils.DataValueAsStr(detail, 48), adminOverride) Then
            detail.ISV(48, IIf(accept, AuthorisationUserAuthorised, AuthorisationUserRejected))
            relevantItem = True
        End If

        ' Accounting mode never looks at nominal splits, matching
        ' UpdateDocumentAuthorisationStatus, which also ignores splits there.
        If ContextUtilities.Session.AppMode = AppModes.APPMODE_PURCH Then
            For Each split As IPSFNetDataItem In detail.AssocList(DataTypes.PSFDT_NOMSPLIT)
                If AcceptOrRejectNominalSplitItem(split, accept, adminOverride) Then
                    relevantItem = True
                End If
            Next
        End If

        ' Stamping is attempted only when this call changed something, so untouched details keep
        ' their order processing status.
        If relevantItem AndAlso mode = AuthorisationMode.DetailLevel AndAlso ContextUtilities.Session.AppMode = AppModes.APPMODE_PURCH Then
            SetDetailOrderProcessingStatusIfComplete(detail, orderProcessingStatus, mixedOrderProcessingStatus)
        End If

        Return relevantItem
    End Function

    ''' <summary>
    ''' The split's authoriser value is in field 15; a non-matching split is left unchanged and
    ''' reported as not relevant.
    ''' </summary>
    Private Function AcceptOrRejectNominalSplitItem(ByVal split As IPSFNetDataItem, ByVal accept As Boolean, ByVal adminOverride As Boolean) As Boolean
        'split's level of authorisation
        If Not IsAuthorisationMatch(CUtils.DataValueAsStr(split, 15), adminOverride) Then
            Return False
        End If
        split.ISV(15, IIf(accept, AuthorisationUserAuthorised, AuthorisationUserRejected))
        Return True
    End Function

    ''' <summary>
    ''' Sets the detail's field 26 only when every non-blank authoriser value on the detail and its
    ''' splits is a final marker. For example, with the detail blank and two splits marked
    ''' authorised and rejected, a supplied mixed status is written; with the mixed status blank,
    ''' the plain status is written instead.
    ''' </summary>
    Private Sub SetDetailOrderProcessingStatusIfComplete(ByVal detail As IPSFNetDataItem, ByVal orderProcessingStatus As String, ByVal mixedOrderProcessingStatus As String)
        If String.IsNullOrWhiteSpace(orderProcessingStatus) Then
            Return 'nothing to do
        End If

        Dim authorised As Boolean = False
        Dim rejected As Boolean = False

        ' A blank detail value is neither counted nor treated as blocking; only non-blank values
        ' other than the two markers stop the update.
        Dim detailStatus As String = CUtils.DataValueAsStr(detail, 48)
        If Not String.IsNullOrWhiteSpace(detailStatus) Then
            Select Case detailStatus
                Case AuthorisationUserAuthorised : authorised = True
                Case AuthorisationUserRejected : rejected = True
                Case Else : Return 'don't mess with partial or incomplete authorisated items
            End Select
        End If

        For Each split As IPSFNetDataItem In detail.AssocList(DataTypes.PSFDT_NOMSPLIT)
            Dim splitStatus As String = CUtils.DataValueAsStr(DirectCast(split, IPSFNetDataItem), 15)
            If Not String.IsNullOrWhiteSpace(splitStatus) Then
                Select Case splitStatus
                    Case AuthorisationUserAuthorised : authorised = True
                    Case AuthorisationUserRejected : rejected = True
                    ' One pending split is enough to leave the detail's order processing status
                    ' unchanged.
                    Case Else : Return 'don't mess with partial or incomplete authorisated items
                End Select
            End If
        Next

        ' When every value is blank, nothing was decided, so the detail is left untouched.
        If Not (authorised OrElse rejected) Then
            Return 'don't set order processing status if no relevant items present
        End If
        If authorised AndAlso rejected Then
            'use mixed order processing status if available and if we're dealing with both authorised and rejected items
            If Not String.IsNullOrWhiteSpace(mixedOrderProcessingStatus) Then
                detail.ISV(26, mixedOrderProcessingStatus)
                Return
            End If
        End If
        ' Reached both for single-outcome details and for mixed ones when no mixed status was
        ' supplied.
        detail.ISV(26, orderProcessingStatus)
    End Sub

    ''' <summary>
    ''' Interim documents keep their overall status in field 6 and full documents in field 30, the
    ''' same fields the status updaters write. Error 10434 is logged when that status is already
    ''' complete.
    ''' </summary>
    Private Function EnsureAuthorisationNotComplete(ByVal document As IPSFNetDataItem) As Boolean
        If document.DataType() = DataTypes.PSFDT_INTERIMDOC Then
            If Not IsCompletedStatus(CUtils.DataValueAsStr(document, 6)) Then
                Return True
            End If
        Else
            If Not IsCompletedStatus(CUtils.DataValueAsStr(document, 30)) Then
                Return True
            End If
        End If

        Errors.LogError(10434)
        Return False
    End Function

    ''' <summary>
    ''' Authorised, rejected and mixed count as complete; partial or any other value leaves the
    ''' document open for further authorisation.
    ''' </summary>
    Private Shared Function IsCompletedStatus(ByVal authorisationStatus As String) As Boolean
        Return (authorisationStatus = AuthorisationStatusAuthorised) OrElse (authorisationStatus = AuthorisationStatusRejected) OrElse (authorisationStatus = AuthorisationStatusMixed)
    End Function

    ''' <summary>
    ''' TheRegisterPeriod must succeed, and the document's fields 7 and 6 must equal the returned
    ''' period and posting. Fields 7 and 6 are the same ones UpdateDocumentAuthorisationStatus
    ''' rewrites after full authorisation in Accounting mode.
    ''' </summary>
    Private Function EnsureDocumentBeingAuthorisedInRegister(ByVal document As IPSFNetDataItem) As Boolean
        Dim registerPeriod As String = Nothing
        Dim registerPosting As String = Nothing
        If TheRegisterPeriod(registerPeriod, registerPosting, False) AndAlso _
            (CUtils.DataValueAsStr(document, 7) = registerPeriod) AndAlso _
            (CUtils.DataValueAsStr(document, 6) = registerPosting) Then
            Return True
        End If
        Errors.LogError(10276)
        Return False
    End Function

    ''' <summary>
    ''' Recomputes the overall status in memory and then persists it. Exceptions are logged rather
    ''' than rethrown and become False, which the caller passes to EndEventQueue and
    ''' CompleteTransaction.
    ''' </summary>
    Private Function SaveDocumentAuthorisationChanges(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem) As Boolean
        Try
            If document.DataType() = DataTypes.PSFDT_INTERIMDOC Then
                UpdateInterimDocumentAuthorisationStatus(document)
            Else
                UpdateDocumentAuthorisationStatus(mode, document)
            End If
            ' Only StatusUpdateResult.OK counts as success; any other update result returns False
            ' without logging here.
            Return UpdateData(document) = StatusUpdateResult.OK
        Catch ex As MelretixDataAccessLayerException
            Errors.LogException(ex)
            Return False
        Catch ex As Exception
            ' This also catches the InvalidOperationException UpdateDocumentAuthorisationStatus
            ' throws when no period can be found, logging it with the unexpected-error number.
            Errors.LogException(ex, ErrorNumbers.ErriUnexpectedError)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Derives field 30 from three flags gathered over the header, the details, and (outside
    ''' Accounting mode) the splits. Blank values are ignored, and any non-blank value other than
    ''' the two markers counts as not yet authorised. If every value is blank, field 30 is left
    ''' unchanged.
    ''' </summary>
    Private Shared Sub UpdateDocumentAuthorisationStatus(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem)
        Dim foundAuthorised As Boolean = False
        Dim foundRejected As Boolean = False
        Dim foundNotYetAuthorised As Boolean = False
        ' Accounting mode judges only the header and details; splits are never authorised there.
        Dim doDetailedChecks As Boolean = ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACC
        Dim docHeaderADStatus As String = CUtils.DataValueAsStr(document, 29)
        If Not String.IsNullOrWhiteSpace(docHeaderADStatus) Then
            Select Case docHeaderADStatus
                Case AuthorisationUserAuthorised : foundAuthorised = True
                Case AuthorisationUserRejected : foundRejected = True
                Case Else : foundNotYetAuthorised = True
            End Select
        End If

        For Each detail As IPSFNetDataItem In document.AssocList(DataTypes.PSFDT_DOCDETAIL)
            'detail's level of authorisation
            Dim detailADStatus As String = CUtils.DataValueAsStr(detail, 48)
            If Not String.IsNullOrWhiteSpace(detailADStatus) Then
                Select Case detailADStatus
                    Case AuthorisationUserAuthorised : foundAuthorised = True
                    Case AuthorisationUserRejected : foundRejected = True
                    Case Else : foundNotYetAuthorised = True
                End Select
            End If

            If doDetailedChecks Then
                For Each split As IPSFNetDataItem In detail.AssocList(DataTypes.PSFDT_NOMSPLIT)
                    'split's level of authorisation
                    Dim splitADStatus As String = CUtils.DataValueAsStr(DirectCast(split, IPSFNetDataItem), 15)
                    If Not String.IsNullOrWhiteSpace(splitADStatus) Then
                        Select Case splitADStatus
                            Case AuthorisationUserAuthorised : foundAuthorised = True
                            Case AuthorisationUserRejected : foundRejected = True
                            Case Else : foundNotYetAuthorised = True
                        End Select
                        ' Once all three flags are set, no later item can change the outcome, so
                        ' the inner and outer loops both stop early.
                        If foundAuthorised AndAlso foundRejected AndAlso foundNotYetAuthorised Then
                            Exit For
                        End If
                    End If
                Next
            End If
            If foundAuthorised AndAlso foundRejected AndAlso foundNotYetAuthorised Then
                Exit For
            End If
        Next

        Dim hasValidDocState As Boolean = False
        ' Example in Standard mode: one detail rejected and another still pending still gives
        ' Rejected, because a rejection decides the document at once.
        If mode = AuthorisationMode.Standard Then
            If foundRejected Then
                'any item rejected, so doc's rejected
                document.ISV(30, AuthorisationStatusRejected)
                hasValidDocState = True
            ElseIf Not foundNotYetAuthorised Then
                If foundAuthorised Then
                    'only item being authorised, so doc's authorised
                    document.ISV(30, AuthorisationStatusAuthorised)
                    hasValidDocState = True
                End If
            End If
        Else
            'detail level autorisation (only purchasing)
            hasValidDocState = (Not foundNotYetAuthorised) AndAlso (foundAuthorised OrElse foundRejected)
            If hasValidDocState Then
                If Not foundRejected Then
                    document.ISV(30, AuthorisationStatusAuthorised)
                ElseIf Not foundAuthorised Then
                    document.ISV(30, AuthorisationStatusRejected)
                Else
                    document.ISV(30, AuthorisationStatusMixed)
                End If
            End If
        End If

        ' Partial is written only if something was decided; a document with only pending values
        ' keeps its previous status.
        If Not hasValidDocState Then
            If foundAuthorised OrElse foundRejected Then
                'not all items authorised/rejected - doc partially authorised
                document.ISV(30, AuthorisationStatusPartial)
            End If
        End If

        ' Only Accounting mode does this, and only when the result is Authorised; the check reads
        ' back the value just written to field 30.
        If hasValidDocState AndAlso (ContextUtilities.Session.AppMode = AppModes.APPMODE_ACC) AndAlso _
            (CUtils.DataValueAsStr(document, 30) = AuthorisationStatusAuthorised) Then

            'for acc mode only, recalculate period and posting if doc's fully authorised
            Dim docPeriod As String = Nothing
            Dim docPosting As String = Nothing
            ' The period is looked up from the date in field 5. A failure throws, and the save
            ' methods catch it, log it and return False.
            If Not TheLatestPeriod(CUtils.DataValueAsDate(document, 5), docPeriod, docPosting, True) Then
                Throw New InvalidOperationException("Failed to determine period for authorised document")
            End If
            document.ISV(7, docPeriod)
            document.ISV(6, docPosting)
        End If
    End Sub

    ''' <summary>
    ''' Maps the single user field 5 onto the overall status in field 6; a blank field 5 leaves
    ''' field 6 unchanged.
    ''' </summary>
    Private Shared Sub UpdateInterimDocumentAuthorisationStatus(ByVal document As IPSFNetDataItem)
        Dim docADStatus As String = CUtils.DataValueAsStr(document, 5)
        If Not String.IsNullOrWhiteSpace(docADStatus) Then
            Select Case docADStatus
                Case AuthorisationUserAuthorised : document.ISV(6, AuthorisationStatusAuthorised)
                Case AuthorisationUserRejected : document.ISV(6, AuthorisationStatusRejected)
                ' Any non-marker value becomes Partial, which EnsureAuthorisationNotComplete still
                ' treats as open.
                Case Else : document.ISV(6, AuthorisationStatusPartial) 'ERROR? just mark it partial anyway.
            End Select
        End If
    End Sub

    ''' <summary>
    ''' A blank status counts as valid because it means no status will be stamped later.
    ''' </summary>
    Private Function EnsureAuthorisationOrderProcessingStatusValid(ByVal orderProcessingStatus As String) As Boolean
        If String.IsNullOrWhiteSpace(orderProcessingStatus) OrElse DocStatusExists(orderProcessingStatus) Then
            Return True
        End If
        Errors.LogError(10266, orderProcessingStatus)
        Return False
    End Function

    ''' <summary>
    ''' Recomputes the authorisation status, then stamps the document's order processing status once
    ''' authorisation is complete and a status was supplied. It saves only if the DetailLevel
    ''' consistency check below passes.
    ''' </summary>
    Private Function SaveDistributionDocumentAuthorisationChanges(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, _
                                                                  ByVal orderProcessingStatus As String, ByVal mixedOrderProcessingStatus As String) As Boolean
        Try
            UpdateDocumentAuthorisationStatus(mode, document)
            Dim docStatusCode As String = CUtils.DataValueAsStr(document, PSFCI_Document.FieldIndices.ciAuthStatus)
            ' Only a complete status (authorised, rejected or mixed) triggers stamping, so partial
            ' documents keep their current order processing status.
            If Not String.IsNullOrWhiteSpace(orderProcessingStatus) AndAlso IsCompletedStatus(docStatusCode) Then
                'automatically set the order processing status if authorisation is completed
                If (mode = AuthorisationMode.DetailLevel) AndAlso (docStatusCode = AuthorisationStatusMixed) AndAlso (Not String.IsNullOrWhiteSpace(mixedOrderProcessingStatus)) Then
                    'if fully authorised, but both Authorised and Rejected statuses exist, then set to mixedOrderProcessingStatus
                    document.ISV(PSFCI_Document.FieldIndices.ciOpStatus, mixedOrderProcessingStatus)
                Else
                    'if fully authorised and same Authorised and Rejected statuses exist, then set to orderProcessingStatus
                    document.ISV(PSFCI_Document.FieldIndices.ciOpStatus, orderProcessingStatus)
                End If
            End If

            ' This is read after any stamping, so it reflects the value that will be saved.
            Dim newDocStatusCode As String = CUtils.DataValueAsStr(document, PSFCI_Document.FieldIndices.ciOpStatus)
            ' Example: in DetailLevel mode the mixed status was stamped, but the requested
            ' status's cached definition has AttributeSetDetails true. The values differ, so error
            ' 3400 is logged with both codes and nothing is saved.
            If (mode = AuthorisationMode.DetailLevel) AndAlso (Not String.IsNullOrWhiteSpace(orderProcessingStatus)) AndAlso _
               (newDocStatusCode <> orderProcessingStatus) AndAlso _
               (CUtils.StrAsBoolean(GetCachedDocStatus(orderProcessingStatus)?.GetAttribute(AttributeSetDetails))) Then

                Errors.LogError(ErrorNumbers.ErriAuthByBlocksStatusTransition, orderProcessingStatus, newDocStatusCode)
                Return False
            End If

            ' The save is reached only after the recompute and the consistency check, so a refused
            ' status change never reaches UpdateData.
            Return UpdateData(document) = StatusUpdateResult.OK
        Catch ex As MelretixDataAccessLayerException
            Errors.LogException(ex)
            Return False
        Catch ex As Exception
            Errors.LogException(ex, ErrorNumbers.ErriUnexpectedError)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overrides the base cleanup hook with an empty body; the authorisation methods here assign no
    ''' instance fields, so there is nothing for it to reset.
    ''' </summary>
    Protected Overrides Sub Cleanup()

    End Sub
End Class
