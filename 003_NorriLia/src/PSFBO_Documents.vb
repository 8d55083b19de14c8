' Saves the business documents of several modes and hands out blocks of reference numbers and
' allocation counters for them. Reference numbers come from a row of M_PARAMNUMS chosen by the app
' mode. Each UpdateData method works the same way: it returns OK for an unmodified item, calls the
' add, update or delete routine that matches the item's state inside Errors.BeginUse/EndUse, and
' on OK marks the item PSFDS_OK and resets it. Saving a purchase invoice also finds the
' commitment-type lines linked back from its lines, both before and after the save, and rebuilds
' their M_COMMITMENTS rows.
Imports System.Text
Imports MELRETIXDataHandling.MelretixSqlHelper
Partial Public Class PSFBO_Documents
    Inherits PSFBO_Documents_Base
    Implements IPSFBO_Authorisation, IPSFBO_Documents

#Region "GetUniqueReference()"
    ''' <summary>
    ''' Reserves count consecutive numbers from the app mode's counter row and returns the first, or
    ''' -1. With RelaxValidation it adds count to the counter and reads it back. Otherwise it reads
    ''' the counter, can raise it to just past the detail table's REFNO values, and writes it back
    ''' only if no other session moved it first. A lost race or missing row retries, up to 100
    ''' attempts.
    ''' </summary>
    Private Function GetUniqueReference(ByVal count As Integer, ByVal noCheck As Boolean) As Integer
        ' Accepts 1 to 32000 inclusive; other counts log error 1045 with the count and the limit.
        If count < 1 OrElse count > 32000 Then
            Errors.LogError(1045, count, 32000)
            Return -1
        End If

        ' The flag is passed negated to the query calls below, so ReduceLocking switches it on.
        Dim useLocks As Boolean = Not ContextUtilities.Session.ReduceLocking
        Dim rc As Integer

        Dim nextKey As PSFBO_Params_Base.MELRETIXNumericParams

        ' Accounting, sales and purchasing each keep their own counter key in M_PARAMNUMS.
        Select Case ContextUtilities.Session.AppMode
            Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                nextKey = PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTINTERNALID
            Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                nextKey = PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTSDETAILID
            Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                nextKey = PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTPDETAILID
        End Select

        Using stmt As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            For count1 As Integer = 0 To 99
                ' One batch updates the counter and then selects it. The value read is the end of
                ' the block, so the start is that value minus count. Example: counter 500, count
                ' 10 gives 510 stored, 510 read and 500 returned, so the caller owns 500 to 509.
                If Options.RelaxValidation Then
                    stmt.Reset()
                    stmt.NoTableLocks = True
                    stmt.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    stmt.AddTable("[M_PARAMNUMS]")
                    stmt.AddValue("[PARAMVALUE]", "[PARAMVALUE]+" & stmt.AddParameter(count))
                    stmt.AddStatementPredicate("[PARAMKEY]=" & stmt.AddParameter(CInt(nextKey)))
                    stmt.AddStatement()
                    stmt.SetLimit(1)
                    stmt.AddTable("[M_PARAMNUMS]")
                    stmt.AddField("[PARAMVALUE]")
                    stmt.AddStatementPredicate("[PARAMKEY]=" & stmt.AddParameter(CInt(nextKey)))
                    rc = QueryDataItemInteger(stmt, -1, Not useLocks)
                    ' A negative result is the -1 default for no value, and the loop tries again.
                    If rc < 0 Then
                        Continue For
                    End If
                    Return rc - count
                Else
                    stmt.Reset()
                    stmt.NoTableLocks = True
                    stmt.AddStatement()
                    stmt.SetLimit(1)
                    stmt.AddTable("[M_PARAMNUMS]")
                    stmt.AddField("[PARAMVALUE]")
                    stmt.AddStatementPredicate("[PARAMKEY]=" & stmt.AddParameter(CInt(nextKey)))
                    ' Gets -1 when no counter row exists. UpdateRequired is then False, so this
                    ' attempt returns nothing and the loop goes on.
                    Dim nextRef As Integer = QueryDataItemInteger(stmt, -1)
                    Dim UpdateRequired As Boolean = (nextRef >= 0)

                    ' Unless noCheck is set, reads REFNO+1 from the first detail row ordered on
                    ' REFNO. If that is above the stored counter, the block starts there instead.
                    ' Example: counter 500 and REFNO+1 of 621 make nextRef 621.
                    If Not noCheck Then
                        If UpdateRequired Then
                            stmt.Reset()
                            stmt.NoTableLocks = True
                            stmt.AddStatement()
                            stmt.SetLimit(1)
                            stmt.AddTable(DetailTable)
                            stmt.AddField("[REFNO]+1")
                            stmt.AddOrder("[REFNO]", True)
                            Dim rc1 As Integer = QueryDataItemInteger(stmt)
                            If rc1 > nextRef Then
                                nextRef = rc1
                            End If
                        End If
                    End If

                    If UpdateRequired Then
                        stmt.Reset()
                        stmt.NoTableLocks = True
                        stmt.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        stmt.AddTable("[M_PARAMNUMS]")
                        ' Stores nextRef+count, but only while the stored value is still at or
                        ' below nextRef. If another session advanced it since the read, no row
                        ' changes, rc is 0 and the loop reads again. Example: nextRef 621, count 5
                        ' stores 626 and returns 621.
                        stmt.AddValue("[PARAMVALUE]", stmt.AddParameter(nextRef + count))
                        stmt.AddStatementPredicate(String.Format("[PARAMKEY]={0} AND [PARAMVALUE]<={1}", stmt.AddParameter(CInt(nextKey)), stmt.AddParameter(nextRef)))
                        rc = ExecQuery(stmt, Not useLocks)
                        If rc = 0 Then
                            UpdateRequired = False
                        End If
                    End If
                    If UpdateRequired Then
                        Return nextRef
                    End If
                End If
            Next
        End Using

        ' Reached only after all 100 attempts end without a block.
        Debug.Assert(False)
        Return -1
    End Function

    ''' <summary>
    ''' Passes noCheck False, so the detail table's REFNO values are always checked.
    ''' </summary>
    Private Function GetUniqueReference(ByVal count As Integer) As Integer
        Return GetUniqueReference(count, False)
    End Function

#End Region

#Region "GetNextAllocationNumber()"
    ' returns the next allocation number for a nominal or control account
    Private Shared Function GetNextAllocationNumber(ByVal nominal As String, ByVal ledger As String, ByVal account As String) As Integer
        ' One batch increments ALLOCATION and then selects it from the same row, so the returned
        ' value is the new count. Example: 41 becomes 42 and 42 is returned. A non-blank account
        ' keys M_ACCOUNT by ledger and account; otherwise M_NOMINAL is keyed by nominal and the
        ' active company.
        Using stmt As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

            stmt.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
            If Not String.IsNullOrWhiteSpace(account) Then
                stmt.AddTable("[M_ACCOUNT]")
                stmt.AddStatementPredicate(String.Format("[LEDGER]={0} AND [ACCOUNT]={1}", stmt.AddParameter(ledger), stmt.AddParameter(account)))
            Else
                stmt.AddTable("[M_NOMINAL]")
                stmt.AddStatementPredicate("[NOMINAL]=" & stmt.AddParameter(nominal))
                stmt.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
            End If
            stmt.AddValue("[ALLOCATION]", "[ALLOCATION]+1")
            stmt.AddStatement()
            stmt.SetLimit(1)
            ' The select must use the same predicates as the update so it reads back the row just
            ' incremented.
            If Not String.IsNullOrWhiteSpace(account) Then
                stmt.AddTable("[M_ACCOUNT]")
                stmt.AddStatementPredicate(String.Format("[LEDGER]={0} AND [ACCOUNT]={1}", stmt.AddParameter(ledger), stmt.AddParameter(account)))
            Else
                stmt.AddTable("[M_NOMINAL]")
                stmt.AddStatementPredicate("[NOMINAL]=" & stmt.AddParameter(nominal))
                stmt.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
            End If
            stmt.AddField("[ALLOCATION]")

            Dim rc As Integer = QueryDataItemInteger(stmt)
            Return rc
        End Using
    End Function

#End Region

#Region "UpdateData_MELRETIXDoc_Accounting()"
    ''' <summary>
    ''' Saves an accounting document under the long query timeout. The Finally block restores the
    ''' normal timeout, also after an early return. An item without a session throws
    ''' MelretixNullSessionStateException before anything runs.
    ''' </summary>
    Private Function UpdateData_MELRETIXDoc_Accounting(ByVal documentDataItem As IPSFNetDataItem) As StatusUpdateResult
        If Not documentDataItem.HasSession Then
            Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        End If

        Dim rc As StatusUpdateResult = StatusUpdateResult.OK
        ContextUtilities.Session.QueryTimeout = ContextUtilities.Session.DefaultQueryTimeout(MELRETIXNetSession.DEFAULT_TIMEOUT_TYPE.LongTimeout)
        Try
            Errors.BeginUse()
            If Not documentDataItem.Modified Then
                Return rc
            End If

            ' States other than these three run no routine and leave rc OK.
            Select Case documentDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(rc, Add_PSFDoc_Accounting(documentDataItem))

                Case DataStates.PSFDS_OK
                    SetUpdateResult(rc, Update_PSFDoc_Accounting(documentDataItem))

                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(rc, Delete_PSFDoc_Accounting(documentDataItem))
            End Select

            If rc = StatusUpdateResult.OK Then
                ' The ID in value 1 is read before ResetAll and written back with InitValue after
                ' it, and the session is set again. The saved item keeps its key and stays
                ' attached.
                Dim docID As Integer = DataValueAsInt(documentDataItem, 1, -1)
                documentDataItem.State = DataStates.PSFDS_OK
                documentDataItem.ResetAll()
                documentDataItem.Session = ContextUtilities.Session ' attach session
                documentDataItem.InitValue(1, docID)
            End If

        Finally
            Errors.EndUse()
            ContextUtilities.Session.QueryTimeout = ContextUtilities.Session.DefaultQueryTimeout(MELRETIXNetSession.DEFAULT_TIMEOUT_TYPE.NormalTimeout)
        End Try

        Return rc
    End Function

#End Region

#Region "UpdateData_MELRETIXDoc_Sales()"
    ''' <summary>
    ''' Works like the accounting save, with two differences: it sets the normal timeout and does
    ''' not restore it, and new documents go to Add_PSFDoc_Sales while updates and deletes use the
    ''' shared sales/purchasing routines.
    ''' </summary>
    Private Function UpdateData_MELRETIXDoc_Sales(ByVal documentDataItem As IPSFNetDataItem) As StatusUpdateResult
        If Not documentDataItem.HasSession Then
            Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        End If

        Dim rc As StatusUpdateResult = StatusUpdateResult.OK
        ContextUtilities.Session.QueryTimeout = ContextUtilities.Session.DefaultQueryTimeout(MELRETIXNetSession.DEFAULT_TIMEOUT_TYPE.NormalTimeout)
        Try
            Errors.BeginUse()
            If Not documentDataItem.Modified Then
                Return rc
            End If

            Select Case documentDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(rc, Add_PSFDoc_Sales(documentDataItem))

                Case DataStates.PSFDS_OK
                    SetUpdateResult(rc, Update_PSFDoc_SalesPurch(documentDataItem))

                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(rc, Delete_PSFDoc_SalesPurch(documentDataItem))
            End Select

            If rc = StatusUpdateResult.OK Then
                Dim docID As Integer = DataValueAsInt(documentDataItem, 1, -1)
                documentDataItem.State = DataStates.PSFDS_OK
                documentDataItem.ResetAll()
                documentDataItem.Session = ContextUtilities.Session ' attach session
                documentDataItem.InitValue(1, docID)
            End If

        Finally
            Errors.EndUse()
        End Try

        Return rc
    End Function

#End Region

#Region "UpdateData_MELRETIXDoc_Purchasing()"
    ''' <summary>
    ''' Saves a purchasing document. For invoices, it gathers the commitment lines linked to the
    ''' changed invoice lines before and after the save and regenerates their commitments once the
    ''' save succeeds.
    ''' </summary>
    Private Function UpdateData_MELRETIXDoc_Purchasing(ByVal documentDataItem As IPSFNetDataItem) As StatusUpdateResult
        If Not documentDataItem.HasSession Then
            Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        End If

        Dim rc As StatusUpdateResult = StatusUpdateResult.OK
        ContextUtilities.Session.QueryTimeout = ContextUtilities.Session.DefaultQueryTimeout(MELRETIXNetSession.DEFAULT_TIMEOUT_TYPE.NormalTimeout)
        Try
            Errors.BeginUse()
            If Not documentDataItem.Modified Then
                Return rc
            End If

            ' Only a document whose value 2 equals "INV" gets the commitment handling.
            Dim isInvoice As Boolean = (DataValueAsStr(documentDataItem, 2) = "INV")
            Dim invoiceIds As IList(Of Integer) = Nothing
            Dim invoiceLines As IList(Of IPSFNetDataItem) = Nothing
            Dim commitDocType As String = Nothing

            If isInvoice Then
                invoiceIds = New List(Of Integer)
                ' If this parameter is blank, ScanForSourceItems returns without doing anything.
                commitDocType = ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_PURCH_COMMITMENT_DOCTYPE)
                invoiceLines = New List(Of IPSFNetDataItem)
                ' Before the save, the lines whose links may go or change are scanned: every line
                ' when the whole document is deleted, deleted lines, and modified existing lines.
                ' Their links are still in the database, so the commitment lines they point to are
                ' found.
                For Each line As IPSFNetDataItem In documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
                    If documentDataItem.State = DataStates.PSFDS_FORDELETION OrElse line.State = DataStates.PSFDS_FORDELETION OrElse (line.State = DataStates.PSFDS_OK AndAlso line.Modified) Then
                        invoiceLines.Add(line)
                    End If
                Next
                ScanForSourceItems(invoiceLines, commitDocType, invoiceIds)
                ' The list is reused for new lines, which have no stored links until the save, so
                ' they are scanned afterwards.
                invoiceLines.Clear()

                If documentDataItem.State <> DataStates.PSFDS_FORDELETION Then
                    ' item is either new or updated => add new lines
                    For Each line As IPSFNetDataItem In documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
                        If line.State = DataStates.PSFDS_NEW Then
                            invoiceLines.Add(line)
                        End If
                    Next
                End If
            End If

            Select Case documentDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(rc, Add_PSFDoc_Purchasing(documentDataItem))

                Case DataStates.PSFDS_OK
                    SetUpdateResult(rc, Update_PSFDoc_SalesPurch(documentDataItem))

                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(rc, Delete_PSFDoc_SalesPurch(documentDataItem))
            End Select

            ' Both scans add to the same invoiceIds, and duplicates are skipped, so each linked
            ' commitment line is regenerated once.
            If isInvoice AndAlso rc = StatusUpdateResult.OK Then
                ScanForSourceItems(invoiceLines, commitDocType, invoiceIds)
                SetUpdateResult(rc, RegenerateCommitments(invoiceIds))
            End If

            If rc = StatusUpdateResult.OK Then
                Dim docID As Integer = DataValueAsInt(documentDataItem, 1, -1)
                documentDataItem.State = DataStates.PSFDS_OK
                documentDataItem.ResetAll()
                documentDataItem.Session = ContextUtilities.Session ' attach session
                documentDataItem.InitValue(1, docID)
            End If

        Finally
            Errors.EndUse()
        End Try

        Return rc
    End Function


#End Region

#Region "ScanForSourceItems"
    ''' <summary>
    ''' Looks up the cached status element and reads its set-details attribute. An unknown status
    ''' gives Nothing through the null-conditional, and that is passed to StrAsBoolean.
    ''' </summary>
    Private Shared Function DoesStatusSetDetails(ByVal orderProcessingStatus As String) As Boolean
        Dim itemDocStatus As Xml.XmlElement = GetCachedDocStatus(orderProcessingStatus, Nothing)
        Return StrAsBoolean(itemDocStatus?.GetAttribute(AttributeSetDetails))
    End Function

    ''' <summary>
    ''' Adds to idList the IDs of detail lines of committedType that the given invoice lines link
    ''' back to through the detail reference chain. It does nothing for a blank type, an empty
    ''' collection or a mode other than purchasing.
    ''' </summary>
    Private Shared Sub ScanForSourceItems(ByVal invoiceLines As ICollection(Of IPSFNetDataItem), ByVal committedType As String, ByVal idList As ICollection(Of Integer))
        If String.IsNullOrWhiteSpace(committedType) OrElse invoiceLines.Count = 0 OrElse Not ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
            Exit Sub
        End If

        ' Lines whose status (value 26) sets details are left out. Only the IDs (value 0) of the
        ' other lines are queried.
        Dim invoiceLinesWithCommitments As IEnumerable(Of IPSFNetDataItem) = invoiceLines.Where(Function(line As IPSFNetDataItem) Not DoesStatusSetDetails(DataValueAsStr(line, 26)))
        Dim lineIds As List(Of Integer) = invoiceLinesWithCommitments.Select(Function(line As IPSFNetDataItem) DataValueAsInt(line, 0)).ToList()
        If lineIds.Count = 0 Then
            Exit Sub
        End If

        Trace.WriteLine("ScanForSourceItems() looking for " & committedType & " lines linking forward to INV document", "$$PSFDBG")

        ' A recursive CTE. The anchor takes REFNOFROM from each given line's references, and the
        ' LEFT JOIN still yields a row for a line with none. The recursive part follows REFNOFROM
        ' back from each reached detail.
        Dim b As New Text.StringBuilder(1024)
        b.AppendLine("WITH [SOURCES] AS")
        b.AppendLine("(")
        b.Append("SELECT [REFNOFROM] FROM [")
        b.Append(ContextUtilities.Session.ActiveDatabase)
        b.AppendLine("]..[DP_DETAILS] WITH (NOLOCK)")
        b.Append("LEFT JOIN [")
        b.Append(ContextUtilities.Session.ActiveDatabase)
        b.AppendLine("]..[DP_DETAILREF] WITH (NOLOCK) ON ([REFNOTO]=[REFNO])")
        b.Append("WHERE [ID] IN(")
        b.Append(String.Join(",", lineIds))
        b.AppendLine(")")
        b.AppendLine("UNION ALL")
        b.Append("SELECT [R1].[REFNOFROM] FROM [")
        b.Append(ContextUtilities.Session.ActiveDatabase)
        b.AppendLine("]..[DP_DETAILS] WITH (NOLOCK)")
        b.Append("INNER JOIN [")
        b.Append(ContextUtilities.Session.ActiveDatabase)
        b.AppendLine("]..[DP_DETAILREF] [R1] WITH (NOLOCK) ON ([REFNOTO]=[REFNO])")
        b.AppendLine("INNER JOIN [SOURCES] ON ([REFNO]=[SOURCES].[REFNOFROM])")
        ' The walk only passes through PORD, GRN or REQ lines. Example: an INV line from a GRN
        ' line from a PORD line puts both the GRN and PORD REFNOs in SOURCES, and the final join
        ' keeps whichever matches committedType.
        b.AppendLine(String.Format("WHERE [DOCTYPE] IN ({0},{1},{2})", QuoteForSQL("PORD"), QuoteForSQL("GRN"), QuoteForSQL("REQ")))
        b.AppendLine(")")
        ' DISTINCT removes lines reached by more than one path in this query. The Contains check
        ' below also removes IDs already collected by an earlier scan.
        b.AppendLine("SELECT DISTINCT [ID] FROM [SOURCES]")
        b.Append("INNER JOIN [")
        b.Append(ContextUtilities.Session.ActiveDatabase)
        b.Append("]..[DP_DETAILS] [D1] WITH (NOLOCK) ON ([SOURCES].[REFNOFROM]=[D1].[REFNO] AND [D1].[DOCTYPE]=")
        b.Append(QuoteForSQL(committedType))
        b.AppendLine(")")

        Using da As IPSFNetDal = MELRETIXNetDal.CreateInstance()
            Using rdr As IDalDataReader = da.GetReader(b.ToString())
                While rdr.Read()
                    Dim linkedOrderId As Integer = rdr.GetInt32(0)
                    If Not idList.Contains(linkedOrderId) Then
                        idList.Add(linkedOrderId)
                    End If
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the M_COMMITMENTS rows of the given detail IDs in one batch. Each detail's old rows
    ''' for its ID and doctype are deleted, and new rows are added per nominal split when the line
    ''' may commit. A null or empty list returns OK without touching the database.
    ''' </summary>
    Private Function RegenerateCommitments(ByVal idList As ICollection(Of Integer)) As StatusUpdateResult
        If idList Is Nothing OrElse idList.Count = 0 Then
            Return StatusUpdateResult.OK
        End If

        Try
            Errors.BeginUse()
            ' Headers are cached by document ID, so lines of one document share one header item
            ' and are not loaded again.
            Dim detailToHeader As New Dictionary(Of Integer, IPSFNetDataItem)

            Using stmt As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                Using ds As IPSFNetDataList = DetailList(String.Join(",", idList))
                    For Each detail As IPSFNetDataItem In ds
                        Dim nDetailID As Integer = DataValueAsInt(detail, 0)
                        Dim sDocType As String = DataValueAsStr(detail, 2)
                        Dim nDocID As Integer = DataValueAsInt(detail, 1)
                        Dim header As IPSFNetDataItem = Nothing
                        If Not detailToHeader.TryGetValue(nDocID, header) Then
                            header = detail.AssocItem(DataTypes.PSFDT_DOCUMENT)
                            detailToHeader.Add(nDocID, header)
                        End If
                        Dim commitCurrency As String = GetCommitmentCurrency(header)
                        ' Uses the header's original value 5, not an edited one, as the commitment
                        ' date.
                        Dim commitDate As Date = DataOriginalValueAsDate(header, 5)

                        ' The helper is not reset between details, so every delete and insert
                        ' accumulates into one statement that runs after the loop.
                        stmt.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        stmt.AddTable("[M_COMMITMENTS]")
                        stmt.AddStatementPredicate("[DETAIL_ID]=" & stmt.AddParameter(nDetailID))
                        stmt.AddStatementPredicate("[DOCTYPE]=" & stmt.AddParameter(sDocType))

                        ' New rows are added only when the status in value 26 allows committing
                        ' and value 52 is non-empty. Otherwise the detail keeps only its delete.
                        If PSFBO_Documents_Base.CanCommit(DataValueAsStr(detail, 26)) _
                            AndAlso Not String.IsNullOrEmpty(DataValueAsStr(detail, 52)) Then
                            For Each nomSplit As IPSFNetDataItem In detail.AssocList(DataTypes.PSFDT_NOMSPLIT)
                                AddCommitmentSQL(stmt, detail, nomSplit, commitDate, commitCurrency)
                            Next
                        End If
                    Next
                End Using
                PSFBO_Documents_Base.ExecQuery(stmt)
                Return StatusUpdateResult.OK
            End Using
        Catch da_ex As MelretixDataAccessLayerException
            Errors.LogException(da_ex)
            Return StatusUpdateResult.FatalError
        Catch ex As Exception
            Errors.LogException(ex, 1037)
            Return StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
    End Function

#End Region

#Region "UpdateData_RecurringDoc()"
    ''' <summary>
    ''' Saves a recurring document, only in distribution mode; other modes log error 1006 with
    ''' "Sales". Unlike the document saves, success does not restore the ID or reattach a session
    ''' after ResetAll.
    ''' </summary>
    Private Function UpdateData_RecurringDoc(ByVal doc As IPSFNetDataItem) As StatusUpdateResult
        If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_DIST Then
            Errors.LogError(1006, "Sales")
            Return StatusUpdateResult.FatalError
        End If

        Dim rc As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            If Not doc.Modified Then
                Return rc
            End If

            Select Case doc.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(rc, Add_RecurringDoc(doc))

                Case DataStates.PSFDS_OK
                    SetUpdateResult(rc, Update_RecurringDoc(doc))

                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(rc, Delete_RecurringDoc(doc))
            End Select

            If rc = StatusUpdateResult.OK Then
                doc.State = DataStates.PSFDS_OK
                doc.ResetAll() 'Reset just this item
            End If
        Finally
            Errors.EndUse()
        End Try

        Return rc
    End Function

#End Region

#Region "UpdateData_DocType()"
    ''' <summary>
    ''' Only runs in accounting mode. The document type is saved first, and then its range list.
    ''' </summary>
    Private Function UpdateData_DocType(ByVal documentTypeItem As IPSFNetDataItem) As StatusUpdateResult
        If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            Errors.LogError(1006, "Accounting")
            Return StatusUpdateResult.FatalError
        End If

        Dim rc As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            If Not documentTypeItem.Modified Then
                Return rc
            End If

            Select Case documentTypeItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(rc, Add_DocType(documentTypeItem))

                Case DataStates.PSFDS_OK
                    SetUpdateResult(rc, Update_DocType(documentTypeItem))

                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(rc, Delete_DocType(documentTypeItem))
            End Select

            If rc = StatusUpdateResult.OK Then
                ' Assigns rc directly, so the range list's result is the method's result.
                rc = UpdateData_DocTypeRangeList(documentTypeItem)
            End If

            If rc = StatusUpdateResult.OK Then
                documentTypeItem.State = DataStates.PSFDS_OK
                documentTypeItem.ResetAll() ' Reset just this item
            End If

        Finally
            Errors.EndUse()
        End Try

        Return rc
    End Function

    ' UpdateData_DocTypeRangeList
    ' Saves the child items of the document type custom field, including addition, update
    ' and deletion
    ' Parameters: DocumentTypeItem as IPSFNetDataItem - Parent custom field document type
    ' Returns: StatusUpdateResult object indicationg success or otherwise
    Private Function UpdateData_DocTypeRangeList(ByVal documentTypeItem As IPSFNetDataItem) As StatusUpdateResult
        ' Saves each modified range through UpdateData_DocTypeRange and stops at the first
        ' failure. Only when all succeed are those ranges marked PSFDS_OK and the list reset. The
        ' list is freed in Finally whatever the outcome.
        If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            Errors.LogError(1006, "Accounting")
            Return StatusUpdateResult.FatalError
        End If

        Dim rc As StatusUpdateResult = StatusUpdateResult.OK
        Dim listRanges As IPSFNetDataList

        ' Delete the old list of ranges and update the new one, setting the parent link
        listRanges = documentTypeItem.AssocList(DataTypes.PSFDT_DOCTYPERANGE)


        Try
            Errors.BeginUse()

            ' Remove an old list if the item was deleted
            If rc = StatusUpdateResult.OK Then
                Dim iItemCount As Integer = listRanges.Count
                ' Remove records that are to be deleted
                For i As Integer = 0 To iItemCount - 1
                    ' After a failure the remaining ranges are not saved, and no state is changed.
                    If rc <> StatusUpdateResult.OK Then
                        Exit For
                    End If

                    If listRanges.Item(i).Modified Then
                        SetUpdateResult(rc, UpdateData_DocTypeRange(documentTypeItem, listRanges.Item(i)))
                    End If
                Next

                ' If everything succeeded, now update the ranges list
                ' Again - Deletion is handled by the UpdateData_ call before
                If rc = StatusUpdateResult.OK Then
                    ' States change only here, after every save succeeded, so a failed run leaves
                    ' all ranges as they were for a retry.
                    For i As Integer = 0 To iItemCount - 1
                        If listRanges.Item(i).Modified Then
                            listRanges.Item(i).State = DataStates.PSFDS_OK
                        End If
                    Next

                    listRanges.Reset()
                End If
            End If
        Finally
            FreeObject(listRanges, False)
            Errors.EndUse()
        End Try

        Return rc
    End Function

#End Region

#Region "UpdateData_InterimDoc()"

    ' UpdateData_InterimDoc()
    ' Performs database actions for this BO-Item
    ' Parameters:
    ' << doc As IPSFNetDataItem - the BO item
    ' Returns:
    ' >> Result of updating the database
    Private Function UpdateData_InterimDoc(ByVal doc As IPSFNetDataItem) As StatusUpdateResult
        ' Works the same way with no app-mode check; an unmodified item returns before
        ' Errors.BeginUse is called.
        If Not doc.Modified Then
            Return StatusUpdateResult.OK
        End If

        Dim rc As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()
            If Not doc.Modified Then
                Return rc
            End If

            Select Case doc.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(rc, Add_InterimDocument(doc))

                Case DataStates.PSFDS_OK
                    SetUpdateResult(rc, Update_InterimDocument(doc))

                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(rc, Delete_InterimDocument(doc))
            End Select

            If rc = StatusUpdateResult.OK Then
                doc.State = DataStates.PSFDS_OK
                doc.ResetAll() 'Reset just this item
            End If
        Finally
            Errors.EndUse()
        End Try

        Return rc
    End Function


#End Region


End Class
