' Holds the document business-object members for four jobs: listing and counting document detail
' lines that can be progressed from one document type to another in purchase mode, looking up
' per-document-type settings, checking whether the active user may post to a nominal and account,
' and detecting whether a document held in memory has changed in the database. Session state from
' ContextUtilities.Session supplies the app mode, active company, databases, admin mode, access
' level and security settings that every query is filtered by. Most methods run their query inside
' Try, trace any exception and return a fallback value, and call CompleteTransaction(True) in
' Finally.
Option Explicit On 
Option Strict On

Imports System.Text
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports NorriLia.CUtils

Partial Public Class PSFBO_Documents_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Documents_Base

#Region "PROTECTED TABLE DEFINITION PROPERTIES"
#End Region

#Region "DOCUMENTS FOR PROGRESSION"
    ''' <summary>
    ''' Returns a PSFCL_DocumentDetails list whose IDs come from DtlProgressionSQL, sorted by
    ''' DOCTYPE, DOCNUM and REFNO. Outside purchase mode, or when any argument is blank, it returns
    ''' a list filtered by "1=0", which is empty but not Nothing; Nothing is returned only after a
    ''' traced exception.
    ''' </summary>
    <AutoComplete()>
    Public Function DetailsForProgression(fromDocumentType As String, toDocumentType As String, supplierLocationCode As String, filterOnDocumentNominal As Boolean) As IPSFNetDataList Implements IPSFBO_Documents_Base.DetailsForProgression
        Try
            If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH AndAlso
                    Not String.IsNullOrWhiteSpace(supplierLocationCode) AndAlso
                    Not String.IsNullOrWhiteSpace(fromDocumentType) AndAlso
                    Not String.IsNullOrWhiteSpace(toDocumentType) Then
                ' The filter is built as SQL text, with values embedded through QuoteForSQL rather
                ' than parameters, because it is passed as a filter string to CreateNewDataList
                ' and refers to detail rows through the [DT] alias.
                Dim pps As New StringBuilder(1024)

                If filterOnDocumentNominal Then
                    ' A detail line with no nominal always passes. A line with a nominal passes
                    ' only if that nominal exists in M_NOMINAL for the active company and also
                    ' meets the access and role conditions appended below; the EXISTS( opened here
                    ' is closed at the "))" further down.
                    pps.Append("(([DT].[NOMINAL] IS NULL) OR EXISTS(")
                    pps.Append("SELECT TOP 1 * FROM [")
                    pps.Append(ContextUtilities.Session.ActiveDatabase)
                    pps.Append("]..[M_NOMINAL] WITH (NOLOCK) WHERE [NOMINAL]=[DT].[NOMINAL] AND [COMPANYCODE]=")
                    pps.Append(QuoteForSQL(ContextUtilities.Session.ActiveCompany))
                    If Not ContextUtilities.Session.InAdminMode Then
                        ' An access level of 9 or more skips the ACCESS test entirely. For
                        ' example, a group level of 5 appends " AND [ACCESS]<=5", formatted with
                        ' the invariant culture so the number is plain digits.
                        If ContextUtilities.Session.GroupAccessLevel < 9 Then
                            pps.Append(" AND [ACCESS]<=")
                            pps.Append(ContextUtilities.Session.GroupAccessLevel.ToString(Globalization.CultureInfo.InvariantCulture))
                        End If
                        ' When nominal security is on, a nominal passes if it has no ROLE_VIEW. A
                        ' super user also passes any ROLE_VIEW other than NO_ACCESS, and other
                        ' users pass a ROLE_VIEW that is one of their group's roles. Roles are
                        ' read from Session.Database, while nominals come from ActiveDatabase.
                        If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) Then
                            pps.Append(" AND ([ROLE_VIEW] IS NULL")
                            If ContextUtilities.Session.IsSuperUser Then
                                'SUPER user has no roles but is excluded from the NO_ACCESS nominals.
                                pps.Append(" OR [ROLE_VIEW]<>")
                                pps.Append(QuoteForSQL("NO_ACCESS"))
                            ElseIf Not ContextUtilities.Session.InAdminMode AndAlso
                                   Not ContextUtilities.Session.IsSuperUser Then
                                pps.Append(" OR [ROLE_VIEW] IN (SELECT [ROLE_NAME]")
                                pps.Append(" FROM [")
                                pps.Append(ContextUtilities.Session.Database)
                                pps.Append("]..[M_USERGROUP_ROLES] WITH (NOLOCK)")
                                pps.Append(" WHERE [USERGROUP]=")
                                pps.Append(QuoteForSQL(ContextUtilities.Session.UserGroup))
                                pps.Append(")")
                            End If
                            ' Closes the "([ROLE_VIEW] IS NULL" group so the OR alternatives stay
                            ' inside the AND chain of the EXISTS subquery.
                            pps.Append(")")
                        End If
                    End If
                    ' Closes both the EXISTS( and the opening "((", then joins the nominal filter
                    ' to the ID test with AND.
                    pps.Append(")) AND ")
                End If
                ' The finished filter has the shape "(([DT].[NOMINAL] IS NULL) OR EXISTS(SELECT
                ' ...)) AND [DT].[ID] IN (<progression query>)", or just the ID test when
                ' filterOnDocumentNominal is False.
                pps.Append("[DT].[ID] IN (")
                pps.Append(DtlProgressionSQL(fromDocumentType, toDocumentType, supplierLocationCode))
                pps.Append(")")

                Return CreateNewDataList(GetType(PSFCL_DocumentDetails), pps.ToString(), "[DOCTYPE],[DOCNUM],[REFNO]", False, SecurityAccessFilter.ShowAll)
            Else
                Return CreateNewDataList(GetType(PSFCL_DocumentDetails), "1=0", String.Empty, False, SecurityAccessFilter.ShowAll)
            End If
        Catch ex As Exception
            TraceException(ex)
        Finally
            ' Finally runs on every path, including the Return statements inside Try, so the
            ' transaction is completed after success and after a traced exception alike.
            CompleteTransaction(True)
        End Try
        ' Reached only when an exception was caught.
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same guard and the same progression subquery as DetailsForProgression, but counts
    ''' DP_DETAILS rows directly. It returns 0 on blank input, in a mode other than purchase, or on
    ''' an exception.
    ''' </summary>
    <AutoComplete()>
    Public Function CountDetailsForProgression(fromDocumentType As String, toDocumentType As String, supplierLocationCode As String, filterOnDocNominal As Boolean) As Integer Implements IPSFBO_Documents_Base.CountDetailsForProgression
        Dim pResult As Integer = 0
        Try
            ' Just get the count.
            If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH AndAlso
                    Not String.IsNullOrWhiteSpace(supplierLocationCode) AndAlso
                    Not String.IsNullOrWhiteSpace(fromDocumentType) AndAlso
                    Not String.IsNullOrWhiteSpace(toDocumentType) Then
                ' Unlike the list filter, this query binds the role values through
                ' psh.AddParameter; the company is still quoted inline.
                Using psh As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    psh.AddStatement()
                    psh.NoTableLocks = True
                    psh.AddTable("[DP_DETAILS]")
                    psh.AddField("COUNT(*)")
                    psh.AddStatementPredicate(String.Format("[DP_DETAILS].[ID] IN ({0})", DtlProgressionSQL(fromDocumentType, toDocumentType, supplierLocationCode)))
                    If filterOnDocNominal Then
                        ' The access and role conditions go into the outer join predicate rather
                        ' than the WHERE clause. A nominal that fails them simply does not match,
                        ' so [NX].[NOMINAL] stays NULL instead of the detail row being dropped;
                        ' the WHERE test added after the join then keeps only lines with no
                        ' nominal or with a matching nominal.
                        psh.AddJoin(MelretixSqlHelper.JoinType.Outer,
                                "[M_NOMINAL]",
                                "[NX]")
                        psh.AddJoinPredicate("[NX].[NOMINAL]=[DP_DETAILS].[NOMINAL] AND [NX].[COMPANYCODE]=" & QuoteForSQL(ContextUtilities.Session.ActiveCompany))
                        If Not ContextUtilities.Session.InAdminMode Then
                            If ContextUtilities.Session.GroupAccessLevel < 9 Then
                                psh.AddJoinPredicate("[NX].[ACCESS]<=" & ContextUtilities.Session.GroupAccessLevel)
                            End If
                            If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) Then
                                If ContextUtilities.Session.IsSuperUser Then
                                    psh.AddJoinPredicate("([NX].[ROLE_VIEW] IS NULL OR [NX].[ROLE_VIEW]<>" & psh.AddParameter("NO_ACCESS") & ")")
                                ElseIf ContextUtilities.Session.UserHasAnySecurityRoles Then
                                    psh.AddJoinPredicate(String.Format("([NX].[ROLE_VIEW] IS NULL OR [NX].[ROLE_VIEW] IN (SELECT [ROLE_NAME] FROM [{0}]..[M_USERGROUP_ROLES] WITH (NOLOCK) WHERE [USERGROUP]={1}))", ContextUtilities.Session.Database, psh.AddParameter(ContextUtilities.Session.UserGroup)))
                                Else
                                    psh.AddJoinPredicate("([NX].[ROLE_VIEW] IS NULL)")
                                End If
                            End If
                        End If
                        ' Example: a line whose nominal exists but has an ACCESS above the user's
                        ' level gets a NULL [NX].[NOMINAL] and is excluded from the count, while a
                        ' line with a NULL NOMINAL is always counted.
                        psh.AddStatementPredicate("(([DP_DETAILS].[NOMINAL] IS NULL) OR ([NX].[NOMINAL] IS NOT NULL))")
                    End If
                    ' The statement has a single COUNT(*) field, which QueryDataItemInteger
                    ' returns as the result.
                    pResult = Me.QueryDataItemInteger(psh)
                End Using
            End If
        Catch exc As Exception
            TraceException(exc)
            ' After a failure the method reports 0 rather than raising the error.
            pResult = 0
        Finally
            Me.CompleteTransaction(True)
        End Try
        Return pResult
    End Function
#End Region

#Region "SEQUENCE CONTROL"
    Public Enum SeqControlTypes
        None = 0
        Automatic = 1
        Ranged = 2
        Controlled = 3
    End Enum
#End Region

#Region "SIGNREVERSAL"
    ''' <summary>
    ''' Values returned by SignReversal, mapped from the REVERSAL column of M_DOCTYPE.
    ''' </summary>
    Public Enum SignReversalType
        None = 0
        FirstLine = 1
        AllExceptFirst = 2
    End Enum

    ''' <summary>
    ''' Outside accounting mode this returns None straight away, without querying and without
    ''' reaching CompleteTransaction.
    ''' </summary>
    Public Function SignReversal(documentType As String) As SignReversalType Implements IPSFBO_Documents_Base.SignReversal
        ' Sign reversal applies only in accounting mode.
        If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            Return SignReversalType.None
        End If

        Try
            Using psh As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                psh.AddStatement()
                psh.AddTable("[M_DOCTYPE]")
                psh.SetLimit(1)
                psh.AddField("[REVERSAL]")
                psh.AddStatementPredicate("[DOCTYPE]=" & psh.AddParameter(documentType))
                ' Reads REVERSAL for the document type: "F" gives FirstLine, "O" gives
                ' AllExceptFirst, and any other value gives None. The match is an exact,
                ' case-sensitive string comparison, so "f" also gives None.
                Select Case QueryDataItemString(psh)
                    Case "F"
                        Return SignReversalType.FirstLine
                    Case "O"
                        Return SignReversalType.AllExceptFirst
                    Case Else
                        Return SignReversalType.None
                End Select
            End Using
        Catch exc As Exception
            TraceException(exc)
        Finally
            Me.CompleteTransaction(True)
        End Try
        Return SignReversalType.None
    End Function
#End Region

#Region "HAS DOCUMENT TEMPLATE"
    ''' <summary>
    ''' A document type has a template when HD_DETAILS holds a row for it with DOCNUM 0 in the
    ''' active company. The check is made only in accounting mode; every other mode returns False
    ''' without querying.
    ''' </summary>
    Public Function HasTemplate(documentType As String) As Boolean Implements IPSFBO_Documents_Base.HasTemplate

        If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            Return False
        End If

        Try
            Using psh As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                psh.NoTableLocks = True
                psh.AddStatement()
                psh.AddTable("[HD_DETAILS]")
                psh.SetLimit(1)
                psh.AddField("1")
                psh.AddStatementPredicate(String.Format("[DOCTYPE]={0} AND [DOCNUM]={1}", psh.AddParameter(documentType), psh.AddParameter(0)))
                psh.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                ' The query selects the constant 1 with a limit of one row, so the result is 1
                ' only if such a row exists.
                Return (QueryDataItemInteger(psh) = 1)
            End Using
        Catch exc As Exception
            TraceException(exc)
        Finally
            Me.CompleteTransaction(True)
        End Try
        Return False
    End Function
#End Region

#Region "DOCTYPE EXISTS/CAN CREATE"
    ''' <summary>
    ''' Runs two queries on one helper. If the type is missing from DocTypeTable the result is
    ''' DoesNotExist; if DocumentTable holds any document of that type it is DefinitelyInUse;
    ''' otherwise it is NotInUse. An exception also yields DoesNotExist.
    ''' </summary>
    <AutoComplete()>
    Public Function CheckDocType(documentType As String) As IsInUse Implements IPSFBO_Documents_Base.CheckDocType
        Try
            Using psh As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                psh.NoTableLocks = True
                psh.AddStatement()
                psh.AddTable(DocTypeTable)
                psh.SetLimit(1)
                psh.AddField("1")
                psh.AddStatementPredicate("[DOCTYPE]=" & psh.AddParameter(documentType))
                If QueryDataItemInteger(psh) <> 1 Then
                    Return IsInUse.DoesNotExist
                End If
                ' Reset starts a new statement for the second query, so the document type
                ' parameter is added again for it.
                psh.Reset()
                psh.AddStatement()
                psh.AddTable(DocumentTable)
                psh.SetLimit(1)
                psh.AddField("1")
                psh.AddStatementPredicate("[DOCTYPE]=" & psh.AddParameter(documentType))
                If QueryDataItemInteger(psh) = 1 Then
                    Return IsInUse.DefinitelyInUse
                End If
                Return IsInUse.NotInUse
            End Using
        Catch exc As Exception
            TraceException(exc)
        Finally
            Me.CompleteTransaction(True)
        End Try
        Return IsInUse.DoesNotExist
    End Function

    'Always returns False in accounting mode.
    Public Function IsCommitted(documentType As String, documentStatus As String) As Boolean Implements IPSFBO_Documents_Base.IsCommitted
        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            Return False
        End If

        ' In the other modes the inter-database commitment type is always committed, with no
        ' parameter lookup.
        If documentType = InterDatabaseCommitmentDocumentType Then
            Return True
        End If

        Try
            ' Only the document type configured as the commitment type for the current mode can be
            ' committed. For example, in distribution mode with PK_INT_COMMITMENT_DOCTYPE set to
            ' "X", a document of type "Y" returns False.
            Dim commitDt As String
            ' Distribution mode compares against the internal commitment document type; every
            ' other mode compares against the purchase one.
            If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                commitDt = Me.ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_INT_COMMITMENT_DOCTYPE)
            Else
                commitDt = Me.ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_PURCH_COMMITMENT_DOCTYPE)
            End If
            If documentType <> commitDt Then
                Return False
            End If
            ' When no status is given, CanCreate is called with the type and the blank status, and
            ' the status is tested again afterwards. If it is still blank, the document is treated
            ' as not committed.
            If String.IsNullOrWhiteSpace(documentStatus) Then
                CanCreate(documentType, documentStatus)
            End If
            If String.IsNullOrWhiteSpace(documentStatus) Then
                Return False
            End If
            ' For the commitment type with a status, the answer is whatever CanCommit reports for
            ' that status.
            Return CanCommit(documentStatus)
        Catch exc As Exception
            TraceException(exc)
        Finally
            Me.CompleteTransaction(True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Passes an empty status, so the result relies on the status handling of CanCreate in the full
    ''' overload.
    ''' </summary>
    Public Function IsCommitted(documentType As String) As Boolean Implements IPSFBO_Documents_Base.IsCommitted
        Return IsCommitted(documentType, String.Empty)
    End Function

#End Region

    ''' <summary>
    ''' Does the user (who must be the active user) have permission to post to the account on the given nominal code.
    ''' </summary>
    ''' <param name="nominalCode">nominalCode must be populated.</param>
    ''' <param name="accountCode">accountCode can be optionally populated if the check is also to be performed on the ledger and account.</param>
    ''' <param name="companyCode">If omitted then the active company is used if the databaseId is the ActiveDatabaseId.</param>
    <AutoComplete()>
    Public Function UserCanPostToNominalAccount(nominalCode As String,
                                                accountCode As String,
                                                companyCode As String,
                                                databaseId As Integer) As Boolean _
                                            Implements IPSFBO_Documents_Base.UserCanPostToNominalAccount
        ' The nominal code is required; a blank one throws with message 1054 before any security
        ' check.
        If String.IsNullOrWhiteSpace(nominalCode) Then Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1054, NameOf(nominalCode)))

        ' Admin mode, or having none of nominal, ledger or account security enabled, allows
        ' posting before the database and company are resolved. In those cases a blank company for
        ' another database is not rejected.
        If ContextUtilities.Session.InAdminMode Then Return True

        If Not (ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) OrElse
            ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) OrElse
            ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Accounts)) Then Return True

        ' A negative databaseId, which both shorter overloads pass as Integer.MinValue, means the
        ' active database. The company defaults to the active company only for the active
        ' database; for any other database a blank company throws.
        If databaseId < 0 Then databaseId = ContextUtilities.Session.ActiveDatabaseId
        If databaseId = ContextUtilities.Session.ActiveDatabaseId AndAlso String.IsNullOrWhiteSpace(companyCode) Then companyCode = ContextUtilities.Session.ActiveCompany
        If String.IsNullOrWhiteSpace(companyCode) Then Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1054, NameOf(companyCode)))

        Dim database As String = ContextUtilities.Session.Database(databaseId)

        ' Perform a security check to ensure that we are actually allowed to 
        ' view the Nominal Ledger.
        Try
            Dim xeNominal As Xml.XmlElement
            ' The nominal is read from a per-database cache as an XmlElement. Its "n" attribute is
            ' the role checked against the user, and its "e" attribute is the ledger used for the
            ' ledger and account checks.
            xeNominal = GetCachedNominal(nominalCode, companyCode, database)
            If xeNominal Is Nothing Then
                Trace.WriteLine(String.Format("Nominal: {0}/{1}/{2} not found", database, companyCode, nominalCode), TraceCategory)
                Return False
            End If
            If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) AndAlso
                    Not ContextUtilities.Session.UserHasSecurityRole(xeNominal.GetAttribute("n")) Then
                Trace.WriteLine(String.Format("Nominal: {0}/{1}/{2} - no POST role access", database, companyCode, nominalCode), TraceCategory)
                Return False
            End If
            ' Without an account code, or with both ledger and account security off, the nominal
            ' check alone decides and the ledger and account are never looked up.
            If (String.IsNullOrWhiteSpace(accountCode)) OrElse
                    Not (ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) OrElse
                         ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Accounts)) Then
                Return True
            End If

            Dim ledger As String = xeNominal.GetAttribute("e")

            Dim xeLedger As Xml.XmlElement
            ' Once account-level checking is needed, a ledger missing from the cache denies
            ' posting even when only account security is enabled.
            xeLedger = GetCachedLedger(ledger, database)
            If xeLedger Is Nothing Then
                Trace.WriteLine(String.Format("Ledger: {0}/{1} not found", database, ledger), TraceCategory)
                Return False
            End If
            If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) AndAlso
                    Not ContextUtilities.Session.UserHasSecurityRole(xeLedger.GetAttribute("n")) Then
                Trace.WriteLine(String.Format("Ledger: {0}/{1} - no POST role access", database, ledger), TraceCategory)
                Return False
            End If

            Dim xeAccount As Xml.XmlElement
            ' The account is looked up by ledger and account code even when only ledger security
            ' is on, so a missing account still returns False.
            xeAccount = GetCachedAccount(ledger, accountCode, database)
            If xeAccount Is Nothing Then
                Trace.WriteLine(String.Format("Account: {0}/{1}/{2} not found", database, ledger, accountCode), TraceCategory)
                Return False
            End If
            If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Accounts) AndAlso
                    Not ContextUtilities.Session.UserHasSecurityRole(xeAccount.GetAttribute("n")) Then
                Trace.WriteLine(String.Format("Account: {0}/{1}/{2} no POST role access", database, ledger, accountCode), TraceCategory)
                Return False
            End If
        Catch exc As Exception
            ' Any exception denies posting rather than allowing it.
            TraceException(exc)
            Return False
        Finally
            Me.CompleteTransaction(True)
        End Try
        ' Reached only when every enabled check has passed.
        Return True
    End Function

    <AutoComplete()>
    Public Function UserCanPostToNominalAccount(nominalCode As String,
                                                accountCode As String,
                                                companyCode As String) As Boolean _
                                            Implements IPSFBO_Documents_Base.UserCanPostToNominalAccount
        ' Leaves the database to be resolved as the active one.
        Return UserCanPostToNominalAccount(nominalCode, accountCode, companyCode, Integer.MinValue)
    End Function

    <AutoComplete()>
    Public Function UserCanPostToNominalAccount(nominalCode As String,
                                                accountCode As String) As Boolean _
                                            Implements IPSFBO_Documents_Base.UserCanPostToNominalAccount
        ' Uses the active database and, through the full overload, the active company.
        Return UserCanPostToNominalAccount(nominalCode, accountCode, String.Empty, Integer.MinValue)
    End Function

    ''' <summary>
    ''' Compares a loaded document with its stored row to detect concurrent changes. Unset, new and
    ''' unavailable items report False, and items in the error state report True. For all other
    ''' items it reports True when the stored row is missing, its INPUTDATE, INPUTTIME or USERID
    ''' differ, its UPCOUNT differs outside accounting mode, or its detail count differs. Exceptions
    ''' also report True.
    ''' </summary>
    <AutoComplete()>
    Public Function HasDocumentChangedInDatabase(documentDataItem As IPSFNetDataItem) As Boolean _
                                            Implements IPSFBO_Documents_Base.HasDocumentChangedInDatabase
        Try
            If documentDataItem Is Nothing Then Return False
            Dim pMode As MELRETIXNetSystem.AppModes
            Dim pOnHold As Boolean
            Select Case documentDataItem.State
                Case DataStates.PSFDS_NOTSET, DataStates.PSFDS_NEW
                    Return False
                Case DataStates.PSFDS_UNAVAILABLE
                    Return False
                Case DataStates.PSFDS_ERROR
                    Return True
                Case Else
                    ' The "?MODE" and "?HOLD" values choose the table set: the live document and
                    ' detail tables, or the hold ones, for the document's own app mode. The
                    ' database comes from DataItemDatabase.
                    pMode = CType(documentDataItem.Value("?MODE"), MELRETIXNetSystem.AppModes)
                    pOnHold = VarAsBool(documentDataItem.Value("?HOLD"))
                    Using psh As New MelretixSqlHelper(DataItemDatabase(documentDataItem))
                        psh.AddStatement()
                        psh.NoTableLocks = True
                        psh.SetLimit(1)
                        If Not pOnHold Then
                            psh.AddTable(MELRETIXNetSystem.TableName(pMode, MELRETIXNetSystem.TableNames.TBL_DOCS), "[D]")
                        Else
                            psh.AddTable(MELRETIXNetSystem.TableName(pMode, MELRETIXNetSystem.TableNames.TBL_DOCS_HOLD), "[D]")
                        End If
                        psh.AddField("[INPUTDATE],[INPUTTIME],[USERID]")
                        ' The ID is taken from the item's original values, so the lookup targets
                        ' the row the document was loaded from.
                        Dim pDocId As Integer = DataOriginalValueAsInt(documentDataItem, 0)
                        psh.AddStatementPredicate("[ID]=" & psh.AddParameter(pDocId))
                        ' Adds a correlated subquery column, DTLCNT, that counts detail rows whose
                        ' DOC_ID equals [D].[ID]. Its table, field and predicate are addressed
                        ' through the index that AddSelectedField returns.
                        Dim pDetailsIndex As Integer = psh.AddSelectedField(String.Empty, "[DTLCNT]", False)
                        If Not pOnHold Then
                            psh.AddTable(pDetailsIndex, MELRETIXNetSystem.TableName(pMode, MELRETIXNetSystem.TableNames.TBL_DTLS))
                        Else
                            psh.AddTable(pDetailsIndex, MELRETIXNetSystem.TableName(pMode, MELRETIXNetSystem.TableNames.TBL_DTLS_HOLD))
                        End If
                        psh.AddField(pDetailsIndex, "COUNT(*)")
                        psh.AddPredicate(pDetailsIndex, String.Empty, "[DOC_ID]=[D].[ID]")
                        If pMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                            psh.AddField("[UPCOUNT]")
                        End If
                        Using idal As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                            Using dr As IDalDataReader = idal.GetReader(psh)
                                ' No row means the document is no longer in the chosen table,
                                ' which counts as a change.
                                If Not dr.HasRows Then
                                    Return True
                                End If
                                dr.Read()
                                ' Columns come back in the order they were added: 0 INPUTDATE, 1
                                ' INPUTTIME, 2 USERID, 3 the DTLCNT subquery and 4 UPCOUNT.
                                ' UPCOUNT exists only outside accounting mode and is added after DTLCNT,
                                ' so reordering these AddField calls shifts every index below.
                                If DataOriginalValueAsDate(documentDataItem, 8) <> VarAsDate(dr.GetValue(0)) OrElse
                                        DataOriginalValueAsDate(documentDataItem, 9) <> VarAsDate(dr.GetValue(1)) OrElse
                                        DataOriginalValueAsStr(documentDataItem, 23) <> VarAsStr(dr.GetValue(2)) Then
                                    Trace.WriteLine("Document in db as different INPUTDATE, INPUTTIME or USERID", TraceCategory)
                                    Return True
                                End If
                                ' The UPCOUNT column exists only outside accounting mode, so index
                                ' 4 is read only under the same condition that added it.
                                If pMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC AndAlso DataOriginalValueAsInt(documentDataItem, 13) <> VarAsInt(dr.GetValue(4)) Then
                                    Trace.WriteLine("Document in db as different UPCOUNT", TraceCategory)
                                    Return True
                                End If
                                Dim pDetails As IPSFNetDataList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
                                ' Unsaved new lines are not in the database, so they are left out.
                                ' For example, 5 lines in memory of which 2 are new give 3, which
                                ' is compared with DTLCNT.
                                Dim pInMemCount As Integer = pDetails.Count - pDetails.NewItemCount
                                Dim pDbCount As Integer = VarAsInt(dr.GetValue(3))
                                If pInMemCount <> pDbCount Then
                                    Trace.WriteLine("Document in db as different row count", TraceCategory)
                                    Return True
                                End If
                                Return False
                            End Using
                        End Using
                    End Using
            End Select
        Catch exc As Exception
            TraceException(exc)
        Finally
            Me.CompleteTransaction(True)
        End Try
        ' Reached only after a traced exception, which is reported as a change.
        Return True
    End Function
End Class
