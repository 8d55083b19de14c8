' Read-side contract for documents: lookups of document types, documents, interim and recurring
' documents, detail lines and status codes, plus checks used before posting such as CanCreate,
' IsCommitted and UserCanPostToNominalAccount. Single records come back as IPSFNetDataItem and
' sets as IPSFNetDataList. Most list members grow by overloads that add an order string and then a
' SecurityAccessFilter. Where a fromHold flag appears, the caller chooses between held and
' ordinary documents explicitly.
Imports NorriLia.PSFBO_Documents
Imports NorriLia.PSFBO_Documents_Base

Public Interface IPSFBO_Documents_Base
    Inherits IPSFBO_Base

#Region "Psf19: General Ledger"

    '- Options:
    ReadOnly Property Options() As MELRETIXOpts_Documents

    '- DocType:
    Function DocType(ByVal documentType As String) As IPSFNetDataItem
    ''' <summary>
    ''' Answers with a MELRETIXBusinessObjectBase.IsInUse value rather than a Boolean, so callers
    ''' must test for the specific enum member they care about.
    ''' </summary>
    Function CheckDocType(ByVal documentType As String) As MELRETIXBusinessObjectBase.IsInUse
    Function HasTemplate(ByVal documentType As String) As Boolean
    Function SeqControl(ByVal documentType As String) As PSFBO_Documents_Base.SeqControlTypes
    '- DocTypeList:
    Function DocTypeList() As IPSFNetDataList
    ''' <summary>
    ''' The DocTypeList overloads build up in steps: filter only, then filter and order, then a
    ''' SecurityAccessFilter as well; the parameterless form above takes none of them.
    ''' </summary>
    Function DocTypeList(ByVal filter As String) As IPSFNetDataList
    Function DocTypeList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function DocTypeList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    '- Document:
    Function Document(ByVal documentId As Integer) As IPSFNetDataItem
    ''' <summary>
    ''' Lookups by id and by type plus number each come with and without fromHold; the forms without
    ''' it leave the hold choice to the implementation.
    ''' </summary>
    Function Document(ByVal documentId As Integer, ByVal fromHold As Boolean) As IPSFNetDataItem
    Function Document(ByVal documentType As String, ByVal documentNumber As Integer) As IPSFNetDataItem
    Function Document(ByVal documentType As String, ByVal documentNumber As Integer, ByVal fromHold As Boolean) As IPSFNetDataItem
    '- DocumentList:
    Function DocumentList(ByVal filter As String) As IPSFNetDataList
    Function DocumentList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    ''' <summary>
    ''' Unlike DocTypeList, DocumentList has no parameterless form, and fromHold appears only
    ''' together with securityFilter, so a caller who wants held documents must also pass a filter
    ''' setting.
    ''' </summary>
    Function DocumentList(ByVal filter As String, ByVal order As String, ByVal fromHold As Boolean, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    '- InterimDocument:
    Function InterimDocument(ByVal interimDocumentId As Integer) As IPSFNetDataItem
    ''' <summary>
    ''' A parameterless list form exists for interim documents, but not for DocumentList or
    ''' RecurringDocumentList. A single interim document is fetched by its own interim id, not by
    ''' type and number.
    ''' </summary>
    Function InterimDocumentList() As IPSFNetDataList
    Function InterimDocumentList(ByVal filter As String) As IPSFNetDataList
    Function InterimDocumentList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function InterimDocumentList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    '- RecurringDocument:
    Function RecurringDocument(ByVal nameOfDocument As String) As IPSFNetDataItem
    ''' <summary>
    ''' Recurring documents are keyed by a name string; the list overloads follow the same pattern
    ''' of filter, order and securityFilter.
    ''' </summary>
    Function RecurringDocumentList(ByVal filter As String) As IPSFNetDataList
    Function RecurringDocumentList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function RecurringDocumentList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList

#End Region

#Region "Psf28: Progression"
    '- DetailsForProgression:
    Function CountDetailsForProgression(ByVal fromDocumentType As String, _
                                        ByVal toDocumentType As String, _
                                        ByVal supplierLocationCode As String, _
                                        ByVal filterOnDocNominal As Boolean) As Integer


    '- DetailList:
    Function DetailList(ByVal detailLineIds As String) As IPSFNetDataList
    ''' <summary>
    ''' Detail line ids arrive as one String rather than an array, so the caller has to build that
    ''' string in whatever form the implementation parses.
    ''' </summary>
    Function DetailList(ByVal detailLineIds As String, ByVal order As String, ByVal fromHold As Boolean, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList

    '- DetailsForProgression:
    Function DetailsForProgression(ByVal fromDocumentType As String, ByVal toDocumentType As String, _
                                   ByVal supplierLocationCode As String, ByVal filterOnDocumentNominal As Boolean) As IPSFNetDataList

#End Region

#Region "Sign Reversal New for Payroll0"
    Function SignReversal(ByVal documentType As String) As PSFBO_Documents_Base.SignReversalType
#End Region

#Region "Validate Documents"

    '- Can create Document:
    Function CanCreate(ByVal documentType As String, _
                       ByRef initialStatus As String) As Boolean

    ''' <summary>
    ''' IsCommitted can be asked either for a document type alone or for a type in a particular
    ''' status.
    ''' </summary>
    Function IsCommitted(ByVal documentType As String, ByVal documentStatus As String) As Boolean
    Function IsCommitted(ByVal documentType As String) As Boolean

    '- UserCanPostToNominalAccount:
    Function UserCanPostToNominalAccount(ByVal nominalCode As String, ByVal accountCode As String) As Boolean
    ''' <summary>
    ''' Each overload adds one qualifier, first companyCode and then databaseId; the shorter forms
    ''' leave the company and the database to the implementation.
    ''' </summary>
    Function UserCanPostToNominalAccount(ByVal nominalCode As String, ByVal accountCode As String, ByVal companyCode As String) As Boolean
    Function UserCanPostToNominalAccount(ByVal nominalCode As String, ByVal accountCode As String, ByVal companyCode As String, ByVal databaseId As Integer) As Boolean

#End Region


    '- DocumentStatus:
    Function DocumentStatus(ByVal documentStatusCode As String) As IPSFNetDataItem
    Function DocumentStatusList() As IPSFNetDataList
    Function DocumentStatusList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function DocumentStatusList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList

    ''' <summary>
    ''' Takes a whole IPSFNetDataItem rather than a key, so the caller passes the item it already
    ''' holds.
    ''' </summary>
    Function HasDocumentChangedInDatabase(ByVal documentDataItem As IPSFNetDataItem) As Boolean


End Interface
