Imports Doc = NorriLia.PSFCI_Document.FieldIndices
Imports DetailField = NorriLia.PSFCI_DocumentDetail.FieldIndices
Imports Interim = NorriLia.PSFCI_InterimDocument.FieldIndices

''' <summary>
''' Allocation of accounting lines (with write-offs), moving documents into a period and out of
''' hold, promoting budget documents to actuals, and authorisation, through PSFBO_Documents.
''' </summary>
<Collection("Library")>
Public Class AllocationAuthorisationTests

    ''' <summary>
    ''' The collection fixture shared by every test class in the "Library" collection; it holds the
    ''' session, the database name and the Execute and Scalar helpers that every SQL step here goes
    ''' through.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture
    ''' <summary>
    ''' Shared because xUnit builds a new instance of the class for every test, so only the first
    ''' constructor seeds the database. The flag is set only after Prepare returns, so a Prepare
    ''' that throws runs again in the next test's constructor.
    ''' </summary>
    Private Shared _prepared As Boolean

    ''' <summary>
    ''' Forty days back, so it falls exactly on the end of period 01 that Prepare creates. Period 02
    ''' then ends 20 days ago and period 03 ends 30 days ahead, which puts today in period 03 of
    ''' this year.
    ''' </summary>
    Private Shared ReadOnly PostingDate As Date = Date.Today.AddDays(-40)
    ''' <summary>
    ''' Code of the year the seeded periods belong to; every document made by NewDocument is posted
    ''' into it.
    ''' </summary>
    Private Const Year As String = "AAY"

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
        If Not _prepared Then
            Prepare()
            _prepared = True
        End If
    End Sub

    ''' <summary>
    ''' Seeds the rows every test below relies on: three periods, plain nominals, a foreign-currency
    ''' nominal, two nominals carrying the budget userfield set, a ledger with three accounts and a
    ''' nominal tied to it, the purchasing setup, three accounting document types and two write-off
    ''' templates. Plain rows go straight in through SQL, while document types and templates go
    ''' through the business object so that its own checks and numbering apply.
    ''' </summary>
    Private Sub Prepare()
        Dim db = LibraryFixture.Database
        Dim company = LibraryFixture.Company
        ' Parameters bind by position: @P1 is the year, @P2 to @P4 are the three period ends and
        ' @P5 is the company.
        _fixture.Execute(db, "INSERT INTO [M_PERIOD] ([YEARCODE],[PERIOD],[TITLE],[PERIODEND],[ACCESS],[COMPANYCODE]) VALUES (@P1,'01','First',@P2,0,@P5),(@P1,'02','Second',@P3,0,@P5),(@P1,'03','Current',@P4,0,@P5)", Year, PostingDate, PostingDate.AddDays(20), Date.Today.AddDays(30), company)
        ' AAN1 is the nominal allocated in most tests, AAN2 is the bank contra of every posted
        ' pair and AAN3 takes the allocation write-off. None of them is tied to a ledger, which
        ' the Allocate1 refusals rely on.
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS]) VALUES ('AAN1',@P1,'Clearing',0,'Y','N','O'),('AAN2',@P1,'Bank',0,'Y','N','O'),('AAN3',@P1,'Write-offs',0,'Y','N','O')", company)
        ' A nominal kept in a currency of its own.
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS],[CURRENCY]) VALUES ('AAF1',@P1,'Foreign',0,'Y','N','O','AAU')", company)
        ' Budget lines need the budget analysis field of their nominal's userfield set.
        _fixture.Execute(db, "INSERT INTO [M_USERFIELDS] ([TITLE],[DATA_TYPE],[DESCRIPTION]) VALUES ('MELRETIX_BUDGET',1,'Budget')")
        _fixture.Execute(db, "INSERT INTO [M_USERFIELD_SETS] ([SET_NAME],[DESCRIPTION]) VALUES ('AASET','Budget lines')")
        ' The cross join keeps only the one set and the one userfield by their names, so the set
        ' holds just the budget field, marked as not mandatory.
        _fixture.Execute(db, "INSERT INTO [D_USERFIELD_SETS] ([SET_ID],[USERFIELD_ID],[MANDATORY]) SELECT [S].[ID],[U].[ID],0 FROM [M_USERFIELD_SETS] [S],[M_USERFIELDS] [U] WHERE [S].[SET_NAME]='AASET' AND [U].[TITLE]='MELRETIX_BUDGET'")
        ' The derived table of two names joined to the set creates AAB1 and AAB2 in one statement,
        ' both using the budget set.
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS],[USERFIELD_SET_ID]) SELECT [N].[NOMINAL],@P1,'Budget',0,'Y','N','O',[S].[ID] FROM (SELECT 'AAB1' [NOMINAL] UNION ALL SELECT 'AAB2') [N],[M_USERFIELD_SETS] [S] WHERE [S].[SET_NAME]='AASET'", company)
        _fixture.Execute(db, "INSERT INTO [M_LEDGER] ([LEDGER],[TITLE],[TYPE],[ACCESS],[INPUTALLOWED],[DETAILSTATUS]) VALUES ('AALG','Allocation ledger','C',0,'Y','O')")
        ' Each account takes the ledger's ID from M_LEDGER in the same statement, so no generated
        ' ID has to be known in advance.
        _fixture.Execute(db, "INSERT INTO [M_ACCOUNT] ([LEDGER],[LEDGER_ID],[ACCOUNT],[TITLE],[ACCESS],[INPUTALLOWED],[DETAILSTATUS]) SELECT 'AALG',[ID],'AAC1','Customer',0,'Y','O' FROM [M_LEDGER] WHERE [LEDGER]='AALG'")
        ' The [*] in the title marks the account the currency write-off picks when the allocated
        ' documents used no account of the ledger.
        _fixture.Execute(db, "INSERT INTO [M_ACCOUNT] ([LEDGER],[LEDGER_ID],[ACCOUNT],[TITLE],[ACCESS],[INPUTALLOWED],[DETAILSTATUS]) SELECT 'AALG',[ID],'AAC9','Write-offs [*]',0,'Y','O' FROM [M_LEDGER] WHERE [LEDGER]='AALG'")
        _fixture.Execute(db, "INSERT INTO [M_ACCOUNT] ([LEDGER],[LEDGER_ID],[ACCOUNT],[TITLE],[ACCESS],[INPUTALLOWED],[DETAILSTATUS]) SELECT 'AALG',[ID],'AAC2','Rates',0,'Y','O' FROM [M_LEDGER] WHERE [LEDGER]='AALG'")
        ' AAL1 is the only nominal tied to the ledger. That makes it the nominal Allocate1 accepts
        ' together with an account, and the nominal the currency write-off template books to.
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS],[LEDGER],[LEDGER_ID]) SELECT 'AAL1',@P1,'Debtors',0,'Y','N','O','AALG',[ID] FROM [M_LEDGER] WHERE [LEDGER]='AALG'", company)
        ' Purchasing: type AAP from a supplier, first status AAOPEN (which sets the lines); AAOK,
        ' AAREJ and AAMIX are the statuses authorisation gives (a line's reaches the header only
        ' when every line has it); AAHOLD sets the lines too.
        _fixture.Execute(db, "INSERT INTO [MP_LOCATION] ([LOCATION],[COMPANYCODE],[TITLE]) VALUES ('AASUP',@P1,'Supplier')", company)
        _fixture.Execute(db, "INSERT INTO [MP_DOCTYPE] ([DOCTYPE],[DOCCOUNT]) VALUES ('AAP',1)")
        _fixture.Execute(db, "INSERT INTO [MP_DOCSTATUS] ([POPSTATUS],[TITLE],[SETDETAILS],[SETDOCUMENT],[SETLINKED],[COMMITAMOUNT]) VALUES ('AAOPEN','Open','Y','N','N','N'),('AAOK','Accepted','N','A','N','N'),('AAREJ','Refused','N','A','N','N'),('AAMIX','Mixed','N','A','N','N'),('AAHOLD','Held','Y','A','N','N')")
        ' Lets the fixture's group create AAP documents, which then start at status AAOPEN.
        _fixture.Execute(db, "INSERT INTO [MP_DOCUSER] ([SQSUSERGROUP],[DOCTYPE],[ALLOWCREATE],[INITIALSTATUS]) VALUES (@P1,'AAP','Y','AAOPEN')", LibraryFixture.Group)
        ' The group gets one row for each status, with allocate rights, so authorisation can move
        ' documents and lines into any of them.
        For Each status In {"AAOPEN", "AAOK", "AAREJ", "AAMIX", "AAHOLD"}
            _fixture.Execute(db, "INSERT INTO [DP_DOCUSERSTATUS] ([DOCTYPE],[POPSTATUS],[SQSUSERGROUP],[ALLOCATE],[VIEWDOC]) VALUES ('AAP',@P2,@P1,'Y','A')", LibraryFixture.Group, status)
        Next
        ' This business object is disposed at End Using, so the TEMPLATE destination set below
        ' does not reach the tests.
        Using documents = NewDocuments()
            For Each code In {"AAD", "AAW", "AAX"}
                Dim docType = documents.DocTypeList().AddNew()
                docType.SetValue(PSFCI_DocumentType.FieldIndices.ciDocType, code)
                docType.SetValue(PSFCI_DocumentType.FieldIndices.ciRangeType, "A")
                ' Each save must return OK, so a failed seed stops the run here and not in some
                ' later test.
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(docType))
            Next
            ' Write-off templates: the first line is the contra line of a write-off.
            documents.Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE
            ' The lines of 1 and -1 only fix the nominals and signs. The allocation supplies the
            ' amount, e.g. the 5 that AllocateWithAnAllocationWriteoff finds on AAN3.
            Dim allocationWriteoff = NewDocument(documents, "AAW", "01")
            AddLine(allocationWriteoff, "AAN3", 1D, "Allocation write-off")
            AddLine(allocationWriteoff, "AAN2", -1D, "Contra")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(allocationWriteoff))
            ' The contra line of a currency write-off names a ledger but no account.
            Dim currencyWriteoff = NewDocument(documents, "AAX", "01")
            ' AAL1 is tied to the ledger but gets no account here, so the allocation has to pick
            ' one when it uses this template.
            AddLine(currencyWriteoff, "AAL1", 1D, "Currency write-off")
            AddLine(currencyWriteoff, "AAN2", -1D, "Contra")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(currencyWriteoff))
        End Using
    End Sub

    ''' <summary>
    ''' Each test makes its own business object on the shared session and disposes it with Using, so
    ''' options set by one test do not reach another.
    ''' </summary>
    Private Function NewDocuments() As IPSFBO_Documents
        Dim documents As IPSFBO_Documents = New PSFBO_Documents()
        documents.SetSession(_fixture.Session)
        Return documents
    End Function


    Private Shared Function NewDocument(documents As IPSFBO_Documents, type As String, period As String) As IPSFNetDataItem
        ' The filter 1=0 matches no row, so the list is empty and AddNew gives a new header
        ' without loading any existing document.
        Dim document = documents.DocumentList("1=0").AddNew()
        document.SetValue(Doc.ciDocType, type)
        ' Every document made here shares the posting date, the last day of period 01.
        document.SetValue(Doc.ciDocDate, PostingDate)
        document.SetValue(Doc.ciDocYear, Year)
        document.SetValue(Doc.ciDocPeriod, period)
        Return document
    End Function

    ''' <summary>
    ''' The account stays Nothing when omitted; only the ledger-tied nominal AAL1 is given one in
    ''' these tests.
    ''' </summary>
    Private Shared Function AddLine(document As IPSFNetDataItem, nominal As String, value As Decimal, description As String, Optional account As String = Nothing) As IPSFNetDataItem
        ' Lines are added through the header's association list, so UpdateData saves them together
        ' with the header.
        Dim line = document.AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew()
        line.SetValue(DetailField.ciNominal, nominal)
        line.SetValue(DetailField.ciAccount, account)
        ' Only the base value is set; PostForeign sets the currency value afterwards on the line
        ' this returns.
        line.SetValue(DetailField.ciValue_Home, value)
        line.SetValue(DetailField.ciDescription, description)
        Return line
    End Function

    ''' <summary>
    ''' Posts a document of two lines, value on the first nominal (and account) and its contra on
    ''' the bank, and gives the ID of the first line.
    ''' </summary>
    Private Function PostPair(documents As IPSFBO_Documents, nominal As String, value As Decimal, Optional account As String = Nothing) As Integer
        ' Always type AAD in period 01, so all posted lines share the year and period the
        ' allocation tests check.
        Dim document = NewDocument(documents, "AAD", "01")
        AddLine(document, nominal, value, "Allocated", account)
        AddLine(document, "AAN2", -value, "Bank")
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(document))
        ' UpdateData writes the new IDs back into the items, so the first line's ID is read
        ' straight from the saved document; Item(0) is the line added first.
        Return CInt(document.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).Value(DetailField.ciId))
    End Function

    ''' <summary>
    ''' Posts a line on the foreign nominal with its value in base and in the nominal's currency,
    ''' against a contra line, and gives the ID of the foreign line.
    ''' </summary>
    Private Function PostForeign(documents As IPSFBO_Documents, value As Decimal, foreignValue As Decimal, contraNominal As String, Optional contraAccount As String = Nothing) As Integer
        ' For example, PostForeign(documents, 100D, 150D, "AAN2") gives an AAF1 line of 100 in
        ' base and 150 in its currency, and an AAN2 line of -100 that has no currency value set.
        Dim document = NewDocument(documents, "AAD", "01")
        AddLine(document, "AAF1", value, "Foreign").SetValue(DetailField.ciValue_Nom, foreignValue)
        AddLine(document, contraNominal, -value, "Contra", contraAccount)
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(document))
        Return CInt(document.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).Value(DetailField.ciId))
    End Function

    Private Function Count(sql As String, ParamArray values() As Object) As Integer
        Return CInt(_fixture.Scalar(LibraryFixture.Database, sql, values))
    End Function

    Private Function Line(id As Integer, column As String) As Object
        Return _fixture.Scalar(LibraryFixture.Database, "SELECT [" & column & "] FROM [D_DETAILS] WHERE [ID]=@P1", id)
    End Function

    <Fact>
    Public Sub AllocateLinesByTheirIds()
        Using documents = NewDocuments()
            Dim first = PostPair(documents, "AAN1", 30D)
            Dim second = PostPair(documents, "AAN1", -30D)
            ' Allocate0 takes line IDs as one comma-separated string; 30 and -30 net to zero, so
            ' no write-off type is needed.
            Assert.True(documents.Allocate0(first & "," & second))
            ' Allocated lines are expected to show P, where newly posted lines show O.
            Assert.Equal("P", Line(first, "DETAILSTATUS"))
            Assert.Equal("P", Line(second, "DETAILSTATUS"))
            ' Both lines must carry the same allocation number, above zero; unallocated lines hold
            ' 0, as AllocationRefusals checks.
            Dim allocation = CInt(Line(first, "ALLOCATION"))
            Assert.True(allocation > 0)
            Assert.Equal(allocation, CInt(Line(second, "ALLOCATION")))
            ' Both lines sit in AAY period 01, so that year and period are expected on the
            ' allocated line.
            Assert.Equal(Year, Line(first, "HIGHYEAR"))
            Assert.Equal("01", Line(first, "HIGHPERIOD"))
        End Using
    End Sub

    <Fact>
    Public Sub AllocateTheLinesOfDocumentsOnANominal()
        Using documents = NewDocuments()
            Dim first = PostPair(documents, "AAL1", 12D, "AAC1")
            Dim second = PostPair(documents, "AAL1", -12D, "AAC1")
            ' Allocate1 takes documents as "type number" pairs separated by commas, such as "AAD
            ' 12,AAD 13", and allocates the lines on the given nominal and account within them.
            Dim criteria = String.Format("AAD {0},AAD {1}", Line(first, "DOCNUM"), Line(second, "DOCNUM"))
            Assert.True(documents.Allocate1(criteria, "AAL1", "AAC1"))
            Assert.Equal("P", Line(first, "DETAILSTATUS"))
            Assert.Equal(CInt(Line(first, "ALLOCATION")), CInt(Line(second, "ALLOCATION")))
            ' The bank lines of the same documents are left alone.
            Assert.Equal("O", _fixture.Scalar(LibraryFixture.Database, "SELECT [DETAILSTATUS] FROM [D_DETAILS] WHERE [DOC_ID]=(SELECT [DOC_ID] FROM [D_DETAILS] WHERE [ID]=@P1) AND [NOMINAL]='AAN2'", first))
        End Using
    End Sub

    <Fact>
    Public Sub AllocateWithAnAllocationWriteoff()
        Using documents = NewDocuments()
            Dim first = PostPair(documents, "AAN1", 100D)
            Dim second = PostPair(documents, "AAN1", -95D)
            ' Counted before the call, so the assertion checks for exactly one new AAW document
            ' whatever earlier tests left behind.
            Dim writeoffs = Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [DOCTYPE]='AAW'")
            ' Allocate2 takes the IDs, a currency write-off type (empty here) and an allocation
            ' write-off type. The lines net to 100 - 95 = 5, so the AAW template posts that 5.
            Assert.True(documents.Allocate2(first & "," & second, String.Empty, "AAW"))
            Assert.Equal(writeoffs + 1, Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [DOCTYPE]='AAW'"))
            Dim allocation = CInt(Line(first, "ALLOCATION"))
            ' The write-off line on the allocated nominal joins the allocation, which then nets to zero.
            Assert.Equal(3, Count("SELECT COUNT(*) FROM [D_DETAILS] WHERE [NOMINAL]='AAN1' AND [ALLOCATION]=@P1 AND [DETAILSTATUS]='P'", allocation))
            ' Worked through: 100 + (-95) + (-5) = 0 across the three AAN1 lines.
            Assert.Equal(0D, CDec(_fixture.Scalar(LibraryFixture.Database, "SELECT SUM([VALUE]) FROM [D_DETAILS] WHERE [NOMINAL]='AAN1' AND [ALLOCATION]=@P1", allocation)))
            ' The newest AAN3 line on an AAW document is the one this call posted. The 5 lands
            ' with a positive sign on the template's first line.
            Assert.Equal(5D, CDec(_fixture.Scalar(LibraryFixture.Database, "SELECT TOP 1 [VALUE] FROM [D_DETAILS] WHERE [DOCTYPE]='AAW' AND [NOMINAL]='AAN3' ORDER BY [ID] DESC")))
        End Using
    End Sub

    ''' <summary>
    ''' The call throws an exception of the type with the text of the message number.
    ''' </summary>
    Private Shared Sub Refused(Of T As Exception)(errorNumber As Integer, action As Action, ParamArray values() As Object)
        ' xUnit's Assert.Throws passes only for exactly the type T, so a derived exception type
        ' fails the test.
        Dim refusal = Assert.Throws(Of T)(action)
        ' EndsWith allows text before the formatted message. The values fill the message's
        ' placeholders, e.g. the unknown ID "-7" for 1809.
        Assert.EndsWith(MELRETIXErrors.FormatMessage(errorNumber, values), refusal.Message)
    End Sub

    <Fact>
    Public Sub AllocationRefusals()
        Using documents = NewDocuments()
            ' 20 and -15 net to 5, so a call here without a write-off type cannot balance.
            Dim first = PostPair(documents, "AAN1", 20D)
            Dim second = PostPair(documents, "AAN1", -15D)
            Dim writeoffs = Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [DOCTYPE]='AAW'")
            ' A trial run ("!") does all the work, then fails and keeps nothing.
            Refused(Of MelretixInvalidOperationException)(1046, Sub() documents.Allocate2("!" & first & "," & second, String.Empty, "AAW"))
            ' The count is unchanged, the first line is still open and its allocation is 0, so the
            ' trial run kept neither its write-off nor its allocation.
            Assert.Equal(writeoffs, Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [DOCTYPE]='AAW'"))
            Assert.Equal("O", Line(first, "DETAILSTATUS"))
            Assert.Equal(0, CInt(Line(first, "ALLOCATION")))

            ' A single ID gives 1800, the same number Allocate1 gives for a single document.
            Refused(Of MelretixInvalidOperationException)(1800, Sub() documents.Allocate2(first.ToString(), String.Empty, String.Empty))
            ' Two lines netting to 5, with neither write-off type given, give 1810.
            Refused(Of MelretixInvalidOperationException)(1810, Sub() documents.Allocate2(first & "," & second, String.Empty, String.Empty))
            ' A write-off type needs a template.
            Refused(Of MelretixInvalidArgumentException)(1418, Sub() documents.Allocate2(first & "," & second, String.Empty, "AAD"), "AAD")
            ' All lines on one nominal and account, open and existing.
            Dim elsewhere = PostPair(documents, "AAN3", -20D)
            ' The second line is on AAN3, not AAN1, so mixing the two gives 1802.
            Refused(Of MelretixInvalidOperationException)(1802, Sub() documents.Allocate2(first & "," & elsewhere, String.Empty, String.Empty))
            ' An ID with no line behind it, -7, is named in the 1809 message.
            Refused(Of MelretixInvalidOperationException)(1809, Sub() documents.Allocate2(first & ",-7", String.Empty, String.Empty), "-7")
            ' A difference in base only needs a currency write-off type.
            Dim foreign = PostForeign(documents, 50D, 80D, "AAN2")
            Dim foreignBack = PostForeign(documents, -40D, -80D, "AAN2")
            Refused(Of MelretixInvalidOperationException)(1807, Sub() documents.Allocate2(foreign & "," & foreignBack, String.Empty, String.Empty))
            Assert.Equal("O", Line(foreign, "DETAILSTATUS"))
            ' A line with no value in the nominal's currency can only be allocated for zero.
            Dim noForeignValue = PostForeign(documents, 30D, 0D, "AAN2")
            Dim foreignPart = PostForeign(documents, -6D, -10D, "AAN2")
            Refused(Of MelretixInvalidOperationException)(1808, Sub() documents.Allocate2(noForeignValue & "=10," & foreignPart, "AAX", String.Empty))

            ' Allocated lines can not be allocated again.
            Dim third = PostPair(documents, "AAN1", -5D)
            Assert.True(documents.Allocate0(first & "," & second & "," & third))
            ' Allocating an already allocated line gives the same 1809 as an unknown ID, here
            ' naming the first line's ID.
            Refused(Of MelretixInvalidOperationException)(1809, Sub() documents.Allocate0(first & "," & second), first)
        End Using
    End Sub

    <Fact>
    Public Sub AllocationOfDocumentsRefusals()
        Using documents = NewDocuments()
            ' 9 and -8 net to 1. The calls below each break one argument in turn before the
            ' arguments become valid.
            Dim first = PostPair(documents, "AAL1", 9D, "AAC1")
            Dim second = PostPair(documents, "AAL1", -8D, "AAC1")
            Dim criteria = String.Format("AAD {0},AAD {1}", Line(first, "DOCNUM"), Line(second, "DOCNUM"))
            ' An empty document list and an empty nominal both give 1805.
            Refused(Of MelretixInvalidArgumentException)(1805, Sub() documents.Allocate1(String.Empty, "AAL1", "AAC1"))
            Refused(Of MelretixInvalidArgumentException)(1805, Sub() documents.Allocate1(criteria, String.Empty, "AAC1"))
            ' AANX is no nominal, AAN1 has no ledger, AAL1 needs an account and AACX is no account
            ' of ledger AALG; each message names the value that fails.
            Refused(Of MelretixInvalidArgumentException)(1200, Sub() documents.Allocate1(criteria, "AANX", "AAC1"), "AANX")
            Refused(Of MelretixInvalidArgumentException)(1202, Sub() documents.Allocate1(criteria, "AAN1", "AAC1"), "AAN1")
            Refused(Of MelretixInvalidArgumentException)(1203, Sub() documents.Allocate1(criteria, "AAL1", String.Empty), "AAL1")
            Refused(Of MelretixInvalidOperationException)(1204, Sub() documents.Allocate1(criteria, "AAL1", "AACX"), "AACX", "AALG")
            ' Every argument is valid here, so the 1804 comes from the lines, which net to 1.
            Refused(Of MelretixInvalidOperationException)(1804, Sub() documents.Allocate1(criteria, "AAL1", "AAC1"))
            ' A single document gives 1800.
            Refused(Of MelretixInvalidOperationException)(1800, Sub() documents.Allocate1("AAD " & CStr(Line(first, "DOCNUM")), "AAL1", "AAC1"))
            ' Lines that are no longer open.
            Dim third = PostPair(documents, "AAL1", -1D, "AAC1")
            ' 9 - 8 - 1 = 0, so Allocate0 allocates all three, and the first line is no longer
            ' open.
            Assert.True(documents.Allocate0(first & "," & second & "," & third))
            Dim fourth = PostPair(documents, "AAL1", -9D, "AAC1")
            ' The 1806 message names the first line's REFNO, the type AAD and the first document's
            ' number.
            Refused(Of MelretixInvalidOperationException)(1806, Sub() documents.Allocate1(String.Format("AAD {0},AAD {1}", Line(first, "DOCNUM"), Line(fourth, "DOCNUM")), "AAL1", "AAC1"), Line(first, "REFNO"), "AAD", Line(first, "DOCNUM"))
        End Using
    End Sub

    <Fact>
    Public Sub AllocateWithACurrencyWriteoffToAPickedAccount()
        Using documents = NewDocuments()
            ' The rates moved: 150 in the currency were 100 in base and later 90.
            Dim first = PostForeign(documents, 100D, 150D, "AAN2")
            Dim second = PostForeign(documents, -90D, -150D, "AAN2")
            ' AAX is passed as the currency write-off type, with no allocation write-off type.
            Assert.True(documents.Allocate2(first & "," & second, "AAX", String.Empty))
            Dim allocation = CInt(Line(first, "ALLOCATION"))
            ' The write-off adds a third AAF1 line of -10: 100 - 90 - 10 = 0.
            Assert.Equal(3, Count("SELECT COUNT(*) FROM [D_DETAILS] WHERE [NOMINAL]='AAF1' AND [ALLOCATION]=@P1", allocation))
            Assert.Equal(0D, CDec(_fixture.Scalar(LibraryFixture.Database, "SELECT SUM([VALUE]) FROM [D_DETAILS] WHERE [NOMINAL]='AAF1' AND [ALLOCATION]=@P1", allocation)))
            ' No account of the ledger was used by the allocated documents: the one marked [*] is picked.
            Dim writeoff = _fixture.Scalar(LibraryFixture.Database, "SELECT [DOC_ID] FROM [D_DETAILS] WHERE [NOMINAL]='AAF1' AND [ALLOCATION]=@P1 AND [DOCTYPE]='AAX'", allocation)
            Assert.Equal("AAC9", _fixture.Scalar(LibraryFixture.Database, "SELECT [ACCOUNT] FROM [D_DETAILS] WHERE [DOC_ID]=@P1 AND [NOMINAL]='AAL1'", writeoff))
            ' The 10 of base difference goes to the AAL1 line with a positive sign.
            Assert.Equal(10D, CDec(_fixture.Scalar(LibraryFixture.Database, "SELECT [VALUE] FROM [D_DETAILS] WHERE [DOC_ID]=@P1 AND [NOMINAL]='AAL1'", writeoff)))

            ' An account of the ledger that the allocated documents used is picked first, unless
            ' allocations are made on it.
            first = PostForeign(documents, 100D, 150D, "AAL1", "AAC2")
            second = PostForeign(documents, -90D, -150D, "AAN2")
            Assert.True(documents.Allocate2(first & "," & second, "AAX", String.Empty))
            allocation = CInt(Line(first, "ALLOCATION"))
            writeoff = _fixture.Scalar(LibraryFixture.Database, "SELECT [DOC_ID] FROM [D_DETAILS] WHERE [NOMINAL]='AAF1' AND [ALLOCATION]=@P1 AND [DOCTYPE]='AAX'", allocation)
            Assert.Equal("AAC2", _fixture.Scalar(LibraryFixture.Database, "SELECT [ACCOUNT] FROM [D_DETAILS] WHERE [DOC_ID]=@P1 AND [NOMINAL]='AAL1'", writeoff))
        End Using
    End Sub

    <Fact>
    Public Sub MoveADocumentIntoAnotherPeriod()
        Using documents = NewDocuments()
            ' 7 on AAN1 against the bank: two lines, both in period 01.
            Dim lineId = PostPair(documents, "AAN1", 7D)
            Dim type = CStr(Line(lineId, "DOCTYPE"))
            Dim number = CInt(Line(lineId, "DOCNUM"))
            ' With a year and period given, the header and both lines move to 02 and stay open.
            documents.MoveDocIntoPeriod(type, number, Year, "02")
            Assert.Equal("02", documents.Document(type, number).Value(Doc.ciDocPeriod))
            Assert.Equal(2, Count("SELECT COUNT(*) FROM [D_DETAILS] WHERE [DOCTYPE]=@P1 AND [DOCNUM]=@P2 AND [YEARCODE]=@P3 AND [PERIOD]='02' AND [DETAILSTATUS]='O'", type, number, Year))

            ' Without a period the document goes to today's: the first to end today or later.
            documents.MoveDocIntoPeriod(type, number)
            Dim moved = documents.Document(type, number)
            ' Periods 00, 98 and 99 are excluded, and equal end dates are ordered by period code.
            ' With the seeded rows this is AAY 03, unless another year's period ends between today
            ' and 30 days ahead.
            Dim today = CStr(_fixture.Scalar(LibraryFixture.Database, "SELECT TOP 1 [YEARCODE]+'.'+[PERIOD] FROM [M_PERIOD] WHERE [PERIOD] NOT IN ('00','98','99') AND [PERIODEND]>=@P1 ORDER BY [PERIODEND],[PERIOD]", Date.Today))
            Assert.Equal(today, moved.Value(Doc.ciDocYear) & "." & moved.Value(Doc.ciDocPeriod))

            ' Period 77 of AAY does not exist, giving 2401 with the year and period. Unlike
            ' Refused, this is an exact match with no prefix allowed.
            Dim refused = Assert.Throws(Of MelretixInvalidOperationException)(Sub() documents.MoveDocIntoPeriod(type, number, Year, "77"))
            Assert.Equal(MELRETIXErrors.FormatMessage(2401, Year, "77"), refused.Message)
            ' The refused move leaves the document in today's period.
            Assert.Equal(today, documents.Document(type, number).Value(Doc.ciDocYear) & "." & documents.Document(type, number).Value(Doc.ciDocPeriod))
        End Using
    End Sub

    <Fact>
    Public Sub MoveADocumentOutOfHold()
        Using documents = NewDocuments()
            ' HOLD sends the save to the hold tables HM_DOCUMENT and HD_DETAILS.
            documents.Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD
            Dim held = NewDocument(documents, "AAD", "01")
            AddLine(held, "AAN1", 8D, "Held")
            AddLine(held, "AAN2", -8D, "Bank")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(held))
            ' The ID is the one in the hold tables. The number is kept so the posted document can
            ' be found by type and number after the move.
            Dim heldId = CInt(held.Value(Doc.ciId))
            Dim number = CInt(held.Value(Doc.ciDocNum))

            ' The header and lines must leave both hold tables, and the document must then be
            ' found posted under the same type and number.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.MoveDocumentOutOfHold(heldId))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [HM_DOCUMENT] WHERE [ID]=@P1", heldId))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [HD_DETAILS] WHERE [DOC_ID]=@P1", heldId))
            Dim posted = documents.Document("AAD", number)
            Assert.Equal(DataStates.PSFDS_OK, posted.State)
            ' Both lines are posted, and the first keeps its value of 8.
            Assert.Equal(2, posted.AssocList(DataTypes.PSFDT_DOCDETAIL).Count)
            Assert.Equal(8D, CDec(posted.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).Value(DetailField.ciValue_Home)))
            ' The options of the caller are kept.
            Assert.Equal(MELRETIXOpts_Documents.optPostingDestination.HOLD, documents.Options.PostingDestination)
        End Using
    End Sub

    <Fact>
    Public Sub ATemplateCannotBeMovedOutOfHold()
        Using documents = NewDocuments()
            ' A template has no number.
            Dim template = CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT [ID] FROM [HM_DOCUMENT] WHERE [DOCTYPE]='AAW' AND [DOCNUM]=0"))
            ' The move returns FatalError, reports 1476 and leaves the template in hold.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.MoveDocumentOutOfHold(template))
            Assert.Contains(1476, ErrorNumbers(documents))
            Assert.Equal(1, Count("SELECT COUNT(*) FROM [HM_DOCUMENT] WHERE [ID]=@P1", template))
        End Using
    End Sub

    <Fact>
    Public Sub PromoteABudgetDocumentToActuals()
        Using documents = NewDocuments()
            Dim budget = NewDocument(documents, "AAD", "01")
            ' ID of the budget userfield, which each line's analysis value must name.
            Dim budgetField = CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT [ID] FROM [M_USERFIELDS] WHERE [TITLE]='MELRETIX_BUDGET'"))
            ' The array holds the two lines AddLine returns, so both become budget lines with the
            ' analysis value; AAB1 and AAB2 both use the budget set.
            For Each planned In {AddLine(budget, "AAB1", 40D, "Planned"), AddLine(budget, "AAB2", -40D, "Planned contra")}
                planned.SetValue(DetailField.ciTransactionType, DocumentTransactionType.Budget)
                Dim budgetValue = planned.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE).AddNew()
                budgetValue.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciUserfieldId, budgetField)
                budgetValue.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciValue, "B-2030")
            Next
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(budget))
            Dim id = CInt(budget.Value(Doc.ciId))
            ' Budget lines are expected to be stored with TRANSACTIONTYPE 99, and actual lines
            ' with 0 after promotion.
            Assert.Equal(2, Count("SELECT COUNT(*) FROM [D_DETAILS] WHERE [DOC_ID]=@P1 AND [TRANSACTIONTYPE]=99", id))

            ' Promotion keeps the same document ID and turns both lines to actuals.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.PromoteDocumentToActuals(id))
            Assert.Equal(2, Count("SELECT COUNT(*) FROM [D_DETAILS] WHERE [DOC_ID]=@P1 AND [TRANSACTIONTYPE]=0", id))

            ' Now actual, it cannot be promoted again.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.PromoteDocumentToActuals(id))
            Assert.Contains(1501, ErrorNumbers(documents))
        End Using
    End Sub

    ''' <summary>
    ''' Posts a document to the register whose header and lines wait for the given users (Nothing:
    ''' no authorisation), and reads it back.
    ''' </summary>
    Private Function PostForAuthorisation(documents As IPSFBO_Documents, headerUser As String, ParamArray lineUsers() As String) As IPSFNetDataItem
        ' REGISTER sends the save to the register, which the tests find in a period with no end
        ' date.
        documents.Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.REGISTER
        Dim document = NewDocument(documents, "AAD", "01")
        ' A headerUser of Nothing leaves the header waiting for no one; each line waits for its
        ' entry of lineUsers.
        document.SetValue(Doc.ciAuthUser, headerUser)
        For Each user In lineUsers
            AddLine(document, "AAN1", 5D, "Awaiting").SetValue(DetailField.ciAuthUser, user)
        Next
        ' The bank contra balances the document: two users give lines of 5 and 5 and a bank line
        ' of -10.
        AddLine(document, "AAN2", -5D * lineUsers.Length, "Bank")
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(document))
        ' Switched to BOOKS before returning, so later saves through the same object are booked.
        ' RejectAnAccountingDocument relies on this for its booked document.
        documents.Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.BOOKS
        ' Read back by ID so the returned item carries the saved state the authorisation calls
        ' work on.
        Return documents.Document(CInt(document.Value(Doc.ciId)))
    End Function

    ''' <summary>
    ''' Reads one header column of M_DOCUMENT by ID, in the same way Line reads D_DETAILS.
    ''' </summary>
    Private Function Header(id As Object, column As String) As Object
        Return _fixture.Scalar(LibraryFixture.Database, "SELECT [" & column & "] FROM [M_DOCUMENT] WHERE [ID]=@P1", id)
    End Function

    <Fact>
    Public Sub AcceptAnAccountingDocument()
        Using documents = NewDocuments()
            ' The header waits for the user and the single line for the group; the session matches
            ' both, as WhoMayAuthorise shows.
            Dim document = PostForAuthorisation(documents, LibraryFixture.User, LibraryFixture.Group)
            Dim id = document.Value(Doc.ciId)
            ' Before authorisation, the document sits in the register, whose period has no end
            ' date.
            Assert.Equal(1, Count("SELECT COUNT(*) FROM [M_PERIOD] WHERE [YEARCODE]=@P1 AND [PERIOD]=@P2 AND [PERIODEND] IS NULL", Header(id, "YEARCODE"), Header(id, "PERIOD")))
            ' Accepting in Standard mode marks the header and its lines at once.
            Assert.True(documents.Authorisation.AcceptAccountingDocument(AuthorisationMode.Standard, document))
            Assert.Equal("AUTHORISED", Header(id, "AUTHSTATUS"))
            Assert.Equal("*AUTHORISED*", Header(id, "AUTHUSER"))
            Assert.Equal("*AUTHORISED*", Line(CInt(document.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).Value(DetailField.ciId)), "AUTHUSER"))
            ' Authorised, it leaves the register for the first period that ends on or after its date.
            Dim period = CStr(_fixture.Scalar(LibraryFixture.Database, "SELECT TOP 1 [YEARCODE]+'.'+[PERIOD] FROM [M_PERIOD] WHERE [PERIODEND]>=@P1 ORDER BY [PERIODEND]", PostingDate))
            Assert.Equal(period, Header(id, "YEARCODE") & "." & Header(id, "PERIOD"))
        End Using
    End Sub

    <Fact>
    Public Sub AcceptAndRejectAccountingLines()
        Using documents = NewDocuments()
            ' No header user; the two lines wait for the user and the group.
            Dim document = PostForAuthorisation(documents, Nothing, LibraryFixture.User, LibraryFixture.Group)
            Dim id = document.Value(Doc.ciId)
            Dim details = document.AssocList(DataTypes.PSFDT_DOCDETAIL)
            ' Only the first line is accepted here.
            Assert.True(documents.Authorisation.AcceptAccountingDetail(AuthorisationMode.Standard, details.Item(0)))
            ' One line authorised and one still waiting.
            Assert.Equal("PARTIAL", Header(id, "AUTHSTATUS"))
            Assert.Equal("*AUTHORISED*", Line(CInt(details.Item(0).Value(DetailField.ciId)), "AUTHUSER"))
            ' The second line still waits for the group.
            Assert.Equal(LibraryFixture.Group, Line(CInt(details.Item(1).Value(DetailField.ciId)), "AUTHUSER"))

            ' Each save counts as a change, so the document is read again.
            details = documents.Document(CInt(id)).AssocList(DataTypes.PSFDT_DOCDETAIL)
            ' The second line is rejected from the freshly read list.
            Assert.True(documents.Authorisation.RejectAccountingDetail(AuthorisationMode.Standard, details.Item(1)))
            ' One rejected line rejects the document, which stays in the register.
            Assert.Equal("REJECTED", Header(id, "AUTHSTATUS"))
            Assert.Equal("*REJECTED*", Line(CInt(details.Item(1).Value(DetailField.ciId)), "AUTHUSER"))
            ' The document still sits in the register's period with no end date.
            Assert.Equal(1, Count("SELECT COUNT(*) FROM [M_PERIOD] WHERE [YEARCODE]=@P1 AND [PERIOD]=@P2 AND [PERIODEND] IS NULL", Header(id, "YEARCODE"), Header(id, "PERIOD")))
        End Using
    End Sub

    <Fact>
    Public Sub RejectAnAccountingDocumentAndTheRefusalsOfAuthorisation()
        Using documents = NewDocuments()
            ' The header waits for the group and the line for the user.
            Dim document = PostForAuthorisation(documents, LibraryFixture.Group, LibraryFixture.User)
            Dim id = document.Value(Doc.ciId)
            Assert.True(documents.Authorisation.RejectAccountingDocument(AuthorisationMode.Standard, document))
            Assert.Equal("REJECTED", Header(id, "AUTHSTATUS"))
            Assert.Equal("*REJECTED*", Header(id, "AUTHUSER"))

            ' Its authorisation is complete.
            Assert.False(documents.Authorisation.AcceptAccountingDocument(AuthorisationMode.Standard, documents.Document(CInt(id))))
            Assert.Contains(10434, ErrorNumbers(documents))
            Assert.Equal("REJECTED", Header(id, "AUTHSTATUS"))

            ' Only documents in the register are authorised.
            Dim booked = NewDocument(documents, "AAD", "01")
            booked.SetValue(Doc.ciAuthUser, LibraryFixture.User)
            AddLine(booked, "AAN1", 3D, "Booked")
            AddLine(booked, "AAN2", -3D, "Bank")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(booked))
            Assert.False(documents.Authorisation.AcceptAccountingDocument(AuthorisationMode.Standard, documents.Document(CInt(booked.Value(Doc.ciId)))))
            Assert.Contains(10276, ErrorNumbers(documents))
            ' The refused call leaves the booked header's AUTHUSER as it was.
            Assert.Equal(LibraryFixture.User, Header(booked.Value(Doc.ciId), "AUTHUSER"))

            ' Wrong items, and an override without admin rights.
            Dim waiting = PostForAuthorisation(documents, LibraryFixture.User, LibraryFixture.User)
            ' Each call gets the wrong kind of item: a line where a document is due, a document
            ' where a line is due, and an accounting document where an interim one is due; the
            ' fourth passes True as the override.
            Assert.Throws(Of ArgumentException)(Function() documents.Authorisation.AcceptAccountingDocument(AuthorisationMode.Standard, waiting.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0)))
            Assert.Throws(Of ArgumentException)(Function() documents.Authorisation.AcceptAccountingDetail(AuthorisationMode.Standard, waiting))
            Assert.Throws(Of ArgumentException)(Function() documents.Authorisation.AcceptInterimDocument(waiting))
            Assert.Throws(Of ArgumentException)(Function() documents.Authorisation.AcceptAccountingDocument(AuthorisationMode.Standard, waiting, True))
            ' Purchasing documents are only authorised in purchasing mode.
            Assert.Throws(Of InvalidOperationException)(Function() documents.Authorisation.AcceptPurchasingDocument(AuthorisationMode.Standard, waiting))
            ' None of the refused calls changed the header's user.
            Assert.Equal(LibraryFixture.User, Header(waiting.Value(Doc.ciId), "AUTHUSER"))
        End Using
    End Sub

    <Fact>
    Public Sub WhoMayAuthorise()
        Using documents = NewDocuments()
            ' The user, or the user's group, in any case.
            Assert.True(documents.Authorisation.IsAuthorisationMatch(LibraryFixture.User))
            Assert.True(documents.Authorisation.IsAuthorisationMatch(LibraryFixture.Group.ToLowerInvariant()))
            ' An unknown name, the empty string and the word AUTHORISED all fail to match.
            Assert.False(documents.Authorisation.IsAuthorisationMatch("AAOTHER"))
            Assert.False(documents.Authorisation.IsAuthorisationMatch(String.Empty))
            Assert.False(documents.Authorisation.IsAuthorisationMatch("AUTHORISED"))
        End Using
    End Sub

    ''' <summary>
    ''' Saves an interim document of type AAI, with one line of 1 at 9.5, waiting for authUser, and
    ''' reads it back by ID.
    ''' </summary>
    Private Function NewInterim(documents As IPSFBO_Documents, authUser As String) As IPSFNetDataItem
        Dim document = documents.InterimDocumentList().AddNew()
        document.SetValue(Interim.ciType, "AAI")
        document.SetValue(Interim.ciDocDate, PostingDate)
        document.SetValue(Interim.ciAuthUser, authUser)
        Dim line = document.AssocList(DataTypes.PSFDT_INTERIMDET).AddNew()
        line.SetValue(PSFCI_InterimDetail.FieldIndices.ciInfo1, "Awaiting")
        line.SetValue(PSFCI_InterimDetail.FieldIndices.ciQuantity, 1D)
        line.SetValue(PSFCI_InterimDetail.FieldIndices.ciItemValue, 9.5D)
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(document))
        Return documents.InterimDocument(CInt(document.Value(Interim.ciId)))
    End Function

    ''' <summary>
    ''' Reads one column of M_INTERIMDOC by the document's ID.
    ''' </summary>
    Private Function InterimColumn(document As IPSFNetDataItem, column As String) As Object
        Return _fixture.Scalar(LibraryFixture.Database, "SELECT [" & column & "] FROM [M_INTERIMDOC] WHERE [ID]=@P1", document.Value(Interim.ciId))
    End Function

    <Fact>
    Public Sub AcceptAndRejectInterimDocuments()
        Using documents = NewDocuments()
            Dim accepted = NewInterim(documents, LibraryFixture.User)
            ' Accepting sets the same AUTHUSER marker and AUTHSTATUS as for accounting documents.
            Assert.True(documents.Authorisation.AcceptInterimDocument(accepted))
            Assert.Equal("*AUTHORISED*", InterimColumn(accepted, "AUTHUSER"))
            Assert.Equal("AUTHORISED", InterimColumn(accepted, "AUTHSTATUS"))

            Dim rejected = NewInterim(documents, LibraryFixture.Group)
            Assert.True(documents.Authorisation.RejectInterimDocument(rejected))
            Assert.Equal("*REJECTED*", InterimColumn(rejected, "AUTHUSER"))
            Assert.Equal("REJECTED", InterimColumn(rejected, "AUTHSTATUS"))

            ' The rejected document, read again and accepted, gives false with 10434 and keeps
            ' REJECTED.
            Assert.False(documents.Authorisation.AcceptInterimDocument(documents.InterimDocument(CInt(rejected.Value(Interim.ciId)))))
            Assert.Contains(10434, ErrorNumbers(documents))
            Assert.Equal("REJECTED", InterimColumn(rejected, "AUTHSTATUS"))
        End Using
    End Sub

    <Fact>
    Public Sub APostingThatFailsAfterItsHeaderLeavesNothing()
        Dim db = LibraryFixture.Database
        ' Counts are taken first, so the test compares against them and does not assume an empty
        ' table.
        Dim headers = Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [DOCTYPE]='AAD'")
        Dim lines = Count("SELECT COUNT(*) FROM [D_DETAILS] WHERE [DOCTYPE]='AAD'")
        Using documents = NewDocuments()
            Dim document = NewDocument(documents, "AAD", "01")
            ' AAB1 uses the budget set, so the line carries an analysis value that has to be
            ' written to D_DA_VALUES.
            Dim analysed = AddLine(document, "AAB1", 6D, "Analysed")
            AddLine(document, "AAN2", -6D, "Bank")
            Dim analysis = analysed.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE).AddNew()
            analysis.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciUserfieldId, _fixture.Scalar(db, "SELECT [ID] FROM [M_USERFIELDS] WHERE [TITLE]='MELRETIX_BUDGET'"))
            analysis.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciValue, "B-2031")
            ' Without the column of analysis values the first line's values cannot be written.
            _fixture.Execute(db, "ALTER TABLE [D_DA_VALUES] DROP COLUMN [USERFIELD_VALUE]")
            Try
                ' The save must report FatalError.
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(document))
            Finally
                ' Finally re-adds the column even when the assertion fails, since the schema is
                ' shared with every later test.
                _fixture.Execute(db, "ALTER TABLE [D_DA_VALUES] ADD [USERFIELD_VALUE] nvarchar(254) NULL")
            End Try
        End Using
        ' The counts match, so neither the header nor any line written before the failure was
        ' kept.
        Assert.Equal(headers, Count("SELECT COUNT(*) FROM [M_DOCUMENT] WHERE [DOCTYPE]='AAD'"))
        Assert.Equal(lines, Count("SELECT COUNT(*) FROM [D_DETAILS] WHERE [DOCTYPE]='AAD'"))
    End Sub

    ''' <summary>
    ''' In purchasing mode: saves a purchasing document with a line on AAN1 per entry of lineUsers
    ''' (each line gets one split), then puts the header user and the line and split users (each
    ''' "line/split", either blank) on it, and reads it back.
    ''' </summary>
    Private Function PostPurchasing(documents As IPSFBO_Documents, headerUser As String, ParamArray lineUsers() As String) As IPSFNetDataItem
        ' Purchasing header of type AAP, dated today, with supplier AASUP in ciLocation2; no year
        ' or period is set.
        Dim document = documents.DocumentList("1=0").AddNew()
        document.SetValue(Doc.ciDocType, "AAP")
        document.SetValue(Doc.ciDocDate, Date.Today)
        document.SetValue(Doc.ciLocation2, "AASUP")
        ' Each line is 1 at a price of 10 on AAN1, and its description carries the user string.
        For Each users In lineUsers
            Dim line = document.AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew()
            line.SetValue(DetailField.ciDescription, "Awaiting " & users)
            line.SetValue(DetailField.ciQuantity, 1D)
            line.SetValue(DetailField.ciPricePerBatch, 10D)
            line.SetValue(DetailField.ciNominal, "AAN1")
        Next
        ' The first save creates the lines, each of which is expected to come back with one split,
        ' read below at Item(0).
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(document))
        ' Users are put on the read-back document, because the splits exist only after the first
        ' save.
        Dim read = documents.Document(CInt(document.Value(Doc.ciId)))
        read.SetValue(Doc.ciAuthUser, headerUser)
        For i = 0 To lineUsers.Length - 1
            Dim line = read.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(i)
            ' Split("/") gives the two parts of "line/split", and "/" leaves both blank; a string
            ' without a slash would fail at users(1).
            Dim users = lineUsers(i).Split("/"c)
            ' A blank part becomes Nothing, so that line or split waits for no one.
            line.SetValue(DetailField.ciAuthUser, If(users(0) = String.Empty, Nothing, users(0)))
            line.AssocList(DataTypes.PSFDT_NOMSPLIT).Item(0).SetValue(PSFCI_NominalSplit.FieldIndices.ciAuthUser, If(users(1) = String.Empty, Nothing, users(1)))
        Next
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(read))
        Return documents.Document(CInt(document.Value(Doc.ciId)))
    End Function

    ''' <summary>
    ''' Reads one header column of MP_DOCUMENT by ID.
    ''' </summary>
    Private Function Purchasing(id As Object, column As String) As Object
        Return _fixture.Scalar(LibraryFixture.Database, "SELECT [" & column & "] FROM [MP_DOCUMENT] WHERE [ID]=@P1", id)
    End Function

    ''' <summary>
    ''' Reads one column of every purchasing line of a document in ID order, keeping NULL as
    ''' Nothing, so tests compare whole lists; it opens its own connection because Scalar returns
    ''' one value.
    ''' </summary>
    Private Function PurchasingLines(id As Object, column As String) As List(Of String)
        Dim result As New List(Of String)
        Using connection As New SqlClient.SqlConnection(_fixture.ConnectionString(LibraryFixture.Database))
            connection.Open()
            Using command As New SqlClient.SqlCommand("SELECT [D].[" & column & "] FROM [DP_DETAILS] [D] WHERE [D].[DOC_ID]=@P1 ORDER BY [D].[ID]", connection)
                command.Parameters.AddWithValue("@P1", id)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(If(reader.IsDBNull(0), Nothing, CStr(reader.GetValue(0))))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    <Fact>
    Public Sub AcceptAndRejectPurchasingDocuments()
        ' AppMode lives on the shared session, so Finally sets it back to accounting for the other
        ' tests of the collection, which xUnit runs one at a time.
        _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH
        Try
            Using documents = NewDocuments()
                ' The header waits for the user and the single line for the group; its split has
                ' no user.
                Dim accepted = PostPurchasing(documents, LibraryFixture.User, LibraryFixture.Group & "/")
                Dim id = accepted.Value(Doc.ciId)
                ' AAOK is the status the document takes once acceptance completes.
                Assert.True(documents.Authorisation.AcceptPurchasingDocument(AuthorisationMode.Standard, accepted, "AAOK"))
                Assert.Equal("AUTHORISED", Purchasing(id, "AUTHSTATUS"))
                Assert.Equal("*AUTHORISED*", Purchasing(id, "AUTHUSER"))
                ' One line, marked as authorised.
                Assert.Equal({"*AUTHORISED*"}, PurchasingLines(id, "AUTHUSER"))
                ' Authorisation complete, the document takes the status given for it.
                Assert.Equal("AAOK", Purchasing(id, "POPSTATUS"))

                ' "/" leaves the line and its split with no user, so only the header waits.
                Dim rejected = PostPurchasing(documents, LibraryFixture.User, "/")
                id = rejected.Value(Doc.ciId)
                Assert.True(documents.Authorisation.RejectPurchasingDocument(AuthorisationMode.Standard, rejected, "AAREJ"))
                Assert.Equal("REJECTED", Purchasing(id, "AUTHSTATUS"))
                Assert.Equal("*REJECTED*", Purchasing(id, "AUTHUSER"))
                Assert.Equal("AAREJ", Purchasing(id, "POPSTATUS"))
            End Using
        Finally
            _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC
        End Try
    End Sub

    Private Function SplitUsers(id As Object) As List(Of String)
        Dim result As New List(Of String)
        For Each detail As IPSFNetDataItem In NewDocuments().Document(CInt(id)).AssocList(DataTypes.PSFDT_DOCDETAIL)
            result.Add(CStr(detail.AssocList(DataTypes.PSFDT_NOMSPLIT).Item(0).Value(PSFCI_NominalSplit.FieldIndices.ciAuthUser)))
        Next
        Return result
    End Function

    <Fact>
    Public Sub AcceptAndRejectPurchasingLinesAndSplits()
        _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH
        Try
            Using documents = NewDocuments()
                ' Two lines wait in their split, two in the line itself.
                Dim document = PostPurchasing(documents, Nothing, "/" & LibraryFixture.User, "/" & LibraryFixture.Group, LibraryFixture.User & "/", LibraryFixture.Group & "/")
                Dim id = CInt(document.Value(Doc.ciId))
                ' The lambda reads the document again on every call, since each decision is saved
                ' and changes the document.
                Dim detail = Function(i As Integer) documents.Document(id).AssocList(DataTypes.PSFDT_DOCDETAIL).Item(i)
                Dim authorisation = documents.Authorisation

                ' At detail level the first status is for this decision and the second is for the
                ' document when the decisions differ.
                Assert.True(authorisation.AcceptNominalSplit(AuthorisationMode.DetailLevel, detail(0).AssocList(DataTypes.PSFDT_NOMSPLIT).Item(0), "AAOK", "AAMIX"))
                Assert.Equal("PARTIAL", Purchasing(id, "AUTHSTATUS"))
                Assert.True(authorisation.RejectNominalSplit(AuthorisationMode.DetailLevel, detail(1).AssocList(DataTypes.PSFDT_NOMSPLIT).Item(0), "AAREJ", "AAMIX"))
                Assert.True(authorisation.AcceptPurchasingDetail(AuthorisationMode.DetailLevel, detail(2), "AAOK", "AAMIX"))
                Assert.Equal("PARTIAL", Purchasing(id, "AUTHSTATUS"))
                ' After three of four decisions, the header keeps AAOPEN, as a line's status
                ' reaches the header only when every line has it.
                Assert.Equal("AAOPEN", Purchasing(id, "POPSTATUS"))
                Assert.True(authorisation.RejectPurchasingDetail(AuthorisationMode.DetailLevel, detail(3), "AAREJ", "AAMIX"))

                ' Each line took the status of its own decision; the document, with both, the mixed one.
                Assert.Equal({"*AUTHORISED*", "*REJECTED*", Nothing, Nothing}, SplitUsers(id))
                Assert.Equal({Nothing, Nothing, "*AUTHORISED*", "*REJECTED*"}, PurchasingLines(id, "AUTHUSER"))
                Assert.Equal({"AAOK", "AAREJ", "AAOK", "AAREJ"}, PurchasingLines(id, "POPSTATUS"))
                Assert.Equal("MIXED", Purchasing(id, "AUTHSTATUS"))
                Assert.Equal("AAMIX", Purchasing(id, "POPSTATUS"))
            End Using
        Finally
            _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC
        End Try
    End Sub

    <Fact>
    Public Sub PurchasingAuthorisationRefusalsAndTheModeOfAccountingJobs()
        _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH
        Try
            Using documents = NewDocuments()
                ' The first line waits in its split for the user, and the second in the line
                ' itself.
                Dim document = PostPurchasing(documents, Nothing, "/" & LibraryFixture.User, LibraryFixture.User & "/")
                Dim id = CInt(document.Value(Doc.ciId))
                ' AANONE is no status, so acceptance gives false with 10266.
                Assert.False(documents.Authorisation.AcceptPurchasingDocument(AuthorisationMode.Standard, document, "AANONE"))
                Assert.Contains(10266, ErrorNumbers(documents))
                ' At detail level a status that sets the lines must be the one the document ends with.
                Dim split = document.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).AssocList(DataTypes.PSFDT_NOMSPLIT).Item(0)
                ' Only AAHOLD is given, a status that sets the lines, so the call gives false with
                ' 3400 and changes neither users nor status.
                Assert.False(documents.Authorisation.AcceptNominalSplit(AuthorisationMode.DetailLevel, split, "AAHOLD"))
                Assert.Contains(3400, ErrorNumbers(documents))
                Assert.Equal({LibraryFixture.User, Nothing}, SplitUsers(id))
                ' CREATED is expected for a document whose authorisation has not begun.
                Assert.Equal("CREATED", Purchasing(id, "AUTHSTATUS"))

                ' Accounting authorisation and the accounting jobs refuse purchasing mode.
                Assert.Throws(Of InvalidOperationException)(Function() documents.Authorisation.AcceptAccountingDocument(AuthorisationMode.Standard, document))
                ' Both Allocate calls refuse with 1006 naming "Accounting", with arguments that
                ' are never allocated.
                Refused(Of MelretixInvalidModeException)(1006, Sub() documents.Allocate0("1,2"), "Accounting")
                Refused(Of MelretixInvalidModeException)(1006, Sub() documents.Allocate1("AAD 1,AAD 2", "AAN1", String.Empty), "Accounting")
                ' MoveDocumentOutOfHold throws with 1036, while PromoteDocumentToActuals returns
                ' FatalError and reports 1036.
                Refused(Of MelretixInvalidOperationException)(1036, Sub() documents.MoveDocumentOutOfHold(id))
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.PromoteDocumentToActuals(id))
                Assert.Contains(1036, ErrorNumbers(documents))
            End Using
        Finally
            _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC
        End Try
    End Sub

End Class
