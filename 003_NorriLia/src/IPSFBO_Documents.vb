' Adds posting operations on top of IPSFBO_Documents_Base: allocating detail lines, getting
' document numbers, moving a document into a period, recording purchase document events and
' changing a document's status. The allocations and GetDocNum come back as a Boolean or a result
' code. The two status changes return a StatusUpdateResult.
Imports NorriLia.PSFBO_Documents
Imports NorriLia.PSFBO_Documents_Base

''' <summary>
''' A variable of this type also exposes every IPSFBO_Documents_Base and IPSFBO_Base member, so code
''' that only needs lookups can hold the narrower base interface instead.
''' </summary>
Public Interface IPSFBO_Documents
    Inherits IPSFBO_Documents_Base

    ''' <summary>
    ''' The property is read-only here, so callers take the authorisation object the implementation
    ''' supplies and cannot replace it through this interface.
    ''' </summary>
    ReadOnly Property Authorisation() As IPSFBO_Authorisation

#Region "Psf19: General Ledger"

    '- Allocate0:
    Function Allocate0(ByVal detailIds As String) As Boolean
    '- Allocate1:
    Function Allocate1(ByVal documentSelectionCriteria As String, _
                       ByVal nominalCode As String, _
                       ByVal accountCode As String) As Boolean
    '- Allocate2:
    Function Allocate2(ByVal detailIds As String, _
                       ByVal currencyWriteoffDocumentType As String, _
                       ByVal allocationWriteoffDocumentType As String) As Boolean
#End Region

#Region "GetDocNum"

    '- GetDocNum:
    Function GetDocNum(ByVal documentType As String, ByRef documentNumber As Integer, ByVal reserveTheNumber As Boolean, ByVal useAlternativeIfNecessary As Boolean) As PSFBO_Documents.DNERR

#End Region
    '- MoveDocIntoPeriod
    Sub MoveDocIntoPeriod(ByVal documentType As String, _
                          ByVal documentNumber As Integer)
    ''' <summary>
    ''' This overload names the target yearCode and periodCode explicitly; the two-argument form
    ''' above leaves the choice of period to the implementation.
    ''' </summary>
    Sub MoveDocIntoPeriod(ByVal documentType As String, _
                          ByVal documentNumber As Integer, _
                          ByVal yearCode As String, _
                          ByVal periodCode As String)
    '- SimplePurchDocEvent
    Sub SimplePurchDocEvent(ByVal documentType As String, _
                            ByVal documentNumber As Integer, _
                            ByVal [event] As String, _
                            ByVal action As String, _
                            ByVal oldValue As String, _
                            ByVal newValue As String)

    '- MoveDocumentOutOfHold:
    Function MoveDocumentOutOfHold(ByVal documentId As Integer) As MELRETIXBusinessObjectBase.StatusUpdateResult

    '- PromoteDocumentToActuals:
    Function PromoteDocumentToActuals(ByVal documentId As Integer) As MELRETIXBusinessObjectBase.StatusUpdateResult

End Interface
