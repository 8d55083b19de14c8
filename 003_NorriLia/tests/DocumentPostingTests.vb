Imports Doc = NorriLia.PSFCI_Document.FieldIndices
Imports DetailField = NorriLia.PSFCI_DocumentDetail.FieldIndices

''' <summary>
''' Accounting documents posted, read, amended and deleted through PSFBO_Documents, with the
''' periods, nominals, ledgers and accounts of other areas inserted as rows.
''' </summary>
<Collection("Library")>
Public Class DocumentPostingTests

    ''' <summary>
    ''' Collection fixture whose database keeps what earlier tests posted.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture
    ''' <summary>
    ''' Prepare inserts fixed codes, so it runs only on the first instance xUnit builds for the
    ''' class.
    ''' </summary>
    Private Shared _prepared As Boolean

    ' The posting period ends on the document date, well inside the 90 days a document may be old.
    Private Shared ReadOnly PostingDate As Date = Date.Today.AddDays(-40)
    ''' <summary>
    ''' Year code of both test periods and of every test document.
    ''' </summary>
    Private Const Year As String = "DPY"

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
        If Not _prepared Then
            Prepare()
            _prepared = True
        End If
    End Sub

    ''' <summary>
    ''' Seeds periods, nominals, a ledger with two accounts and an analysis field by SQL, then
    ''' creates four document types through PSFBO_Documents and asserts each save.
    ''' </summary>
    Private Sub Prepare()
        Dim db = LibraryFixture.Database
        Dim company = LibraryFixture.Company
        ' An open period and one closed to groups below its access (level 9 sees every period).
        _fixture.Execute(db, "INSERT INTO [M_PERIOD] ([YEARCODE],[PERIOD],[TITLE],[PERIODEND],[ACCESS],[COMPANYCODE]) VALUES (@P1,'01','Open',@P2,0,@P3),(@P1,'02','Closed',@P2,10,@P3)", Year, PostingDate, company)
        ' Nominals without ledger: two to post to, one without input, one above every group's access.
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS]) VALUES ('DPN1',@P1,'Costs',0,'Y','N','O'),('DPN2',@P1,'Bank',0,'Y','N','O'),('DPN9',@P1,'No input',0,'N','N','O'),('DPN8',@P1,'Secret',10,'Y','N','O')", company)
        ' A nominal whose balance must stay between 0 and 1000.
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS],[USE_BALANCE_CHECK],[MINIMUM_BALANCE],[MAXIMUM_BALANCE]) VALUES ('DPN3',@P1,'Petty cash',0,'Y','N','O',1,0,1000)", company)
        ' A nominal on a ledger with its accounts.
        _fixture.Execute(db, "INSERT INTO [M_LEDGER] ([LEDGER],[TITLE],[TYPE],[ACCESS],[INPUTALLOWED]) VALUES ('DPLG','Posting ledger','C',0,'Y')")
        ' The account takes its LEDGER_ID from the ledger row just inserted, through INSERT ...
        ' SELECT.
        _fixture.Execute(db, "INSERT INTO [M_ACCOUNT] ([LEDGER],[LEDGER_ID],[ACCOUNT],[TITLE],[ACCESS],[INPUTALLOWED],[DETAILSTATUS]) SELECT 'DPLG',[ID],'DPAC1','Customer',0,'Y','O' FROM [M_LEDGER] WHERE [LEDGER]='DPLG'")
        ' An account that only a role the user does not have may post to (ledger and account security is on by default).
        _fixture.Execute(db, "INSERT INTO [M_ACCOUNT] ([LEDGER],[LEDGER_ID],[ACCOUNT],[TITLE],[ACCESS],[INPUTALLOWED],[DETAILSTATUS],[ROLE_POST]) SELECT 'DPLG',[ID],'DPAC2','Guarded',0,'Y','O','DPNOROLE' FROM [M_LEDGER] WHERE [LEDGER]='DPLG'")
        ' DPL1 is tied to ledger DPLG, so its lines need an account of that ledger.
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS],[LEDGER],[LEDGER_ID]) SELECT 'DPL1',@P1,'Debtors',0,'Y','N','O','DPLG',[ID] FROM [M_LEDGER] WHERE [LEDGER]='DPLG'", company)
        ' An analysis field in the nominal's own userfield set.
        _fixture.Execute(db, "INSERT INTO [M_USERFIELDS] ([TITLE],[DATA_TYPE],[DESCRIPTION]) VALUES ('DPUF',1,'Project')")
        _fixture.Execute(db, "INSERT INTO [M_USERFIELD_SETS] ([SET_NAME],[DESCRIPTION]) VALUES ('DPSET','Posting tests')")
        ' Puts DPUF into DPSET as not mandatory.
        _fixture.Execute(db, "INSERT INTO [D_USERFIELD_SETS] ([SET_ID],[USERFIELD_ID],[MANDATORY]) SELECT [S].[ID],[U].[ID],0 FROM [M_USERFIELD_SETS] [S],[M_USERFIELDS] [U] WHERE [S].[SET_NAME]='DPSET' AND [U].[TITLE]='DPUF'")
        ' Only DPN1 gets the set, which is why the tests add analysis values to DPN1 lines.
        _fixture.Execute(db, "UPDATE [M_NOMINAL] SET [USERFIELD_SET_ID]=(SELECT [ID] FROM [M_USERFIELD_SETS] WHERE [SET_NAME]='DPSET') WHERE [NOMINAL]='DPN1'")
        Using documents = NewDocuments()
            For Each code In {"DPA", "DPT", "DPC", "DPB"}
                Dim docType = documents.DocTypeList().AddNew()
                docType.SetValue(PSFCI_DocumentType.FieldIndices.ciDocType, code)
                ' DPC has range type C and gets the controlled range below; the others use A.
                docType.SetValue(PSFCI_DocumentType.FieldIndices.ciRangeType, If(code = "DPC", "C", "A"))
                ' DPB enforces the nominals' minimum balance.
                If code = "DPB" Then docType.SetValue(PSFCI_DocumentType.FieldIndices.ciChkMinBal, 2)
                If code = "DPC" Then
                    ' Controlled numbers 1 to 5.
                    Dim range = docType.AssocList(DataTypes.PSFDT_DOCTYPERANGE).AddNew()
                    range.SetValue(PSFCI_DocumentTypeRange.FieldIndices.ciLastNumber, 5)
                End If
                ' A refused type fails the constructor, and with it the first test of the class.
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(docType))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A new business object on the fixture's session; callers dispose it with Using.
    ''' </summary>
    Private Function NewDocuments() As IPSFBO_Documents
        Dim documents As IPSFBO_Documents = New PSFBO_Documents()
        documents.SetSession(_fixture.Session)
        Return documents
    End Function


    ''' <summary>
    ''' Builds an unsaved DPA header in year DPY dated PostingDate, with no lines. The filter 1=0
    ''' yields an empty list used only to create the item, and callers may change the type
    ''' afterwards.
    ''' </summary>
    Private Shared Function NewDocument(documents As IPSFBO_Documents, period As String) As IPSFNetDataItem
        Dim document = documents.DocumentList("1=0").AddNew()
        document.SetValue(Doc.ciDocType, "DPA")
        document.SetValue(Doc.ciDocDate, PostingDate)
        document.SetValue(Doc.ciDocYear, Year)
        document.SetValue(Doc.ciDocPeriod, period)
        document.SetValue(Doc.ciUF1, "Posting test")
        Return document
    End Function

    ''' <summary>
    ''' Adds one line in home currency; the account stays Nothing for nominals without a ledger.
    ''' </summary>
    Private Shared Function AddLine(document As IPSFNetDataItem, nominal As String, value As Decimal, description As String, Optional account As String = Nothing) As IPSFNetDataItem
        Dim line = document.AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew()
        line.SetValue(DetailField.ciNominal, nominal)
        line.SetValue(DetailField.ciAccount, account)
        line.SetValue(DetailField.ciValue_Home, value)
        line.SetValue(DetailField.ciDescription, description)
        Return line
    End Function

    Private Function UserfieldId() As Integer
        Return CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT [ID] FROM [M_USERFIELDS] WHERE [TITLE]='DPUF'"))
    End Function

    Private Function Count(sql As String, ParamArray values() As Object) As Integer
        Return CInt(_fixture.Scalar(LibraryFixture.Database, sql, values))
    End Function

    ''' <summary>
    ''' Three lines in open period 01 that sum to 0: 120.5 − 100 − 20.5.
    ''' </summary>
    Private Shared Function Balanced(documents As IPSFBO_Documents) As IPSFNetDataItem
        Dim document = NewDocument(documents, "01")
        AddLine(document, "DPN1", 120.5D, "Costs")
        AddLine(document, "DPN2", -100D, "Bank part")
        AddLine(document, "DPN2", -20.5D, "Bank rest")
        Return document
    End Function

    ''' <summary>
    ''' Collects descriptions in list order so a document's lines can be compared as one array.
    ''' </summary>
    Private Shared Function Descriptions(details As IPSFNetDataList) As List(Of String)
        Dim result As New List(Of String)
        For i = 0 To details.Count - 1
            result.Add(CStr(details.Item(i).Value(DetailField.ciDescription)))
        Next
        Return result
    End Function

    <Fact>
    Public Sub PostABalancedDocumentToTheBooksAndReadItBack()
        Using documents = NewDocuments()
            Dim posted = Balanced(documents)
            Dim analysis = posted.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE).AddNew()
            analysis.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciUserfieldId, UserfieldId())
            analysis.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciValue, "P-17")
            ' Two more lines keep the total at 0 (+7 − 7); the ledger nominal DPL1 needs the
            ' account DPAC1.
            AddLine(posted, "DPL1", 7D, "Customer", "DPAC1")
            AddLine(posted, "DPN2", -7D, "Bank for customer")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(posted))
            ' UpdateData fills the new ID and document number into the saved item.
            Dim id = CInt(posted.Value(Doc.ciId))
            Dim number = CInt(posted.Value(Doc.ciDocNum))
            Assert.True(number > 0)

            Dim read = documents.Document(id)
            Assert.Equal("DPA", read.Value(Doc.ciDocType))
            Assert.Equal(number, read.Value(Doc.ciDocNum))
            Assert.Equal(PostingDate, read.Value(Doc.ciDocDate))
            Assert.Equal(Year, read.Value(Doc.ciDocYear))
            Assert.Equal("Posting test", read.Value(Doc.ciUF1))
            ' The posting user is stamped from the session.
            Assert.Equal(_fixture.Session.LoggedUserId, read.Value(Doc.ciUserId))
            Dim details = read.AssocList(DataTypes.PSFDT_DOCDETAIL)
            Assert.Equal({"Costs", "Bank part", "Bank rest", "Customer", "Bank for customer"}, Descriptions(details))
            Assert.Equal("DPAC1", details.Item(3).Value(DetailField.ciAccount))
            ' The ledger is filled in from nominal DPL1, although AddLine never set it.
            Assert.Equal("DPLG", details.Item(3).Value(DetailField.ciLedger))
            Assert.Equal(120.5D, CDec(details.Item(0).Value(DetailField.ciValue_Home)))
            Assert.Equal("DPN1", details.Item(0).Value(DetailField.ciNominal))
            ' A line posted to the books gets status O; register lines get R.
            Assert.Equal("O", details.Item(0).Value(DetailField.ciStatus))
            Dim values = details.Item(0).AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE)
            Assert.Equal(1, values.Count)
            Assert.Equal("P-17", values.Item(0).Value(PSFCI_DAUserfieldValue.FieldIndices.ciValue))

            Assert.Equal(id, documents.Document("DPA", number).Value(Doc.ciId))
            ' With the extra False argument, a posted document is found just as with the default.
            Assert.Equal(id, documents.Document("DPA", number, False).Value(Doc.ciId))
            Assert.Equal(number, documents.Document(id, False).Value(Doc.ciDocNum))
            Assert.Equal(1, documents.DocumentList(String.Format("[D].[DOCTYPE]='DPA' AND [D].[DOCNUM]={0}", number)).Count)
            ' Sorted by number descending, the first document with a number at most this one is
            ' this document.
            Assert.Equal(number, documents.DocumentList("[D].[DOCTYPE]='DPA' AND [D].[DOCNUM]<=" & number, "[D].[DOCNUM] DESC").Item(0).Value(Doc.ciDocNum))
            Dim lineId = CInt(details.Item(1).Value(DetailField.ciId))
            ' The line id given as text selects just that line.
            Assert.Equal({"Bank part"}, Descriptions(documents.DetailList(lineId.ToString())))
            ' A freshly read document matches the database.
            Assert.False(documents.HasDocumentChangedInDatabase(read))
        End Using
    End Sub

    <Fact>
    Public Sub PostToTheRegisterToHoldAndAsTemplateAsTheOptionsSay()
        Using documents = NewDocuments()
            ' REGISTER posts the lines with status R into a period that has no end date.
            documents.Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.REGISTER
            Dim registered = Balanced(documents)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(registered))
            Dim read = documents.Document(CInt(registered.Value(Doc.ciId)))
            ' The register period is the one without an end.
            Assert.Equal(1, Count("SELECT COUNT(*) FROM [M_PERIOD] WHERE [YEARCODE]=@P1 AND [PERIOD]=@P2 AND [PERIODEND] IS NULL", read.Value(Doc.ciDocYear), read.Value(Doc.ciDocPeriod)))
            Assert.Equal("R", read.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).Value(DetailField.ciStatus))
        End Using

        Using documents = NewDocuments()
            ' HOLD stores the header and its three lines in HM_DOCUMENT and HD_DETAILS.
            documents.Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD
            Dim held = Balanced(documents)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(held))
            Dim id = CInt(held.Value(Doc.ciId))
            Assert.Equal(1, Count("SELECT COUNT(*) FROM [HM_DOCUMENT] WHERE [ID]=@P1", id))
            Assert.Equal(3, Count("SELECT COUNT(*) FROM [HD_DETAILS] WHERE [DOC_ID]=@P1", id))
            ' True reads the held copy; the same flag with ShowAll finds it through DocumentList
            ' and DetailList.
            Dim read = documents.Document(id, True)
            Assert.Equal("DPA", read.Value(Doc.ciDocType))
            Assert.Equal(3, read.AssocList(DataTypes.PSFDT_DOCDETAIL).Count)
            Assert.Equal(1, documents.DocumentList("[D].[ID]=" & id, String.Empty, True, SecurityAccessFilter.ShowAll).Count)
            Dim heldLine = CInt(read.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).Value(DetailField.ciId))
            Assert.Equal(1, documents.DetailList(heldLine.ToString(), String.Empty, True, SecurityAccessFilter.ShowAll).Count)
        End Using

        Using documents = NewDocuments()
            Assert.False(documents.HasTemplate("DPT"))
            ' TEMPLATE saves the DPT document with number 0, after which HasTemplate returns true.
            documents.Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE
            Dim template = Balanced(documents)
            template.SetValue(Doc.ciDocType, "DPT")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(template))
            Assert.Equal(0, template.Value(Doc.ciDocNum))
            Assert.True(documents.HasTemplate("DPT"))
            ' One template per type.
            Dim second = Balanced(documents)
            second.SetValue(Doc.ciDocType, "DPT")
            ' A second template of the same type is a fatal error, 1470.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(second))
            Assert.Contains(1470, ErrorNumbers(documents))
        End Using
    End Sub

    <Fact>
    Public Sub PostingRefusals()
        Using documents = NewDocuments()
            ' Taken before the refusals and compared at the end, to show none of them stored a DPA
            ' document.
            Dim stored = Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [DOCTYPE]='DPA'")

            Dim unbalanced = NewDocument(documents, "01")
            AddLine(unbalanced, "DPN1", 120.5D, "Costs")
            AddLine(unbalanced, "DPN2", -100D, "Bank")
            ' 120.5 − 100 leaves 20.5 unbalanced, a recoverable error with 1426.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, documents.UpdateData(unbalanced))
            Assert.Contains(1426, ErrorNumbers(documents))

            ' Period 77 does not exist in year DPY, which gives 2401.
            Dim missing = NewDocument(documents, "77")
            AddLine(missing, "DPN1", 10D, "Costs")
            AddLine(missing, "DPN2", -10D, "Bank")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, documents.UpdateData(missing))
            Assert.Contains(2401, ErrorNumbers(documents))

            ' Each case breaks one rule: unknown nominal DPNX and unknown account DPACX both give
            ' 1490, DPN9 takes no input (1491), DPN8 gives 1492, and DPAC2 posts only for role
            ' DPNOROLE (1493).
            For Each refusal In {New With {.Nominal = "DPNX", .Account = CStr(Nothing), .Error = 1490}, New With {.Nominal = "DPL1", .Account = "DPACX", .Error = 1490},
                                 New With {.Nominal = "DPN9", .Account = CStr(Nothing), .Error = 1491}, New With {.Nominal = "DPN8", .Account = CStr(Nothing), .Error = 1492},
                                 New With {.Nominal = "DPL1", .Account = "DPAC2", .Error = 1493}}
                Dim refused = NewDocument(documents, "01")
                AddLine(refused, refusal.Nominal, 10D, "Costs", refusal.Account)
                ' The DPN2 line balances each case so that only the rule under test fails.
                AddLine(refused, "DPN2", -10D, "Bank")
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, documents.UpdateData(refused))
                Assert.Contains(refusal.Error, ErrorNumbers(documents))
            Next

            ' A document without lines is a fatal error, 1409.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(NewDocument(documents, "01")))
            Assert.Contains(1409, ErrorNumbers(documents))

            ' Numbers of a controlled type must be in range and next in sequence.
            For Each refusal In {New With {.Number = 50, .Error = 1466}, New With {.Number = 3, .Error = 1467}}
                Dim numbered = Balanced(documents)
                numbered.SetValue(Doc.ciDocType, "DPC")
                numbered.SetValue(Doc.ciDocNum, refusal.Number)
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(numbered))
                Assert.Contains(1465, ErrorNumbers(documents))
                Assert.Contains(refusal.Error, ErrorNumbers(documents))
            Next

            Dim belowMinimum = NewDocument(documents, "01")
            belowMinimum.SetValue(Doc.ciDocType, "DPB")
            ' No DPN3 posting is stored here, so −10 would take DPN3 below its minimum of 0; type
            ' DPB checks this and gives 1420.
            AddLine(belowMinimum, "DPN3", -10D, "Refund")
            AddLine(belowMinimum, "DPN2", 10D, "Bank")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, documents.UpdateData(belowMinimum))
            Assert.Contains(1420, ErrorNumbers(documents))

            Dim unknownType = Balanced(documents)
            unknownType.SetValue(Doc.ciDocType, "DPX")
            ' The unknown type DPX is a fatal error, 1400.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(unknownType))
            Assert.Contains(1400, ErrorNumbers(documents))

            ' None of the refused documents above left a DPA row.
            Assert.Equal(stored, Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [DOCTYPE]='DPA'"))
        End Using
    End Sub

    <Fact>
    Public Sub AClosedPeriodIsRefusedToAGroupBelowItsAccess()
        Dim db = LibraryFixture.Database
        ' A user in group DOCLOWG, whose access level of 5 is below the closed period's access of
        ' 10.
        _fixture.AddUser("DOCLOW", "DOCLOWG", "Secret2")
        _fixture.Execute("PSFSYSTEM", "INSERT INTO [M_ACCESS] ([USERGROUP],[DATABASE],[APPLICATION],[COMPANYCODE],[ACCESS],[ACCESSLEVEL]) VALUES ('DOCLOWG',@P1,'Accounting',@P2,6,5)", db, LibraryFixture.Company)
        Using access As New [Shared].PsfDatabaseAccess()
            ' A session for that user rather than the fixture's, so the period check uses
            ' DOCLOWG's level.
            Assert.True(access.InitialiseSession(False, _fixture.Server, db, "DOCLOW", LibraryFixture.Company, "Secret2"))
            Using documents As IPSFBO_Documents = New PSFBO_Documents()
                documents.SetSession(access.Session)
                Dim closed = NewDocument(documents, "02")
                AddLine(closed, "DPN1", 10D, "Costs")
                AddLine(closed, "DPN2", -10D, "Bank")
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, documents.UpdateData(closed))
                ' A period closed to the user gives the same 2401 as a missing one.
                Assert.Contains(2401, ErrorNumbers(documents))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AFailedPostingReleasesItsNumber()
        ' Next DPA number, read before the failing post.
        Dim nextNumber = Count("SELECT [NEXTNUMBER] FROM [D_DOCTYPERANGE] WHERE [DOCTYPE]='DPA'")
        ' Kept so that the Finally block can put the counter row back.
        Dim lineReference = _fixture.Scalar(LibraryFixture.Database, "SELECT [PARAMVALUE] FROM [M_PARAMNUMS] WHERE [PARAMKEY]=1")
        ' Without the counter of line references the lines cannot be numbered.
        _fixture.Execute(LibraryFixture.Database, "DELETE FROM [M_PARAMNUMS] WHERE [PARAMKEY]=1")
        Try
            Using documents = NewDocuments()
                ' Without the counter, line numbering fails: a fatal error, 1469.
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(Balanced(documents)))
                Assert.Contains(1469, ErrorNumbers(documents))
            End Using
        Finally
            ' Restored even when an assertion fails, since the other posting tests need the
            ' counter.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_PARAMNUMS] ([PARAMKEY],[PARAMVALUE]) VALUES (1,@P1)", lineReference)
        End Try
        ' The number taken for the failed post was given back, so NEXTNUMBER is unchanged.
        Assert.Equal(nextNumber, Count("SELECT [NEXTNUMBER] FROM [D_DOCTYPERANGE] WHERE [DOCTYPE]='DPA'"))
    End Sub

    <Fact>
    Public Sub AmendAPostedDocument()
        Using documents = NewDocuments()
            Dim posted = Balanced(documents)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(posted))
            Dim id = CInt(posted.Value(Doc.ciId))

            Dim stale = documents.Document(id)
            ' Loaded fully while the document still has its three original lines; this copy
            ' becomes stale below.
            stale.LoadAll()
            Assert.Equal(3, stale.AssocList(DataTypes.PSFDT_DOCDETAIL).Count)

            Dim amended = documents.Document(id)
            amended.SetValue(Doc.ciUF1, "Amended")
            Dim details = amended.AssocList(DataTypes.PSFDT_DOCDETAIL)
            details.Item(0).SetValue(DetailField.ciDescription, "Costs changed")
            ' After these changes the lines sum to 0: 120.5 − 120.5 + 5 − 5, with the −20.5 line
            ' deleted.
            details.Item(1).SetValue(DetailField.ciValue_Home, -120.5D)
            details.Item(2).MarkDeleted()
            AddLine(amended, "DPN1", 5D, "More costs")
            AddLine(amended, "DPN2", -5D, "More bank")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(amended))

            Dim read = documents.Document(id)
            Assert.Equal("Amended", read.Value(Doc.ciUF1))
            Assert.Equal({"Costs changed", "Bank part", "More costs", "More bank"}, Descriptions(read.AssocList(DataTypes.PSFDT_DOCDETAIL)))
            Assert.Equal(-120.5D, CDec(read.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(1).Value(DetailField.ciValue_Home)))
            ' The stored lines in D_DETAILS also sum to 0.
            Assert.Equal(0D, CDec(_fixture.Scalar(LibraryFixture.Database, "SELECT SUM([VALUE]) FROM [D_DETAILS] WHERE [DOC_ID]=@P1", id)))

            ' An item read before the change is out of date.
            Assert.True(documents.HasDocumentChangedInDatabase(stale))
            stale.SetValue(Doc.ciUF1, "Late")
            ' Saving the stale copy is a fatal error, 1489, and the stored header keeps Amended.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(stale))
            Assert.Contains(1489, ErrorNumbers(documents))
            Assert.Equal("Amended", documents.Document(id).Value(Doc.ciUF1))
            ' Nor is it deleted.
            stale.MarkDeleted()
            ' A delete from the stale copy also gives 1489 and leaves the row in place.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(stale))
            Assert.Contains(1489, ErrorNumbers(documents))
            Assert.Equal(1, Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [ID]=@P1", id))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteADocument()
        Using documents = NewDocuments()
            Dim posted = Balanced(documents)
            ' An analysis value on the first line, so the test can check that deletion also
            ' removes D_DA_VALUES rows.
            Dim analysis = posted.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE).AddNew()
            analysis.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciUserfieldId, UserfieldId())
            analysis.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciValue, "P-18")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(posted))
            Dim id = CInt(posted.Value(Doc.ciId))
            ' Kept before the delete, since the line row is gone afterwards.
            Dim firstLine = CInt(posted.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).Value(DetailField.ciId))

            Dim toDelete = documents.Document(id)
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(toDelete))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [ID]=@P1", id))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [D_DETAILS] WHERE [DOC_ID]=@P1", id))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [D_DA_VALUES] WHERE [DETAIL_ID]=@P1", firstLine))
            Assert.Equal(0, documents.DocumentList("[D].[ID]=" & id).Count)
        End Using
    End Sub

    <Fact>
    Public Sub AReversingDocumentIsPostedAsTheOptionsSay()
        Using documents = NewDocuments()
            ' REVERSEDOCUMENT posts a second DPA document with the next number and each line's
            ' value negated.
            documents.Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.REVERSEDOCUMENT
            Dim posted = Balanced(documents)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(posted))
            Dim number = CInt(posted.Value(Doc.ciDocNum))

            Dim reversal = documents.Document("DPA", number + 1)
            ' State OK shows the reversal was found under number + 1.
            Assert.Equal(DataStates.PSFDS_OK, reversal.State)
            Dim lines = reversal.AssocList(DataTypes.PSFDT_DOCDETAIL)
            Assert.Equal(3, lines.Count)
            Assert.Equal(-120.5D, CDec(lines.Item(0).Value(DetailField.ciValue_Home)))
            ' The original document keeps its +120.5.
            Assert.Equal(120.5D, CDec(documents.Document("DPA", number).AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).Value(DetailField.ciValue_Home)))
        End Using

        ' Reversing with allocation allocates each line against its reversal, dated the later of the two.
        Using documents = NewDocuments()
            documents.Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.REVERSE_AND_ALLOC
            ' The reversal is dated 5 days before PostingDate, so the later of the two dates is
            ' PostingDate itself.
            documents.Options.ReversingDocDate = PostingDate.AddDays(-5)
            Dim posted = Balanced(documents)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(posted))
            Dim number = CInt(posted.Value(Doc.ciDocNum))
            Dim forward = documents.Document("DPA", number).AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0)
            Dim backward = documents.Document("DPA", number + 1).AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0)
            ' The original line is now P, and it shares one positive allocation number with its
            ' reversal.
            Assert.Equal("P", forward.Value(DetailField.ciStatus))
            Assert.True(CInt(forward.Value(DetailField.ciAllocation)) > 0)
            Assert.Equal(forward.Value(DetailField.ciAllocation), backward.Value(DetailField.ciAllocation))
            Assert.Equal(PostingDate, forward.Value(DetailField.ciHighDate))
        End Using
    End Sub

    <Fact>
    Public Sub PostingLookups()
        Using documents = NewDocuments()
            Assert.True(documents.UserCanPostToNominalAccount("DPN1", String.Empty))
            ' The company code argument is optional. DPAC2 is refused because of its role and the
            ' unknown DPNX gives False, while an empty nominal throws.
            Assert.True(documents.UserCanPostToNominalAccount("DPN1", String.Empty, LibraryFixture.Company))
            Assert.True(documents.UserCanPostToNominalAccount("DPL1", "DPAC1"))
            Assert.False(documents.UserCanPostToNominalAccount("DPL1", "DPAC2"))
            Assert.False(documents.UserCanPostToNominalAccount("DPNX", String.Empty))
            Assert.Throws(Of MelretixInvalidArgumentException)(Function() documents.UserCanPostToNominalAccount(String.Empty, String.Empty))
            ' Accounting documents are never commitments.
            Assert.False(documents.IsCommitted("DPA"))
            Assert.False(documents.IsCommitted("DPA", "OPEN"))
        End Using
    End Sub

End Class
