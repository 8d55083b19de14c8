''' <summary>
''' Accepting and rejecting documents, details and nominal splits that wait for authorisation.
''' </summary>
Public Interface IPSFBO_Authorisation

    ''' <summary>
    ''' Each Accept function has a Reject twin with the same arguments; mode picks
    ''' AuthorisationMode.Standard or DetailLevel, adminOverride defaults to False, and the result
    ''' is a Boolean.
    ''' </summary>
    Function AcceptAccountingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean
    Function RejectAccountingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean
    ''' <summary>
    ''' This pair acts on one detail of an accounting document rather than on the whole document.
    ''' </summary>
    Function AcceptAccountingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean
    Function RejectAccountingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean
    ''' <summary>
    ''' The interim pair takes no AuthorisationMode, only the document and the override.
    ''' </summary>
    Function AcceptInterimDocument(ByVal document As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean
    Function RejectInterimDocument(ByVal document As IPSFNetDataItem, Optional ByVal adminOverride As Boolean = False) As Boolean
    ''' <summary>
    ''' Purchasing items also take two optional order processing status strings, defaulting to
    ''' Nothing: one for the accept (or reject) outcome and one for a mixed outcome.
    ''' </summary>
    Function AcceptPurchasingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, Optional ByVal acceptOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean
    Function RejectPurchasingDocument(ByVal mode As AuthorisationMode, ByVal document As IPSFNetDataItem, Optional ByVal rejectOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean
    Function AcceptPurchasingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, Optional ByVal acceptOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean
    Function RejectPurchasingDetail(ByVal mode As AuthorisationMode, ByVal detail As IPSFNetDataItem, Optional ByVal rejectOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean
    ''' <summary>
    ''' Nominal splits take the same arguments as purchasing details.
    ''' </summary>
    Function AcceptNominalSplit(ByVal mode As AuthorisationMode, ByVal split As IPSFNetDataItem, Optional ByVal acceptOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean
    Function RejectNominalSplit(ByVal mode As AuthorisationMode, ByVal split As IPSFNetDataItem, Optional ByVal rejectOrderProcessingStatus As String = Nothing, Optional ByVal mixedOrderProcessingStatus As String = Nothing, Optional ByVal adminOverride As Boolean = False) As Boolean
    ''' <summary>
    ''' Takes the authorising user as a string and answers whether it matches.
    ''' </summary>
    Function IsAuthorisationMatch(ByVal authorisingUser As String) As Boolean

End Interface
