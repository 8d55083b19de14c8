' Reads and updates document-type settings, number ranges, document counters and document rows for
' the document business objects. Table names are resolved from the session's application mode
' through the shared table properties, and a hold flag selects the hold copy of the document,
' detail and detail-value tables. Number allocation works in stages: GetNextNumberInRange,
' FirstFreeNumberInRange and GetNextNumberAvailable propose a number. ReserveDocumentNumber then
' advances the range's NEXTNUMBER and the type's DOCCOUNT, and UnreserveDocumentNumber winds both
' back only while the released number is still the most recent. DtlProgressionSQL builds union SQL
' text selecting purchasing detail IDs that can progress to another document type.
Imports System.Data.SqlClient
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports System.Xml
Imports GARRIVIKNetObjectsDatabase

''' <summary>Provides access to the base document information</summary>
<ComVisible(False)> _
<MELRETIXContext()> _
<Transaction(TransactionOption.NotSupported)> _
Partial Public Class PSFBO_Documents_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Documents_Base

#Region "Private Members"

    ''' <summary>
    ''' Marker value in the authorising-user slot; IsAuthorisationMatch treats it as a settled entry
    ''' that no user can match.
    ''' </summary>
    Public Const AuthorisationUserAuthorised As String = "*AUTHORISED*"

    ''' <summary>
    ''' Marker value in the authorising-user slot; IsAuthorisationMatch treats it, like the
    ''' authorised marker, as never matching a user.
    ''' </summary>
    Public Const AuthorisationUserRejected As String = "*REJECTED*"

    ''' <summary>
    ''' Authorisation status strings stored alongside documents; only the user markers above are
    ''' checked in this class.
    ''' </summary>
    Public Const AuthorisationStatusCreated As String = "CREATED"

    Public Const AuthorisationStatusPartial As String = "PARTIAL"

    Public Const AuthorisationStatusAuthorised As String = "AUTHORISED"

    Public Const AuthorisationStatusRejected As String = "REJECTED"

    ''' <summary>
    ''' Status string alongside CREATED, PARTIAL, AUTHORISED and REJECTED; it is not read anywhere
    ''' in this class.
    ''' </summary>
    Public Const AuthorisationStatusMixed As String = "MIXED"

    ''' <summary>Document index: Forward</summary>
    Protected Const Nrm As Integer = 0
    ''' <summary>Document index: Reversal</summary>
    Protected Const Rev As Integer = 1

    ''' <summary>Contains the document type and sequence control of the current document</summary>
    Protected ReadOnly TheDocumentType As String()
    ''' <summary>
    ''' Forward document number of the document currently held; Integer.MinValue means none, and
    ''' DocExists only short-cuts when this is zero or more.
    ''' </summary>
    Protected TheFwdDocNum As Integer = Integer.MinValue

    ''' <summary>Interdatabase commitment document type</summary>
    Protected Const InterDatabaseCommitmentDocumentType As String = "IDC"

    ''' <summary>
    ''' Backing field for options; the methods here read the Options property (for TestMode) rather
    ''' than this field directly.
    ''' </summary>
    Private _options As MELRETIXOpts_Documents

    ''' <summary>
    ''' Holds the four sequence-control letters declared below: A (auto), N (none), R (ranged) and C
    ''' (controlled).
    ''' </summary>
    Private Const ValidRangeTypes As String = "ANRC"

    ''' <summary>
    ''' Sequence-control code letter, one of the characters in ValidRangeTypes.
    ''' </summary>
    Protected Const SequenceControlAuto As String = "A"

    Protected Const SequenceControlNone As String = "N"

    Private Const SequenceControlRanged As String = "R"

    Private Const SequenceControlControlled As String = "C"

    ''' <summary>
    ''' Prefix for interim document sequence names; it is not used by the methods in this class.
    ''' </summary>
    Protected Const InterimDocumentSequence As String = "ITM_DNUM_"

    ''' <summary>
    ''' Each character is a single-letter code accepted as a detail status.
    ''' </summary>
    Private Const ValidDetailStatuses As String = "NOH"

    ''' <summary>
    ''' Each character is a single-letter code accepted as a reversal type.
    ''' </summary>
    Private Const ValidReversalTypes As String = "NFO"

#End Region

#Region "Protected Members"

    ''' <summary>Default constructor</summary>
    Public Sub New()
        ' New String(2) {} creates three slots (indexes 0 to 2); Nrm and Rev address the first
        ' two, the forward and reversal document types.
        TheDocumentType = New String(2) {}
    End Sub

    ''' <summary>
    '''  Check if an authorisation is pending by this user
    ''' </summary>
    Protected Function IsAuthorisationMatch(authorisingUser As String, adminOverride As Boolean) As Boolean
        ' A blank user, or one equal to the REJECTED or AUTHORISED user marker, never matches,
        ' even with the admin override.
        If String.IsNullOrWhiteSpace(authorisingUser) OrElse
           authorisingUser = AuthorisationUserRejected OrElse
           authorisingUser = AuthorisationUserAuthorised Then
            ' Marker entries are already resolved, so they must fail before the admin override can
            ' turn them into a match.
            Return False
        End If

        ' With a real user or group name present, an administrator override matches without
        ' comparing against the session.
        If adminOverride Then
            Return True
        End If

        ' Matches either the session user ID or the session user group, ignoring case, so
        ' "Finance" and "FINANCE" both match a group entry.
        Return String.Equals(Session.UserId, authorisingUser, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(Session.UserGroup, authorisingUser, StringComparison.OrdinalIgnoreCase)
    End Function

    '''<summary>Does the tidying up</summary>
    Protected Overrides Sub Cleanup()
    End Sub

    ''' <summary>
    ''' Resolves the document header table for the current application mode; hold=True gives the
    ''' hold copy used by the holdData paths such as DocExists.
    ''' </summary>
    Protected Shared ReadOnly Property DocumentTable(hold As Boolean) As String
        Get
            If Not hold Then
                Return TableName(Session.AppMode, TableNames.TBL_DOCS)
            Else
                Return TableName(Session.AppMode, TableNames.TBL_DOCS_HOLD)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Always the live (non-hold) document table for the current mode; number allocation and
    ''' reservation read this one.
    ''' </summary>
    Protected Shared ReadOnly Property DocumentTable() As String
        Get
            Return TableName(Session.AppMode, TableNames.TBL_DOCS)
        End Get
    End Property

    ''' <summary>
    ''' Same hold/live switch as DocumentTable, but for the detail-line table.
    ''' </summary>
    Protected Shared ReadOnly Property DetailTable(hold As Boolean) As String
        Get
            If Not hold Then
                Return TableName(Session.AppMode, TableNames.TBL_DTLS)
            Else
                Return TableName(Session.AppMode, TableNames.TBL_DTLS_HOLD)
            End If
        End Get
    End Property

    Protected Shared ReadOnly Property DetailTable() As String
        Get
            Return TableName(Session.AppMode, TableNames.TBL_DTLS)
        End Get
    End Property

    ''' <summary>
    ''' Table linking detail lines to each other.
    ''' </summary>
    Protected Shared ReadOnly Property DetailRefTable() As String
        Get
            Return TableName(Session.AppMode, TableNames.TBL_DTLREF)
        End Get
    End Property

    ''' <summary>
    ''' Per-document-type settings table: holds CURRENCY, CALCDISCOUNTS and the DOCCOUNT counter
    ''' used by numbering.
    ''' </summary>
    Protected Shared ReadOnly Property DocTypeTable() As String
        Get
            Return TableName(Session.AppMode, TableNames.TBL_DTYP)
        End Get
    End Property

    ''' <summary>
    ''' Number-range table with FIRSTNUMBER, LASTNUMBER and NEXTNUMBER per document type.
    ''' </summary>
    Protected Shared ReadOnly Property RangeTable() As String
        Get
            Return TableName(Session.AppMode, TableNames.TBL_DTRNG)
        End Get
    End Property

    ''' <summary>
    ''' Hold/live switch for the detail user-field value table, matching DetailTable(hold).
    ''' </summary>
    Protected Shared ReadOnly Property DetailUserfieldValueTable(hold As Boolean) As String
        Get
            If Not hold Then
                Return TableName(Session.AppMode, TableNames.TBL_DA_VALUES)
            Else
                Return TableName(Session.AppMode, TableNames.TBL_DA_VALUES_HOLD)
            End If
        End Get
    End Property

    ''' <summary>Gets the currency of the document type in the current application mode (if applicable)</summary>
    ''' <param name="documentType">Document type</param>
    ''' <returns>Document currency</returns>
    Private Shared Function CurrencyFromDocType(ByVal documentType As String) As String
        ' Only application mode 0 carries a currency per document type; any other mode, or a blank
        ' type, yields an empty string without a query.
        If Session.AppMode <> 0 OrElse String.IsNullOrWhiteSpace(documentType) Then
            Return String.Empty
        End If

        Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
            psh.AddStatement()
            ' Read-only lookup, so no table locks are requested; SetLimit(1) keeps it to a single
            ' row.
            psh.NoTableLocks = True
            psh.AddTable(DocTypeTable)
            psh.SetLimit(1)
            psh.AddField("[CURRENCY]")
            psh.AddStatementPredicate("[DOCTYPE]=" & psh.AddParameter(documentType))

            ' QueryDataItemString returns the CURRENCY value of that first row.
            Return QueryDataItemString(psh)
        End Using
    End Function

    ''' <summary>Gets a value indicating whether the line value should include a discount in the base currency</summary>
    ''' <param name="documentType">Document type</param>
    ''' <returns>True if a discount should be included</returns>
    Private Shared Function ShouldCalculateDiscount(ByVal documentType As String) As Boolean
        ' Same guard as CurrencyFromDocType: outside mode 0, or for a blank type, discounts are
        ' never calculated.
        If Session.AppMode <> 0 OrElse String.IsNullOrWhiteSpace(documentType) Then
            Return False
        End If

        Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.AddTable(DocTypeTable)
            psh.SetLimit(1)
            psh.AddField("[CALCDISCOUNTS]")
            psh.AddStatementPredicate("[DOCTYPE]=" & psh.AddParameter(documentType))

            ' The CALCDISCOUNTS column is stored as text and converted with StrAsBoolean.
            Return CUtils.StrAsBoolean(QueryDataItemString(psh))
        End Using
    End Function

    ''' <summary>Gets the next number from the next range containg the starting document number</summary>
    ''' <param name="documentType">Document type</param>
    ''' <param name="documentNumber">Last known document number</param>
    ''' <returns>Number in next range or -1 if not available</returns>
    Protected Shared Function GetNextNumberInRange(documentType As String, documentNumber As Integer) As Integer
        ' Finds a range for the type that is not yet exhausted (NEXTNUMBER still at or below
        ' LASTNUMBER) and returns its NEXTNUMBER, or -1 when no such range exists.
        Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.SetLimit(1)
            psh.AddTable(RangeTable)
            psh.AddField("[NEXTNUMBER]")
            psh.AddStatementPredicate(
                String.Format("[DOCTYPE]={0} AND [NEXTNUMBER]<=[LASTNUMBER]", psh.AddParameter(documentType)))
            ' A negative documentNumber means "any open range". Otherwise the range must contain
            ' it, e.g. 250 picks the range 200-299 and returns its NEXTNUMBER.
            If documentNumber >= 0 Then
                psh.AddStatementPredicate(
                    String.Format("{0} BETWEEN [FIRSTNUMBER] AND [LASTNUMBER]", psh.AddParameter(documentNumber)))
            End If

            ' -1 is the fallback passed in, so callers see -1 when no open range matches.
            Return QueryDataItemInteger(psh, -1)
        End Using
    End Function

    ''' <summary>Gets the next available number given that the possible range has been exhausted</summary>
    ''' <param name="documentType">Document type</param>
    ''' <param name="startAfter">The first possible number</param>
    ''' <returns>Number or -1 if not available</returns>
    Protected Shared Function GetNextNumberAvailable(documentType As String, startAfter As Integer) As Integer
        ' Fallback numbering when ranges are used up: either one past an existing document number,
        ' or the document type's DOCCOUNT.
        Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
            psh.NoTableLocks = True
            psh.AddStatement()
            psh.SetLimit(1)
            ' The documents table is used whenever a start number is given or the mode is 0; only
            ' in other modes without a start number is DOCCOUNT read from the type table.
            If startAfter >= 0 OrElse Session.AppMode = 0 Then
                psh.AddTable(DocumentTable)
                ' Returns DOCNUM+1 from the first row under the ordering set on the next line;
                ' with the row limit of one, that ordering decides which document supplies the
                ' number.
                psh.AddField("[DOCNUM]+1 NEXTNUM")
                psh.AddOrder("[DOCNUM]", True)
                psh.AddCompanyPredicate(Session.ActiveCompany)
                ' Restricts the scan to numbers at or above startAfter, so the result cannot fall
                ' below it.
                If startAfter >= 0 Then
                    psh.AddStatementPredicate("[DOCNUM]>=" & psh.AddParameter(startAfter))
                End If
            Else
                psh.AddTable(DocTypeTable)
                psh.AddField("[DOCCOUNT] NEXTNUM")
            End If
            ' The type filter is added after the branch, so it applies to both the documents table
            ' and the type table.
            psh.AddStatementPredicate("[DOCTYPE]=" & psh.AddParameter(documentType))

            ' Integer.MinValue as the fallback lets a missing row be told apart from a real value
            ' of zero or more.
            Dim nextDb As Integer = QueryDataItemInteger(psh, Integer.MinValue)
            If nextDb >= 0 Then
                Return nextDb
            End If

            ' Nothing found at or above startAfter: the number straight after it is used, e.g.
            ' startAfter 50 with no documents from 50 gives 51.
            If startAfter >= 0 Then
                Return startAfter + 1
            End If

            ' No start number and nothing found in the database means no number can be suggested.
            Return -1
        End Using
    End Function

    ''' <summary>Gets the next available number given that the possible range has been exhausted</summary>
    ''' <param name="documentType">Document type</param>
    ''' <returns>Number or -1 if not available</returns>
    Protected Shared Function GetNextNumberAvailable(documentType As String) As Integer
        ' -1 means no lower bound, so the search covers the whole type.
        Return GetNextNumberAvailable(documentType, -1)
    End Function

    ''' <summary>Gets the first available number in the range containing the current document number</summary>
    ''' <param name="documentType">Document type</param>
    ''' <param name="documentNumber">Document number</param>
    ''' <returns>Number or -1 if not available</returns>
    Protected Shared Function FirstFreeNumberInRange(documentType As String, documentNumber As Integer) As Integer
        ' Stays -1 unless an open range for the type is found and a gap is located inside it.
        Dim freeNumber As Integer = -1
        Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.SetLimit(1)
            ' First query: find the LASTNUMBER of an open range for the type, limited to the range
            ' containing documentNumber when that is zero or more.
            psh.AddTable(RangeTable)
            psh.AddField("[LASTNUMBER]")
            psh.AddStatementPredicate(
                String.Format("[DOCTYPE]={0} AND [NEXTNUMBER]<=[LASTNUMBER]",
                              psh.AddParameter(documentType)))
            If documentNumber >= 0 Then
                psh.AddStatementPredicate(
                    String.Format("{0} BETWEEN [FIRSTNUMBER] AND [LASTNUMBER]", psh.AddParameter(documentNumber)))
            End If

            Dim lastNumber As Integer = QueryDataItemInteger(psh, Integer.MinValue)
            ' A negative lastNumber means no open range, so the method returns -1 without scanning
            ' documents.
            If lastNumber >= 0 Then
                ' Reset clears the first statement and its parameters before the helper is reused
                ' for the document scan.
                psh.Reset()
                psh.AddStatement()
                psh.NoTableLocks = True
                psh.AddTable(DocumentTable)
                psh.AddField("[DOCNUM]")
                psh.AddOrder("[DOCNUM]")
                ' Lists existing document numbers from documentNumber+1 up to the range end, in
                ' order, for the active company only.
                psh.AddStatementPredicate(
                    String.Format("[DOCTYPE]={0} AND [DOCNUM] BETWEEN {1} AND {2}", psh.AddParameter(documentType),
                                  psh.AddParameter(documentNumber + 1), psh.AddParameter(lastNumber)))
                psh.AddCompanyPredicate(Session.ActiveCompany)

                Using pdi As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                    Using drd As IDalDataReader = pdi.GetReader(psh)
                        ' No documents above documentNumber in the range, so the next number is
                        ' free, e.g. 100 gives 101.
                        If (drd Is Nothing) OrElse (Not drd.HasRows) Then
                            Return documentNumber + 1
                        End If

                        ' Walks the sorted numbers looking for the first gap. Example:
                        ' documentNumber 100, lastNumber 110, existing 101, 102 and 104: 101 and
                        ' 102 push the candidate to 103, then 104 is larger, so 103 is returned.
                        freeNumber = documentNumber + 1
                        While drd.Read()
                            ' A number above the candidate means the candidate is unused; stopping
                            ' here relies on the ascending order set above.
                            If drd.GetInt32(0) > freeNumber Then
                                Exit While
                            End If
                            freeNumber += 1
                        End While

                        ' If every number through lastNumber is taken, the candidate runs past the
                        ' range (101..110 all used gives 111) and -1 is returned instead.
                        If (freeNumber <= documentNumber) OrElse (freeNumber > lastNumber) Then
                            freeNumber = -1
                        End If
                    End Using
                End Using
            End If
        End Using

        Return freeNumber
    End Function

    ''' <summary>Reserves the next number in the document range</summary>
    ''' <param name="documentType">Document type</param>
    ''' <param name="documentNumber">Document number</param>
    ''' <param name="reverseDocumentType">Reversal document type</param>
    ''' <param name="reverseDocumentNumber">Reversal document number</param>
    ''' <returns>True if reserved</returns>
    ''' <remarks>
    '''  Both documents will be reserved or neither
    '''  Take care not to reserve the same document twice
    ''' </remarks>
    Protected Function ReserveDocumentNumber(documentType As String, documentNumber As Integer,
                                             reverseDocumentType As String, reverseDocumentNumber As Integer) As Boolean
        ' Starts True, and only the range update in the non-reversal path and the final DOCCOUNT
        ' update can turn it False.
        Dim ok As Boolean = True

        ' A non-blank reverse document type switches to reversal mode, where both numbers are
        ' reserved together.
        Dim reversal As Boolean = Not String.IsNullOrWhiteSpace(reverseDocumentType)
        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance()
            Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
                ' Range tables are only advanced in application mode 0 and never in test mode;
                ' DOCCOUNT handling below has its own conditions.
                If Not Options.TestMode AndAlso Session.AppMode = 0 Then
                    'Update ranges
                    If Not reversal Then
                        ' Moves NEXTNUMBER to documentNumber+1 only when that is an increase, for
                        ' the range of this type that contains documentNumber. With NEXTNUMBER
                        ' 100, reserving 104 sets it to 105.
                        psh.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        psh.AddTable(RangeTable)
                        psh.AddValue("[NEXTNUMBER]", psh.AddParameter(documentNumber + 1))
                        psh.AddStatementPredicate(
                            String.Format("[NEXTNUMBER]<{0} AND [DOCTYPE]={1} AND {2} BETWEEN [FIRSTNUMBER] AND [LASTNUMBER]",
                                          psh.AddParameter(documentNumber + 1), psh.AddParameter(documentType),
                                          psh.AddParameter(documentNumber)))
                        ' No row updated (number outside every range, or NEXTNUMBER already past
                        ' it, e.g. reserving 98 when NEXTNUMBER is 105) fails the reservation and
                        ' skips the DOCCOUNT update.
                        If dal.ExecQuery(psh, Session.ReduceLocking) < 1 Then
                            ok = False
                        End If
                    Else
                        ' When both documents share a type, one update using the larger of the two
                        ' numbers moves the range past both.
                        If documentType = reverseDocumentType Then
                            ' Example: forward 120 and reversal 121 give useNumber 121, so
                            ' NEXTNUMBER becomes 122 if it was lower.
                            Dim useNumber As Integer = reverseDocumentNumber
                            If documentNumber > useNumber Then
                                useNumber = documentNumber
                            End If
                            psh.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                            psh.AddTable(RangeTable)
                            psh.AddValue("[NEXTNUMBER]", psh.AddParameter(useNumber + 1))
                            psh.AddStatementPredicate(
                                String.Format("[NEXTNUMBER]<{0} AND [DOCTYPE]={1} AND {2} BETWEEN [FIRSTNUMBER] AND [LASTNUMBER]",
                                              psh.AddParameter(useNumber + 1), psh.AddParameter(documentType),
                                              psh.AddParameter(useNumber)))
                        Else
                            ' Different types need two range updates, one per type, each guarded
                            ' the same way so no counter moves backwards. Both are queued on the
                            ' same helper before one execution.
                            psh.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                            psh.AddTable(RangeTable)
                            psh.AddValue("[NEXTNUMBER]", psh.AddParameter(documentNumber + 1))
                            psh.AddStatementPredicate(
                                String.Format("[NEXTNUMBER]<{0} AND [DOCTYPE]={1} AND {2} BETWEEN [FIRSTNUMBER] AND [LASTNUMBER]",
                                              psh.AddParameter(documentNumber + 1), psh.AddParameter(documentType),
                                              psh.AddParameter(documentNumber)))
                            psh.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                            psh.AddTable(RangeTable)
                            psh.AddValue("[NEXTNUMBER]", psh.AddParameter(reverseDocumentNumber + 1))
                            psh.AddStatementPredicate(
                                String.Format("[NEXTNUMBER]<{0} AND [DOCTYPE]={1} AND {2} BETWEEN [FIRSTNUMBER] AND [LASTNUMBER]",
                                              psh.AddParameter(reverseDocumentNumber + 1),
                                              psh.AddParameter(reverseDocumentType), psh.AddParameter(reverseDocumentNumber)))
                        End If
                        ' Runs whichever reversal statements were queued above.
                        dal.ExecQuery(psh, Session.ReduceLocking)
                    End If
                End If

                ' DOCCOUNT is only touched when the range step did not fail, the object is not in
                ' test mode and the type-table name resolved to something.
                If ok AndAlso Not Options.TestMode AndAlso Not String.IsNullOrWhiteSpace(DocTypeTable) Then
                    ' Reset discards the range statements before the DOCCOUNT update is built on
                    ' the same helper.
                    psh.Reset()
                    If Not reversal Then
                        psh.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        psh.AddTable(DocTypeTable)
                        ' In mode 0 the counter simply counts up by one per reserved document.
                        If Session.AppMode = 0 Then
                            psh.AddValue("[DOCCOUNT]", String.Format("[DOCCOUNT]+{0}", psh.AddParameter(1)))
                        Else
                            ' In other modes DOCCOUNT tracks the next number: if it is already at
                            ' or past documentNumber it goes up by one, otherwise it jumps to
                            ' documentNumber+1. DOCCOUNT 7 with number 10 becomes 11; DOCCOUNT 12
                            ' becomes 13.
                            psh.AddValue("[DOCCOUNT]",
                                         String.Format("CASE WHEN [DOCCOUNT]>={0} THEN [DOCCOUNT]+{1} ELSE {2} END",
                                                       psh.AddParameter(documentNumber), psh.AddParameter(1),
                                                       psh.AddParameter(documentNumber + 1)))
                        End If
                        psh.AddStatementPredicate("[DOCTYPE]=" & psh.AddParameter(documentType))
                    Else
                        ' Same-type reversal reserves two numbers at once, so the counter advances
                        ' by two.
                        If documentType = reverseDocumentType Then
                            psh.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                            psh.AddTable(DocTypeTable)
                            If Session.AppMode = 0 Then
                                psh.AddValue("[DOCCOUNT]", String.Format("[DOCCOUNT]+{0}", psh.AddParameter(2)))
                            Else
                                ' Compares DOCCOUNT+1 with the reversal number: at or past it adds
                                ' two, otherwise the counter jumps to reverseDocumentNumber+1.
                                ' DOCCOUNT 5 with reversal 21 gives 22.
                                psh.AddValue("[DOCCOUNT]",
                                             String.Format(
                                                 "CASE WHEN [DOCCOUNT]+1>={0} THEN [DOCCOUNT]+{1} ELSE {2} END",
                                                 psh.AddParameter(reverseDocumentNumber), psh.AddParameter(2),
                                                 psh.AddParameter(reverseDocumentNumber + 1)))
                            End If

                            psh.AddStatementPredicate("[DOCTYPE]=" & psh.AddParameter(documentType))
                        Else
                            ' Different types each gain one, updated in a single statement through
                            ' an IN list of both types.
                            psh.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                            psh.AddTable(DocTypeTable)
                            psh.AddValue("[DOCCOUNT]", String.Format("[DOCCOUNT]+{0}", psh.AddParameter(1)))
                            psh.AddStatementPredicate(String.Format("[DOCTYPE] IN ({0},{1})", psh.AddParameter(documentType),
                                                                    psh.AddParameter(reverseDocumentType)))
                        End If
                    End If
                    ' Zero rows updated (e.g. no type-table row for the type) reports the
                    ' reservation as failed.
                    If dal.ExecQuery(psh, Session.ReduceLocking) < 1 Then
                        ok = False
                    End If
                End If
            End Using
        End Using

        Return ok
    End Function

    ''' <summary>Reserves the next number in the document range</summary>
    ''' <param name="documentType">Document type</param>
    ''' <param name="documentNumber">Document number</param>
    ''' <returns>True if reserved</returns>
    Protected Function ReserveDocumentNumber(documentType As String, documentNumber As Integer) As Boolean
        ' Empty reverse type and -1 select the single-document path with no reversal.
        Return ReserveDocumentNumber(documentType, documentNumber, String.Empty, -1)
    End Function

    ''' <summary>
    '''  Releases the next document number
    ''' </summary>
    Protected Function UnreserveDocumentNumber(documentType As String, documentNumber As Integer, holdData As Boolean) As Boolean
        ' Defaults to False; it is only read when a Select branch exits early or the sequence type
        ' is not handled.
        Dim ok As Boolean

        ' Only automatic and controlled sequences hand out numbers that can be given back; every
        ' other type returns False.
        Select Case SeqControl(documentType)
            Case SeqControlTypes.Automatic, SeqControlTypes.Controlled
                Try
                    Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                        Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
                            ' In mode 0 the range's NEXTNUMBER is wound back by one, and only if
                            ' it still equals documentNumber+1, so only the most recently issued
                            ' number can be released.
                            If Session.AppMode = 0 Then
                                psh.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                psh.AddTable(RangeTable)
                                psh.AddValue("[NEXTNUMBER]", String.Format("[NEXTNUMBER]-{0}", psh.AddParameter(1)))
                                ' Example: NEXTNUMBER 105 and releasing 104 sets it to 104.
                                ' Releasing 103 matches no row, so the method returns False before
                                ' DOCCOUNT is touched.
                                psh.AddStatementPredicate(
                                    String.Format("[DOCTYPE]={0} AND [NEXTNUMBER]={1}", psh.AddParameter(documentType),
                                                  psh.AddParameter(documentNumber + 1)))
                                ' Exit Select leaves through the Using blocks, which dispose the
                                ' helper and DAL, then returns the False in ok.
                                If dal.ExecQuery(psh, True) = 0 Then
                                    ok = False
                                    Exit Select
                                End If
                            End If

                            ' The type-table name is read once into a local and skipped when
                            ' blank, mirroring the guard in ReserveDocumentNumber.
                            Dim docTypeTable1 As String = DocTypeTable
                            If Not String.IsNullOrWhiteSpace(docTypeTable1) Then
                                psh.Reset()
                                psh.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                psh.AddTable(docTypeTable1)
                                ' DOCCOUNT is decremented in SQL, so the database value is used
                                ' instead of a value read earlier.
                                psh.AddValue("[DOCCOUNT]", "[DOCCOUNT]-1")
                                psh.AddStatementPredicate("[DOCTYPE]=" & psh.AddParameter(documentType))
                                If Session.AppMode <> 0 Then
                                    'In production company mode we must ensure that the sequence is not incorrectly disturbed due to multiple users
                                    'releasing document numbers although documents have been saved. This should not normally happen, but could
                                    'arise due to oddities with user end saving procedures
                                    psh.AddStatementPredicate("[DOCCOUNT]=" & psh.AddParameter(documentNumber + 1))
                                End If
                                ' A zero-row update, for example when the DOCCOUNT guard no longer
                                ' matches, reports failure.
                                If dal.ExecQuery(psh, True) = 0 Then
                                    ok = False
                                    Exit Select
                                End If
                            End If
                        End Using
                    End Using

                    ' Reached only when every update that ran changed at least one row.
                    Return True
                Catch ex As Exception
                    ' Failures are traced and rethrown unchanged, so callers still see the
                    ' original exception.
                    CUtils.TraceException(ex)
                    Throw
                End Try
            ' Ranged, none and any other sequence type have nothing to release.
            Case Else
                'For all others, not appropriate
                ok = False
        End Select

        Return ok
    End Function

    Private Shared Function DtlProgressionSQL(fromDocumentType As String, toDocumentType As String, supplierLocationCode As String) As String
        ' Purchasing mode only; any other mode raises an invalid-mode exception carrying message
        ' 1006.
        If Session.AppMode <> AppModes.APPMODE_PURCH Then
            Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(1006, New Object() {"PURCHASING"}))
        End If

        Try
            Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
                ' NoParameters and BuildUnion are set before any statement is added, so they shape
                ' the text produced for all four statements.
                psh.NoTableLocks = True
                psh.NoParameters = True
                psh.BuildUnion = True

                ' These are filled by reference by GetLocationAccount, which also returns the
                ' supplier account used by the stock-item subquery.
                Dim supplierNominal As String = String.Empty
                Dim supplierLedger As String = String.Empty
                Dim suppAccount As String = GetLocationAccount(True, supplierLocationCode, supplierNominal, supplierLedger)

                ' First part: lines with no stock type whose account is the supplier location or
                ' empty.
                psh.AddStatement()
                psh.AddTable("[DP_DETAILS]", "[DT]")
                psh.AddField("[DT].[ID]")
                ' CSList turns fromDocumentType into the list-membership text, so several source
                ' types can be given at once.
                psh.AddStatementPredicate(
                    String.Format(
                        "[DT].[DOCTYPE] {0} AND [DT].[COMPANYCODE]={1} AND [DT].[STOCKTYPE] IS NULL AND ([DT].[ACCOUNT]={2} OR [DT].[ACCOUNT] IS NULL)",
                        psh.CSList(fromDocumentType), psh.AddParameter(Session.ActiveCompany),
                        psh.AddParameter(supplierLocationCode)))

                ' Each part requires a status-permission row for the session user group on the
                ' line's type and status, so lines are limited to statuses this group may handle.
                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[DP_DOCUSERSTATUS]", "[DUS]")
                psh.AddJoinPredicate(
                    String.Format(
                        "[DUS].[SQSUSERGROUP]={0} AND [DUS].[DOCTYPE]=[DT].[DOCTYPE] AND [DUS].[POPSTATUS]=[DT].[POPSTATUS]",
                        psh.AddParameter(Session.UserGroup)))

                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[MP_DOCSTATUS]", "[DS]")
                psh.AddJoinPredicate(
                    "[DS].[POPSTATUS]=[DT].[POPSTATUS] AND [DS].[ADVANCE]=" & psh.AddParameter(toDocumentType))

                ' Second part: stock-typed lines whose stock type has diminishing code N, with no
                ' remaining-quantity check.
                psh.AddStatement()
                psh.AddTable("[DP_DETAILS]", "[DT]")
                psh.AddField("[DT].[ID]")
                psh.AddStatementPredicate(
                    String.Format("[DT].[DOCTYPE] {0} AND [DT].[COMPANYCODE]={1}", psh.CSList(fromDocumentType),
                                  psh.AddParameter(Session.ActiveCompany)))

                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[DP_DOCUSERSTATUS]", "[DUS]")
                psh.AddJoinPredicate(
                    String.Format(
                        "[DUS].[SQSUSERGROUP]={0} AND [DUS].[DOCTYPE]=[DT].[DOCTYPE] AND [DUS].[POPSTATUS]=[DT].[POPSTATUS]",
                        psh.AddParameter(Session.UserGroup)))

                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[MP_DOCSTATUS]", "[DS]")
                psh.AddJoinPredicate(
                    "[DS].[POPSTATUS]=[DT].[POPSTATUS] AND [DS].[ADVANCE]=" & psh.AddParameter(toDocumentType))

                ' MP_STOCKTYPE supplies the diminishing code; each of the three stock parts (N, Q,
                ' V) differs mainly in this value and the extra check below.
                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[MP_STOCKTYPE]", "[ST]")
                psh.AddJoinPredicate(
                    String.Format("[DT].[STOCKTYPE]=[ST].[STOCKTYPE] AND [ST].[DIMINISHING]={0}",
                                  psh.AddParameter("N")))

                ' Account test shared by the stock parts: the line's account is the supplier
                ' location, or it has no account and a stock item of its type (or the line's item)
                ' sits on the supplier's ledger and account.
                Dim spaSuppOrSppAccountUnitOnSupp As String =
                    String.Format(
                        "([DT].[ACCOUNT]={0} OR ([DT].[ACCOUNT] IS NULL AND EXISTS(SELECT * FROM [{1}]..[DP_STOCKITEM] [DP_STOCKITEM] WITH (NOLOCK) WHERE [STOCKTYPE]=[DT].[STOCKTYPE] AND ([DT].[STOCKITEM] IS NULL OR [STOCKITEM]=[DT].[STOCKITEM]) AND [LEDGER]={2} AND [ACCOUNT]={3})))",
                        psh.AddParameter(supplierLocationCode), Session.ActiveDatabase, psh.AddParameter(supplierLedger),
                        psh.AddParameter(suppAccount))
                ' Added as a statement predicate after the joins, alongside the type and company
                ' filter already set.
                psh.AddStatementPredicate(spaSuppOrSppAccountUnitOnSupp)

                ' Third part: lines of stock types with diminishing code Q, kept only while
                ' quantity remains unprogressed.
                psh.AddStatement()
                psh.AddTable("[DP_DETAILS]", "[DT]")
                psh.AddField("[DT].[ID]")
                psh.AddStatementPredicate(
                    String.Format("[DT].[DOCTYPE] {0} AND [DT].[COMPANYCODE]={1}", psh.CSList(fromDocumentType),
                                  psh.AddParameter(Session.ActiveCompany)))

                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[DP_DOCUSERSTATUS]", "[DUS]")
                psh.AddJoinPredicate(
                    String.Format(
                        "[DUS].[SQSUSERGROUP]={0} AND [DUS].[DOCTYPE]=[DT].[DOCTYPE] AND [DUS].[POPSTATUS]=[DT].[POPSTATUS]",
                        psh.AddParameter(Session.UserGroup)))

                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[MP_DOCSTATUS]", "[DS]")
                psh.AddJoinPredicate(
                    "[DS].[POPSTATUS]=[DT].[POPSTATUS] AND [DS].[ADVANCE]=" & psh.AddParameter(toDocumentType))

                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[MP_STOCKTYPE]", "[ST]")
                psh.AddJoinPredicate(
                    String.Format("[DT].[STOCKTYPE]=[ST].[STOCKTYPE] AND [ST].[DIMINISHING]={0}",
                                  psh.AddParameter("Q")))

                psh.AddStatementPredicate(spaSuppOrSppAccountUnitOnSupp)
                ' Keeps the line while its QUANTITY exceeds the total QUANTITY from DP_DETAILREF
                ' links going out from it. A 10-unit line already linked to 6 passes; one linked
                ' to 10 does not.
                psh.AddStatementPredicate(
                    String.Format(
                        "[DT].[QUANTITY] > (Select ISNULL(SUM([QUANTITY]),0) FROM [{0}]..[DP_DETAILREF] XDR WITH (NOLOCK) INNER JOIN [{1}]..[DP_DETAILS] XDT WITH (NOLOCK) ON ([XDR].[REFNOFROM]=[DT].[REFNO] AND [XDR].[REFNOTO]=[XDT].[REFNO]))",
                        Session.ActiveDatabase, Session.ActiveDatabase))

                ' Fourth part: lines of stock types with diminishing code V, checked on
                ' PRICEPERBATCH instead of quantity.
                psh.AddStatement()
                psh.AddTable("[DP_DETAILS]", "[DT]")
                psh.AddField("[DT].[ID]")
                psh.AddStatementPredicate(
                    String.Format("[DT].[DOCTYPE] {0} AND [DT].[COMPANYCODE]={1}", psh.CSList(fromDocumentType),
                                  psh.AddParameter(Session.ActiveCompany)))

                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[DP_DOCUSERSTATUS]", "[DUS]")
                psh.AddJoinPredicate(
                    String.Format(
                        "[DUS].[SQSUSERGROUP]={0} AND [DUS].[DOCTYPE]=[DT].[DOCTYPE] AND [DUS].[POPSTATUS]=[DT].[POPSTATUS]",
                        psh.AddParameter(Session.UserGroup)))

                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[MP_DOCSTATUS]", "[DS]")
                psh.AddJoinPredicate(
                    "[DS].[POPSTATUS]=[DT].[POPSTATUS] AND [DS].[ADVANCE]=" & psh.AddParameter(toDocumentType))

                ' Diminishing code V is the same code DiminishingSettingForLine treats as
                ' value-based.
                psh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[MP_STOCKTYPE]", "[ST]")
                psh.AddJoinPredicate(
                    String.Format("[DT].[STOCKTYPE]=[ST].[STOCKTYPE] AND [ST].[DIMINISHING]={0}",
                                  psh.AddParameter("V")))

                psh.AddStatementPredicate(spaSuppOrSppAccountUnitOnSupp)
                ' Same remaining-balance test as the quantity part, but summing PRICEPERBATCH.
                psh.AddStatementPredicate(
                    String.Format(
                        "[DT].[PRICEPERBATCH] > (SELECT ISNULL(SUM([PRICEPERBATCH]),0) FROM [{0}]..[DP_DETAILREF] XDR WITH (NOLOCK) INNER JOIN [{1}]..[DP_DETAILS] XDT WITH (NOLOCK) ON ([XDR].[REFNOFROM]=[DT].[REFNO] AND [XDR].[REFNOTO]=[XDT].[REFNO]) )",
                        Session.ActiveDatabase, Session.ActiveDatabase))

                ' The union text is returned for the caller to embed; nothing is executed here.
                Return psh.ToString()
            End Using
        Catch ex As Exception
            ' Any failure while building is traced, then rethrown to the caller.
            CUtils.TraceException(ex)
            Throw
        End Try
    End Function

    ''' <summary>Determines if the document exists</summary>
    ''' <param name="documentType">Document type</param>
    ''' <param name="documentNumber">Document number</param>
    ''' <param name="ignoreCompany">True to search the documents table without considering the current company</param>
    ''' <returns>True if the document exists</returns>
    Protected Function DocExists(documentType As String, documentNumber As Integer, ignoreCompany As Boolean,
                                 holdData As Boolean) As Boolean
        ' The document currently held in this object counts as existing without a query, matched
        ' on its forward type and number.
        If TheFwdDocNum >= 0 AndAlso (documentNumber = TheFwdDocNum) AndAlso documentType = TheDocumentType(Nrm) Then
            'The current document
            Return True
        End If

        ' Otherwise checks for a matching type and number row in the live or hold table, limited
        ' to one row.
        Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.SetLimit(1)
            psh.AddTable(DocumentTable(holdData))
            psh.AddField("1")
            psh.AddStatementPredicate(
                String.Format("[DOCTYPE]={0} AND [DOCNUM]={1}", psh.AddParameter(documentType),
                              psh.AddParameter(documentNumber)))
            ' Without ignoreCompany, a document with the same type and number in another company
            ' is not counted.
            If Not ignoreCompany Then
                psh.AddCompanyPredicate(Session.ActiveCompany)
            End If

            ' The query selects the constant 1, so any other result, including the fallback passed
            ' here when there is no row, means not found.
            Return (QueryDataItemInteger(psh, Integer.MinValue) = 1)
        End Using
    End Function

    ''' <summary>
    ''' Active company only, live table only.
    ''' </summary>
    Private Function DocExists(documentType As String, documentNumber As Integer) As Boolean
        Return DocExists(documentType, documentNumber, False, False)
    End Function

    ''' <summary>
    ''' Looks up by row ID instead of type and number, so there is no current-document short-cut and
    ''' no company filter.
    ''' </summary>
    Private Shared Function DocExists(documentId As Integer, holdData As Boolean) As Boolean
        Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.SetLimit(1)
            psh.AddTable(DocumentTable(holdData))
            psh.AddField("1")
            psh.AddStatementPredicate("[ID]=" & psh.AddParameter(documentId))

            ' As in the other overload, only a returned 1 counts as found.
            Return (QueryDataItemInteger(psh, Integer.MinValue) = 1)
        End Using
    End Function

    ''' <summary>
    ''' Whether a document status allows commitment, read from the cached status XML for the active
    ''' database.
    ''' </summary>
    Protected Shared Function CanCommit(ByVal documentStatus As String) As Boolean
        Dim webDocStatus As XmlElement = GetCachedDocStatus(documentStatus, Session.ActiveDatabase)
        ' An unknown status has no cached element and is treated as not committable.
        If webDocStatus Is Nothing Then
            Return False
        End If

        ' The commit-amount attribute text is converted with StrAsBoolean.
        Return CUtils.StrAsBoolean(webDocStatus.GetAttribute(AttributeCommitAmount))
    End Function

    ''' <summary>Gets the diminishing setting of the stock type of the line and the value of the line</summary>
    ''' <param name="detailLineItem">Detail line</param>
    ''' <param name="diminishOnQuantity">Set to True if the line diminishes on quantity</param>
    ''' <returns>Value of the line</returns>
    Protected Shared Function DiminishingSettingForLine(detailLineItem As IPSFNetDataItem, ByRef diminishOnQuantity As Boolean) As Decimal
        ' A missing line is worth zero and leaves diminishOnQuantity unchanged.
        If detailLineItem Is Nothing Then
            Return 0D
        End If

        Using psh As New MelretixSqlHelper(Session.ActiveDatabase)
            ' Reset on a new helper is harmless; the statement is built from a clean state either
            ' way.
            psh.Reset()
            psh.AddStatement()
            psh.NoTableLocks = True
            psh.AddTable("[MP_STOCKTYPE]")
            psh.AddField("[DIMINISHING]")
            ' The stock type is taken from field 16 of the detail item.
            psh.AddStatementPredicate("[STOCKTYPE]=" & psh.AddParameter(CUtils.DataValueAsStr(detailLineItem, 16)))
            Dim diminishing As String = QueryDataItemString(psh)
            ' Only code V means value-based. Any other code, including an empty result when the
            ' stock type has no row, is treated as quantity-based.
            diminishOnQuantity = diminishing <> "V"
        End Using

        ' The value is then taken from the same line using the setting just found.
        Return ValueOfDistributionLine(diminishOnQuantity, detailLineItem)
    End Function

    ''' <summary>Gets the value of a distribution line</summary>
    ''' <param name="onQuantity">True to use the quantity</param>
    ''' <param name="distributionDetailLine">Detail line</param>
    ''' <returns>Value of the line</returns>
    Protected Shared Function ValueOfDistributionLine(onQuantity As Boolean, distributionDetailLine As IPSFNetDataItem) As Decimal
        ' Selects one field of the item: 13 when valued on quantity, otherwise 12 in purchasing
        ' mode and 18 in any other mode.
        If distributionDetailLine Is Nothing Then
            Return 0D
        ElseIf onQuantity Then
            ' Quantity-based lines use field 13 in every mode.
            Return CUtils.DataValueAsDecimal(distributionDetailLine, 13)
        ElseIf Session.AppMode = AppModes.APPMODE_PURCH Then
            ' Value-based lines in purchasing mode read field 12.
            Return CUtils.DataValueAsDecimal(distributionDetailLine, 12)
        Else
            ' Value-based lines in all other modes read field 18.
            Return CUtils.DataValueAsDecimal(distributionDetailLine, 18)
        End If
    End Function

#End Region

End Class
