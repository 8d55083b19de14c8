Imports Doc = NorriLia.PSFCI_Document.FieldIndices
Imports DetailField = NorriLia.PSFCI_DocumentDetail.FieldIndices
Imports StatusUpdateResult = NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult

''' <summary>
''' Sales documents (session in sales mode: MS_/DS_ tables) and purchasing documents (purchasing
''' mode: MP_/DP_ tables) saved, changed and deleted through PSFBO_Documents, with their
''' commitments, status cascades, lines for progression and document events. Each test puts the
''' session back to accounts mode.
''' </summary>
<Collection("Library")>
Public Class SalesPurchasingDocumentTests
    Implements IDisposable

    ''' <summary>
    ''' Every query and command in this class runs against the fixture's single database.
    ''' </summary>
    Private Const Db As String = LibraryFixture.Database
    ''' <summary>
    ''' The default supplier location that NewDocument puts on documents; Prepare creates it.
    ''' </summary>
    Private Const Supplier As String = "SPSUP"
    Private ReadOnly _fixture As LibraryFixture
    ''' <summary>
    ''' This flag is Shared because xUnit builds a new instance for every test. It makes Prepare run
    ''' once per test run, since its plain INSERT statements are written to run only once.
    ''' </summary>
    Private Shared _prepared As Boolean

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
        ' The flag is set only after Prepare returns, so if Prepare throws, it is attempted again
        ' when the next test builds an instance.
        If Not _prepared Then
            Prepare()
            _prepared = True
        End If
    End Sub

    ''' <summary>
    ''' xUnit calls Dispose after each test. Putting the shared session back into accounts mode
    ''' keeps the mode chosen by one test from reaching the next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC
    End Sub

    ''' <summary>
    ''' Types SPSO (sales), SPPQ (purchasing), SPPO (purchasing, commits), SPPG (purchasing,
    ''' progresses to SPGR), INV and PORD, each with the status it starts in for the user's group,
    ''' and SPNS, which the group may not create; two suppliers, nominals, a stock item, an
    ''' analysis field of purchasing lines and the period of the documents.
    ''' </summary>
    Private Sub Prepare()
        ' The user's group; each MP_DOCUSER and DP_DOCUSERSTATUS row written below is keyed to it.
        Dim group = LibraryFixture.Group
        ' The period of the documents, which are dated today.
        _fixture.Execute(Db, "INSERT INTO [M_PERIOD] ([YEARCODE],[PERIOD],[TITLE],[PERIODEND],[ACCESS],[COMPANYCODE]) VALUES ('SPY','01','Now',@P1,0,@P2)", Date.Today.AddDays(20), LibraryFixture.Company)
        ' Two nominals open for input. SPN1 is the posting nominal of several purchasing lines,
        ' and SPN2 is the nominal that a changed line is moved to.
        _fixture.Execute(Db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS]) VALUES ('SPN1',@P1,'Stationery',0,'Y','N','O'),('SPN2',@P1,'Printing',0,'Y','N','O')", LibraryFixture.Company)
        ' The default supplier location, which has no nominal or account of its own, unlike SPSUP2
        ' below.
        _fixture.Execute(Db, "INSERT INTO [MP_LOCATION] ([LOCATION],[COMPANYCODE],[TITLE]) VALUES (@P1,@P2,'Supplier')", Supplier, LibraryFixture.Company)
        ' SPSO is the only sales type; the four purchasing types come next, each with a document
        ' count of 1.
        _fixture.Execute(Db, "INSERT INTO [MS_DOCTYPE] ([DOCTYPE],[DOCCOUNT]) VALUES ('SPSO',1)")
        _fixture.Execute(Db, "INSERT INTO [MP_DOCTYPE] ([DOCTYPE],[DOCCOUNT]) VALUES ('SPPQ',1),('SPPO',1),('SPPG',1),('SPNS',1)")
        ' INV and PORD are guarded by NOT EXISTS, so an existing row of either type is kept as it
        ' is and no duplicate is written.
        _fixture.Execute(Db, "INSERT INTO [MP_DOCTYPE] ([DOCTYPE],[DOCCOUNT]) SELECT 'INV',1 WHERE NOT EXISTS (SELECT 1 FROM [MP_DOCTYPE] WHERE [DOCTYPE]='INV')")
        _fixture.Execute(Db, "INSERT INTO [MP_DOCTYPE] ([DOCTYPE],[DOCCOUNT]) SELECT 'PORD',1 WHERE NOT EXISTS (SELECT 1 FROM [MP_DOCTYPE] WHERE [DOCTYPE]='PORD')")
        ' Statuses: SPOPEN and SPHOLD set the lines; a line at SPPART reaches the header only when
        ' every line holds it; SPCOMMIT commits; SPCLOSE carries forward to linked lines, SPPAID
        ' back to the lines it covers.
        _fixture.Execute(Db, "INSERT INTO [MP_DOCSTATUS] ([POPSTATUS],[TITLE],[SETDETAILS],[SETDOCUMENT],[SETLINKED],[COMMITAMOUNT],[ADVANCE]) VALUES " &
                         "('SPOPEN','Open','Y','N','N','N',NULL),('SPHOLD','Held','Y','N','N','N',NULL),('SPPART','Part','N','A','N','N',NULL)," &
                         "('SPCOMMIT','Ordered','Y','N','N','Y',NULL),('SPINV','Invoiced','N','N','N','N',NULL),('SPCLOSE','Closed','N','N','F','N',NULL)," &
                         "('SPPAID','Paid','N','N','B','N',NULL),('SPPROG','To receive','Y','N','N','N','SPGR'),('7','Printed','Y','N','N','N',NULL)")
        ' Worked example of the first status: SPPO starts in SPCOMMIT, INV in SPINV, SPPG in
        ' SPPROG, and SPSO, SPPQ and PORD in SPOPEN. SPNS is left out of this loop, so the group
        ' gets no creation row for it.
        For Each type In {"SPSO", "SPPQ", "SPPO", "SPPG", "INV", "PORD"}
            Dim first = If(type = "SPPO", "SPCOMMIT", If(type = "INV", "SPINV", If(type = "SPPG", "SPPROG", "SPOPEN")))
            ' Each type gets a user row that allows creation with its first status, plus a status
            ' row with ALLOCATE set to Y for that status. The user row is guarded so that existing
            ' rows for the group are kept.
            _fixture.Execute(Db, "INSERT INTO [MP_DOCUSER] ([SQSUSERGROUP],[DOCTYPE],[ALLOWCREATE],[INITIALSTATUS]) SELECT @P1,@P2,'Y',@P3 WHERE NOT EXISTS (SELECT 1 FROM [MP_DOCUSER] WHERE [SQSUSERGROUP]=@P1 AND [DOCTYPE]=@P2)", group, type, first)
            _fixture.Execute(Db, "INSERT INTO [DP_DOCUSERSTATUS] ([DOCTYPE],[POPSTATUS],[SQSUSERGROUP],[ALLOCATE],[VIEWDOC]) VALUES (@P2,@P3,@P1,'Y','A')", group, type, first)
        Next
        ' A second supplier on a ledger account, who holds stock item SPITEM of type SPST.
        _fixture.Execute(Db, "INSERT INTO [M_LEDGER] ([LEDGER],[TITLE],[TYPE],[ACCESS],[INPUTALLOWED]) VALUES ('SPLG','Suppliers','S',0,'Y')")
        ' The account takes its LEDGER_ID from the ledger row just inserted, which is found by its
        ' code in the SELECT.
        _fixture.Execute(Db, "INSERT INTO [M_ACCOUNT] ([LEDGER],[LEDGER_ID],[ACCOUNT],[TITLE],[ACCESS],[INPUTALLOWED]) SELECT 'SPLG',[ID],'SPAC','Supplier two',0,'Y' FROM [M_LEDGER] WHERE [LEDGER]='SPLG'")
        _fixture.Execute(Db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[LEDGER]) VALUES ('SPLN',@P1,'Creditors',0,'Y','N','SPLG')", LibraryFixture.Company)
        ' SPSUP2 points to nominal SPLN and account SPAC. The stock item below carries the same
        ' ledger SPLG and account SPAC, and the progression test expects a supplierless line with
        ' that item to be listed for SPSUP2.
        _fixture.Execute(Db, "INSERT INTO [MP_LOCATION] ([LOCATION],[COMPANYCODE],[TITLE],[NOMINAL],[ACCOUNT]) VALUES ('SPSUP2',@P1,'Supplier two','SPLN','SPAC')", LibraryFixture.Company)
        _fixture.Execute(Db, "INSERT INTO [MP_STOCKTYPE] ([STOCKTYPE],[TITLE],[DIMINISHING]) VALUES ('SPST','Lamps','N')")
        _fixture.Execute(Db, "INSERT INTO [DP_STOCKITEM] ([STOCKTYPE],[STOCKITEM],[TITLE],[LEDGER],[ACCOUNT]) VALUES ('SPST','SPITEM','Desk lamp','SPLG','SPAC')")
        ' An analysis field of every purchasing line.
        _fixture.Execute(Db, "INSERT INTO [M_USERFIELDS] ([TITLE],[DATA_TYPE],[DESCRIPTION]) VALUES ('SPUF',1,'Cost centre')")
        _fixture.Execute(Db, "INSERT INTO [M_USERFIELD_SETS] ([SET_NAME],[DESCRIPTION]) VALUES ('PSFGLOBAL_DP','Purchasing lines')")
        ' The link row joins the set and the field by name, so their generated IDs never need to
        ' be known here.
        _fixture.Execute(Db, "INSERT INTO [D_USERFIELD_SETS] ([SET_ID],[USERFIELD_ID],[MANDATORY]) SELECT [S].[ID],[U].[ID],0 FROM [M_USERFIELD_SETS] [S],[M_USERFIELDS] [U] WHERE [S].[SET_NAME]='PSFGLOBAL_DP' AND [U].[TITLE]='SPUF'")
        ' SPPO is the purchasing type that commits.
        Dim commitKey = CInt(PSFBO_Params_Base.MELRETIXStringParams.PK_PURCH_COMMITMENT_DOCTYPE)
        ' Deleting first leaves exactly one row for the key, whatever the database held before.
        _fixture.Execute(Db, "DELETE FROM [M_PARAMSTRINGS] WHERE [PARAMKEY]=@P1", commitKey)
        _fixture.Execute(Db, "INSERT INTO [M_PARAMSTRINGS] ([PARAMKEY],[PARAMSTRING]) VALUES (@P1,'SPPO')", commitKey)
    End Sub

    Private Function NewDocuments(mode As MELRETIXNetSystem.AppModes) As IPSFBO_Documents
        ' The mode is set on the shared session before the object is created and given the
        ' session. The mode selects sales or purchasing tables, and AddLine later reads it to
        ' choose the price field.
        _fixture.Session.AppMode = mode
        Dim documents As IPSFBO_Documents = New PSFBO_Documents()
        documents.SetSession(_fixture.Session)
        Return documents
    End Function


    ''' <summary>
    ''' Passes the SQL parameters through to Scalar and converts the single value it returns to an
    ''' Integer.
    ''' </summary>
    Private Function Count(sql As String, ParamArray values() As Object) As Integer
        Return CInt(_fixture.Scalar(Db, sql, values))
    End Function

    ''' <summary>
    ''' Shared because it uses only its arguments. The 1=0 filter yields an empty list, so AddNew
    ''' starts a new document without loading a stored one.
    ''' </summary>
    Private Shared Function NewDocument(documents As IPSFBO_Documents, type As String, Optional supplierLocation As String = Supplier) As IPSFNetDataItem
        Dim document = documents.DocumentList("1=0").AddNew()
        document.SetValue(Doc.ciDocType, type)
        document.SetValue(Doc.ciDocDate, Date.Today)
        document.SetValue(Doc.ciDocYear, "SPY")
        document.SetValue(Doc.ciDocPeriod, "01")
        ' Sales tests pass Nothing, so no supplier location is set; purchasing tests get Supplier
        ' unless they name another location.
        If supplierLocation IsNot Nothing Then document.SetValue(Doc.ciLocation2, supplierLocation)
        Return document
    End Function

    ''' <summary>
    ''' A line of quantity times price: the price of a purchasing line is its price per batch, that
    ''' of a sales line its amount.
    ''' </summary>
    Private Function AddLine(document As IPSFNetDataItem, description As String, quantity As Decimal, price As Decimal, Optional nominal As String = Nothing) As IPSFNetDataItem
        Dim line = document.AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew()
        line.SetValue(DetailField.ciDescription, description)
        line.SetValue(DetailField.ciQuantity, quantity)
        ' The price field is chosen from the session's mode at the moment the line is added, so
        ' documents must be built after NewDocuments has set the mode. In purchasing, 10 at 2.5
        ' per batch later reads back as a total cost of 25.
        line.SetValue(If(_fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH, DetailField.ciPricePerBatch, DetailField.ciAmount), price)
        If nominal IsNot Nothing Then line.SetValue(DetailField.ciNominal, nominal)
        Return line
    End Function

    Private Shared Sub Save(documents As IPSFBO_Documents, document As IPSFNetDataItem)
        Dim result = documents.UpdateData(document)
        ' Error numbers are compared before the result, so a failing save reports the errors it
        ' raised instead of only a wrong status.
        Assert.Equal(New List(Of Integer), ErrorNumbers(documents))
        Assert.Equal(StatusUpdateResult.OK, result)
    End Sub

    Private Shared Function Lines(document As IPSFNetDataItem) As IPSFNetDataList
        Return document.AssocList(DataTypes.PSFDT_DOCDETAIL)
    End Function

    Private Shared Function Statuses(document As IPSFNetDataItem) As List(Of String)
        ' The header's status comes first, then one entry per line, so a two-line document gives
        ' three strings.
        Dim result As New List(Of String) From {CStr(document.Value(Doc.ciOpStatus))}
        For Each line As IPSFNetDataItem In Lines(document)
            result.Add(CStr(line.Value(DetailField.ciOpStatus)))
        Next
        Return result
    End Function

    <Fact>
    Public Sub CreateChangeAndDeleteASalesDocument()
        ' Distribution mode is the sales mode, so this document is stored in MS_DOCUMENT and its
        ' lines in DS_DETAILS.
        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_DIST)
            Dim order = NewDocument(documents, "SPSO", Nothing)
            order.SetValue(Doc.ciUF1, "Sales test")
            AddLine(order, "Widgets", 3D, 12.5D)
            Dim discounted = AddLine(order, "Gadgets", 3D, 12.5D)
            discounted.SetValue(DetailField.ciDueDate, New Date(2040, 5, 1))
            discounted.SetValue(DetailField.ciDiscountRate, 10D)
            Save(documents, order)
            ' The save assigns the ID and the document number and writes them back into the item;
            ' both are used for later reads.
            Dim id = CInt(order.Value(Doc.ciId))
            Dim number = CInt(order.Value(Doc.ciDocNum))

            Dim read = documents.Document(id)
            Assert.Equal("SPSO", read.Value(Doc.ciDocType))
            Assert.Equal(number, read.Value(Doc.ciDocNum))
            Assert.Equal("Sales test", read.Value(Doc.ciUF1))
            ' Header and lines all hold SPOPEN, the first status Prepare gave the group for SPSO.
            Assert.Equal({"SPOPEN", "SPOPEN", "SPOPEN"}, Statuses(read))
            ' Worked example: 3 at 12.5 gives 37.5, and the line also takes the document's year
            ' code SPY.
            Assert.Equal(37.5D, CDec(Lines(read).Item(0).Value(DetailField.ciTotalAmount)))
            Assert.Equal("SPY", Lines(read).Item(0).Value(DetailField.ciYearCode))
            ' A percentage discount keeps the line's due date: 37.50 less 10 percent.
            Assert.Equal(New Date(2040, 5, 1), Lines(read).Item(1).Value(DetailField.ciDueDate))
            Assert.Equal(33.75D, CDec(Lines(read).Item(1).Value(DetailField.ciTotalAmount)))

            ' Change the header and one line, delete a line and add one.
            read.SetValue(Doc.ciUF1, "Changed")
            ' Quantity 4 at the unchanged 12.5 gives the total of 50 checked below.
            Lines(read).Item(0).SetValue(DetailField.ciQuantity, 4D)
            Lines(read).Item(0).SetValue(DetailField.ciDescription, "More widgets")
            ' One line is deleted and one added in the same save, leaving two lines; the added
            ' line takes SPOPEN like the rest.
            Lines(read).Item(1).MarkDeleted()
            AddLine(read, "Sprockets", 1D, 2D)
            Save(documents, read)

            Dim changed = documents.Document("SPSO", number)
            Assert.Equal("Changed", changed.Value(Doc.ciUF1))
            Assert.Equal(2, Lines(changed).Count)
            Assert.Equal("More widgets", Lines(changed).Item(0).Value(DetailField.ciDescription))
            Assert.Equal(50D, CDec(Lines(changed).Item(0).Value(DetailField.ciTotalAmount)))
            Assert.Equal("Sprockets", Lines(changed).Item(1).Value(DetailField.ciDescription))
            Assert.Equal({"SPOPEN", "SPOPEN", "SPOPEN"}, Statuses(changed))

            ' Deleting the header removes its lines as well, as the two counts of zero show.
            changed.MarkDeleted()
            Save(documents, changed)
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [MS_DOCUMENT] WHERE [ID]=@P1", id))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [DS_DETAILS] WHERE [DOC_ID]=@P1", id))
        End Using
    End Sub

    <Fact>
    Public Sub CreateChangeAndDeleteAPurchasingDocument()
        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_PURCH)
            Dim order = NewDocument(documents, "SPPQ")
            order.SetValue(Doc.ciAddress, "1 Mill Lane")
            AddLine(order, "Paper", 10D, 2.5D)
            ' The second line carries nominal SPN1 and one analysis value for SPUF; the field's ID
            ' is looked up because it is generated by the database.
            Dim analysis = AddLine(order, "Ink", 2D, 15D, "SPN1").AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE).AddNew()
            analysis.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciUserfieldId, CInt(_fixture.Scalar(Db, "SELECT [ID] FROM [M_USERFIELDS] WHERE [TITLE]='SPUF'")))
            analysis.SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciValue, "CC-1")
            Save(documents, order)
            Dim id = CInt(order.Value(Doc.ciId))
            Dim number = CInt(order.Value(Doc.ciDocNum))

            Dim read = documents.Document("SPPQ", number)
            Assert.Equal(id, read.Value(Doc.ciId))
            Assert.Equal(Supplier, read.Value(Doc.ciLocation2))
            Assert.Equal("1 Mill Lane", read.Value(Doc.ciAddress))
            Assert.Equal({"SPOPEN", "SPOPEN", "SPOPEN"}, Statuses(read))
            ' Worked example: 10 at 2.5 per batch gives 25, and 2 at 15 gives 30.
            Assert.Equal(25D, CDec(Lines(read).Item(0).Value(DetailField.ciTotalCost)))
            Assert.Equal(30D, CDec(Lines(read).Item(1).Value(DetailField.ciTotalCost)))
            Assert.Equal("SPN1", Lines(read).Item(1).Value(DetailField.ciNominal))
            ' The line's own nominal is its posting nominal; the supplier goes on every line.
            Assert.Equal(2, Count("SELECT COUNT(*) FROM [DP_DETAILS] WHERE [DOC_ID]=@P1 AND [ACCOUNT]=@P2", id, Supplier))
            ' A line with a nominal gets one split of all its value.
            Dim split = Lines(read).Item(1).AssocList(DataTypes.PSFDT_NOMSPLIT)
            ' The line that has a nominal gets exactly one split, at a rate of 100.
            Assert.Equal(1, split.Count)
            Assert.Equal(100D, CDec(split.Item(0).Value(PSFCI_NominalSplit.FieldIndices.ciRate)))
            Dim values = Lines(read).Item(1).AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE)
            Assert.Equal(1, values.Count)
            Assert.Equal("CC-1", values.Item(0).Value(PSFCI_DAUserfieldValue.FieldIndices.ciValue))
            ' The analysis value and the nominal of the same stored line are both changed before
            ' one save, which must update both associated lists.
            values.Item(0).SetValue(PSFCI_DAUserfieldValue.FieldIndices.ciValue, "CC-2")
            ' A new nominal on a stored line goes to its split too.
            Lines(read).Item(1).SetValue(DetailField.ciNominal, "SPN2")
            Save(documents, read)
            ' The document is re-read by ID so the checks see stored values and not the edited
            ' item.
            read = documents.Document(id)
            Assert.Equal("CC-2", Lines(read).Item(1).AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE).Item(0).Value(PSFCI_DAUserfieldValue.FieldIndices.ciValue))
            Assert.Equal("SPN2", Lines(read).Item(1).Value(DetailField.ciNominal))
            Assert.Equal("SPN2", Lines(read).Item(1).AssocList(DataTypes.PSFDT_NOMSPLIT).Item(0).Value(PSFCI_NominalSplit.FieldIndices.ciNominal))

            read.SetValue(Doc.ciAddress, "2 Mill Lane")
            ' The first line's price becomes 3 per batch, the nominal line is deleted, and a line
            ' without a nominal is added.
            Lines(read).Item(0).SetValue(DetailField.ciPricePerBatch, 3D)
            Lines(read).Item(1).MarkDeleted()
            AddLine(read, "Toner", 1D, 40D)
            Save(documents, read)

            Dim changed = documents.Document(id)
            Assert.Equal("2 Mill Lane", changed.Value(Doc.ciAddress))
            Assert.Equal(2, Lines(changed).Count)
            Assert.Equal(3D, CDec(Lines(changed).Item(0).Value(DetailField.ciPricePerBatch)))
            Assert.Equal("Toner", Lines(changed).Item(1).Value(DetailField.ciDescription))
            ' With the only nominal line gone, no split remains for the document, and the line's
            ' analysis value was removed with it.
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [DD_NOMINALSPLIT] WHERE [DOCTYPE]='SPPQ' AND [DOCNUM]=@P1", number))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [DP_DA_VALUES] WHERE [USERFIELD_VALUE] LIKE 'CC-%'"))

            ' Deleting the document removes both the header and the lines from the purchasing
            ' tables.
            changed.MarkDeleted()
            Save(documents, changed)
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [MP_DOCUMENT] WHERE [ID]=@P1", id))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [DP_DETAILS] WHERE [DOC_ID]=@P1", id))
        End Using
    End Sub

    <Fact>
    Public Sub SavingASalesOrPurchasingDocumentRefusesWhatTheChecksFind()
        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_DIST)
            Dim noLines = NewDocument(documents, "SPSO", Nothing)
            ' A document with no lines is a recoverable error; every other refusal in this test is
            ' fatal.
            Assert.Equal(StatusUpdateResult.RecoverableError, documents.UpdateData(noLines))
            Assert.Contains(1408, ErrorNumbers(documents))

            Dim unknownCustomer = NewDocument(documents, "SPSO", Nothing)
            unknownCustomer.SetValue(Doc.ciLocation, "SPNOWHERE")
            AddLine(unknownCustomer, "Widgets", 1D, 1D)
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(unknownCustomer))
            Assert.Contains(10630, ErrorNumbers(documents))

            ' Without the counter of sales line references the lines cannot be numbered.
            Dim key = CInt(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTSDETAILID)
            ' The counter's value is kept so it can be restored; the DELETE then removes the row
            ' that sales lines are numbered from.
            Dim lineReference = _fixture.Scalar(Db, "SELECT [PARAMVALUE] FROM [M_PARAMNUMS] WHERE [PARAMKEY]=@P1", key)
            Dim stored = Count("SELECT COUNT(*) FROM [MS_DOCUMENT] WHERE [DOCTYPE]='SPSO'")
            _fixture.Execute(Db, "DELETE FROM [M_PARAMNUMS] WHERE [PARAMKEY]=@P1", key)
            ' The Finally puts the row back even if an assertion fails, since later sales saves
            ' need it to number their lines.
            Try
                Dim unnumbered = NewDocument(documents, "SPSO", Nothing)
                AddLine(unnumbered, "Widgets", 1D, 1D)
                Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(unnumbered))
                Assert.Contains(1469, ErrorNumbers(documents))
            Finally
                _fixture.Execute(Db, "INSERT INTO [M_PARAMNUMS] ([PARAMKEY],[PARAMVALUE]) VALUES (@P1,@P2)", key, lineReference)
            End Try
            ' The SPSO count is unchanged, so none of the refused sales documents was stored.
            Assert.Equal(stored, Count("SELECT COUNT(*) FROM [MS_DOCUMENT] WHERE [DOCTYPE]='SPSO'"))
        End Using

        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_PURCH)
            ' SPXX has no document type row in MP_DOCTYPE.
            Dim unknownType = NewDocument(documents, "SPXX")
            AddLine(unknownType, "Paper", 1D, 1D)
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(unknownType))
            Assert.Contains(1400, ErrorNumbers(documents))

            ' SPNS is a type the group may not create: it has no first status.
            Dim notCreatable = NewDocument(documents, "SPNS")
            AddLine(notCreatable, "Paper", 1D, 1D)
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(notCreatable))
            Assert.Contains(1428, ErrorNumbers(documents))

            Dim unknownStatus = NewDocument(documents, "SPPQ")
            ' SPNONE is not a row of MP_DOCSTATUS; it is used here for the header and below for a
            ' line.
            unknownStatus.SetValue(Doc.ciOpStatus, "SPNONE")
            AddLine(unknownStatus, "Paper", 1D, 1D)
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(unknownStatus))
            Assert.Contains(1403, ErrorNumbers(documents))

            Dim unknownSupplier = NewDocument(documents, "SPPQ", "SPNOWHERE")
            AddLine(unknownSupplier, "Paper", 1D, 1D)
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(unknownSupplier))
            Assert.Contains(10633, ErrorNumbers(documents))

            Dim unknownLineStatus = NewDocument(documents, "SPPQ")
            AddLine(unknownLineStatus, "Paper", 1D, 1D).SetValue(DetailField.ciOpStatus, "SPNONE")
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(unknownLineStatus))
            Assert.Contains(1447, ErrorNumbers(documents))

            ' Lines of a purchase order need a nominal.
            Dim noNominal = NewDocument(documents, "PORD")
            AddLine(noNominal, "Paper", 1D, 1D)
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(noNominal))
            Assert.Contains(1435, ErrorNumbers(documents))
            ' None of the documents refused for type, creation right or nominal reached
            ' MP_DOCUMENT.
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [MP_DOCUMENT] WHERE [DOCTYPE] IN ('SPXX','SPNS','PORD')"))

            ' A document someone else changed meanwhile is not saved over.
            Dim stored = NewDocument(documents, "SPPQ")
            AddLine(stored, "Paper", 1D, 1D)
            Save(documents, stored)
            Dim id = CInt(stored.Value(Doc.ciId))
            Dim read = documents.Document(id)
            ' A fresh save leaves UPCOUNT at 1. The direct UPDATE raises the stored count, so the
            ' count held by the read copy no longer matches it.
            Assert.Equal(1, read.Value(Doc.ciUpCount))
            _fixture.Execute(Db, "UPDATE [MP_DOCUMENT] SET [UPCOUNT]=[UPCOUNT]+1 WHERE [ID]=@P1", id)
            read.SetValue(Doc.ciUF1, "Too late")
            ' Saving the copy with the outdated count is refused as fatal.
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(read))
            Assert.Contains(1489, ErrorNumbers(documents))

            ' A document past status 1 may not be deleted.
            read = documents.Document(id)
            ' Status 7 is defined in Prepare as Printed. The document is re-read first because the
            ' outdated copy cannot be saved.
            read.SetValue(Doc.ciOpStatus, "7")
            Save(documents, read)
            read = documents.Document(id)
            read.MarkDeleted()
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(read))
            Assert.Contains(1410, ErrorNumbers(documents))
            ' The row still exists after the refused delete.
            Assert.Equal(1, Count("SELECT COUNT(*) FROM [MP_DOCUMENT] WHERE [ID]=@P1", id))
        End Using
    End Sub

    <Fact>
    Public Sub PurchasingCommitmentsFollowTheOrderAndItsInvoices()
        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_PURCH)
            Dim order = NewDocument(documents, "SPPO")
            ' SPPO starts in SPCOMMIT and is the commitment type set in Prepare. Worked example: 2
            ' at 50 gives a commitment of 100 for nominal SPN1, year SPY and this line's ID.
            AddLine(order, "Desks", 2D, 50D, "SPN1")
            Save(documents, order)
            Dim number = CInt(order.Value(Doc.ciDocNum))
            Dim lineId = CInt(Lines(order).Item(0).Value(DetailField.ciId))
            Const committed As String = "SELECT [COMMITVAL] FROM [M_COMMITMENTS] WHERE [DOCTYPE]='SPPO' AND [DOCNUM]=@P1 AND [NOMINAL]='SPN1' AND [DETAIL_ID]=@P2 AND [YEARCODE]='SPY'"
            Assert.Equal(100D, CDec(_fixture.Scalar(Db, committed, number, lineId)))

            ' A changed line is committed anew.
            Dim read = documents.Document("SPPO", number)
            Lines(read).Item(0).SetValue(DetailField.ciQuantity, 3D)
            ' Quantity and total cost are both set, so the new commitment is 150. The row count
            ' stays at one, so the old commitment is replaced rather than added to.
            Lines(read).Item(0).SetValue(DetailField.ciTotalCost, 150D)
            Save(documents, read)
            Assert.Equal(1, Count("SELECT COUNT(*) FROM [M_COMMITMENTS] WHERE [DOCTYPE]='SPPO' AND [DOCNUM]=@P1", number))
            read = documents.Document("SPPO", number)
            Dim commitments = Lines(read).Item(0).AssocList(DataTypes.PSFDT_COMMITMENT)
            Assert.Equal(1, commitments.Count)
            Assert.Equal(150D, CDec(commitments.Item(0).Value(PSFCI_Commitment.FieldIndices.ciCommitVal)))

            ' A status that does not commit takes the commitments away; the order status gives them back.
            read = documents.Document("SPPO", number)
            ' SPHOLD has COMMITAMOUNT N, so the order's commitments are removed; SPCOMMIT has Y
            ' and restores the 150.
            read.SetValue(Doc.ciOpStatus, "SPHOLD")
            Save(documents, read)
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [M_COMMITMENTS] WHERE [DOCTYPE]='SPPO' AND [DOCNUM]=@P1", number))
            read = documents.Document("SPPO", number)
            read.SetValue(Doc.ciOpStatus, "SPCOMMIT")
            Save(documents, read)
            Assert.Equal(150D, CDec(_fixture.Scalar(Db, committed, number, lineId)))

            ' An invoice for part of the order leaves the rest committed.
            Dim invoice = NewDocument(documents, "INV")
            ' SrcDetailId links the invoice line to the order line. Worked example: the 150
            ' committed, less the invoice's 1 at 40, leaves 110.
            AddLine(invoice, "Desks", 1D, 40D, "SPN1").SetValue(DetailField.ciSrcDetailId, lineId)
            Save(documents, invoice)
            Assert.Equal(110D, CDec(_fixture.Scalar(Db, committed, number, lineId)))
            ' INV is not the commitment type set in Prepare, and the invoice has no commitment
            ' rows of its own.
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [M_COMMITMENTS] WHERE [DOCTYPE]='INV' AND [DOCNUM]=@P1", invoice.Value(Doc.ciDocNum)))
            ' Without the invoice the whole order is committed again.
            invoice = documents.Document(CInt(invoice.Value(Doc.ciId)))
            ' Deleting the invoice gives back its 40, so the commitment returns to 150.
            invoice.MarkDeleted()
            Save(documents, invoice)
            Assert.Equal(150D, CDec(_fixture.Scalar(Db, committed, number, lineId)))

            ' Deleting the order removes its commitments.
            read = documents.Document("SPPO", number)
            read.MarkDeleted()
            Save(documents, read)
            Assert.Equal(0, Count("SELECT COUNT(*) FROM [M_COMMITMENTS] WHERE [DOCTYPE]='SPPO' AND [DOCNUM]=@P1", number))
        End Using
    End Sub

    <Fact>
    Public Sub StatusesCascadeFromTheHeaderToTheLinesAndBack()
        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_PURCH)
            Dim order = NewDocument(documents, "SPPQ")
            AddLine(order, "Chairs", 4D, 20D)
            AddLine(order, "Tables", 1D, 80D)
            Save(documents, order)
            Dim id = CInt(order.Value(Doc.ciId))

            ' A header status that sets the lines.
            Dim read = documents.Document(id)
            ' SPHOLD has SETDETAILS Y, so every line takes the header's status.
            read.SetValue(Doc.ciOpStatus, "SPHOLD")
            Save(documents, read)
            Assert.Equal({"SPHOLD", "SPHOLD", "SPHOLD"}, Statuses(documents.Document(id)))

            ' A line status reaches the header only when every line holds it.
            read = documents.Document(id)
            ' SPPART has SETDOCUMENT A. With one line at SPPART and one at SPHOLD the header stays
            ' SPHOLD; once the second line is SPPART too, the header follows.
            Lines(read).Item(0).SetValue(DetailField.ciOpStatus, "SPPART")
            Save(documents, read)
            Assert.Equal({"SPHOLD", "SPPART", "SPHOLD"}, Statuses(documents.Document(id)))
            read = documents.Document(id)
            Lines(read).Item(1).SetValue(DetailField.ciOpStatus, "SPPART")
            Save(documents, read)
            Assert.Equal({"SPPART", "SPPART", "SPPART"}, Statuses(documents.Document(id)))
            ' The stored header row is checked as well, to show the change reached the table.
            Assert.Equal("SPPART", _fixture.Scalar(Db, "SELECT [POPSTATUS] FROM [MP_DOCUMENT] WHERE [ID]=@P1", id))

            ' A closed order line closes the invoice line it went to.
            Dim invoice = NewDocument(documents, "INV")
            ' The invoice line is linked to the first order line through its source detail ID.
            AddLine(invoice, "Chairs", 4D, 20D).SetValue(DetailField.ciSrcDetailId, Lines(read).Item(0).Value(DetailField.ciId))
            Save(documents, invoice)
            read = documents.Document(id)
            ' SPCLOSE has SETLINKED F, so closing the order line carries forward to the linked
            ' invoice line, and the one-line invoice's header follows.
            Lines(read).Item(0).SetValue(DetailField.ciOpStatus, "SPCLOSE")
            Save(documents, read)
            Assert.Equal({"SPCLOSE", "SPCLOSE"}, Statuses(documents.Document(CInt(invoice.Value(Doc.ciId)))))

            ' A paid invoice line pays the order line it covers, and so the order.
            Dim second = NewDocument(documents, "SPPQ")
            AddLine(second, "Stools", 2D, 10D)
            Save(documents, second)
            invoice = NewDocument(documents, "INV")
            AddLine(invoice, "Stools", 2D, 10D).SetValue(DetailField.ciSrcDetailId, Lines(second).Item(0).Value(DetailField.ciId))
            Save(documents, invoice)
            read = documents.Document(CInt(invoice.Value(Doc.ciId)))
            ' SPPAID has SETLINKED B, so it goes back to the order line the invoice covers, and
            ' the one-line order's header follows.
            Lines(read).Item(0).SetValue(DetailField.ciOpStatus, "SPPAID")
            Save(documents, read)
            Assert.Equal({"SPPAID", "SPPAID"}, Statuses(documents.Document(CInt(second.Value(Doc.ciId)))))

            ' Two lines of two statuses that each go to the header: the last line's wins.
            Dim mixed = NewDocument(documents, "SPPQ")
            AddLine(mixed, "Desks", 1D, 90D)
            AddLine(mixed, "Lamps", 1D, 30D)
            Save(documents, mixed)
            read = documents.Document(CInt(mixed.Value(Doc.ciId)))
            ' Both lines get statuses in one save; the test expects the header to end at SPCLOSE,
            ' the status of the later line.
            Lines(read).Item(0).SetValue(DetailField.ciOpStatus, "SPINV")
            Lines(read).Item(1).SetValue(DetailField.ciOpStatus, "SPCLOSE")
            Save(documents, read)
            Assert.Equal({"SPCLOSE", "SPINV", "SPCLOSE"}, Statuses(documents.Document(CInt(mixed.Value(Doc.ciId)))))

            ' A stored line whose status is no longer defined carries it to no link; the header
            ' takes it as a status with no document setting.
            Dim shelves = NewDocument(documents, "SPPQ")
            AddLine(shelves, "Shelves", 1D, 40D)
            AddLine(shelves, "Hooks", 2D, 5D)
            Save(documents, shelves)
            ' The direct UPDATE gives the Hooks line a status that MP_DOCSTATUS does not hold,
            ' bypassing the object's checks; only the other line is then edited.
            _fixture.Execute(Db, "UPDATE [DP_DETAILS] SET [POPSTATUS]='SPGONE' WHERE [DOC_ID]=@P1 AND [DESCRIPTION]='Hooks'", shelves.Value(Doc.ciId))
            read = documents.Document(CInt(shelves.Value(Doc.ciId)))
            Lines(read).Item(0).SetValue(DetailField.ciDescription, "Long shelves")
            Save(documents, read)
            Assert.Equal({"SPGONE", "SPOPEN", "SPGONE"}, Statuses(documents.Document(CInt(shelves.Value(Doc.ciId)))))

            ' An invoice line paying two order lines, the first already paid in part, uses only
            ' what that line still lacked and pays the second with the rest.
            Dim fixings = NewDocument(documents, "SPPQ")
            AddLine(fixings, "Nuts", 10D, 1D)
            AddLine(fixings, "Bolts", 10D, 1D)
            Save(documents, fixings)
            Dim partInvoice = NewDocument(documents, "INV")
            ' Worked example: 10 nuts were ordered and 4 are invoiced and paid here, leaving 6
            ' unpaid.
            AddLine(partInvoice, "Nuts", 4D, 1D).SetValue(DetailField.ciSrcDetailId, Lines(fixings).Item(0).Value(DetailField.ciId))
            Save(documents, partInvoice)
            read = documents.Document(CInt(partInvoice.Value(Doc.ciId)))
            Lines(read).Item(0).SetValue(DetailField.ciOpStatus, "SPPAID")
            Save(documents, read)
            Dim restInvoice = NewDocument(documents, "INV")
            ' The second invoice line is 16 at 1, which is the 6 nuts still unpaid plus the 10
            ' bolts; its source is the bolts line.
            AddLine(restInvoice, "Nuts and bolts", 16D, 1D).SetValue(DetailField.ciSrcDetailId, Lines(fixings).Item(1).Value(DetailField.ciId))
            Save(documents, restInvoice)
            ' The link to the nuts line is written directly with LINKQTY 6, so one invoice line
            ' covers two order lines.
            _fixture.Execute(Db, "INSERT INTO [DP_DETAILREF] ([REFNOFROM],[REFNOTO],[LINKQTY]) SELECT [A].[REFNO],[B].[REFNO],6 FROM [DP_DETAILS] [A],[DP_DETAILS] [B] WHERE [A].[ID]=@P1 AND [B].[ID]=@P2",
                             Lines(fixings).Item(0).Value(DetailField.ciId), Lines(restInvoice).Item(0).Value(DetailField.ciId))
            read = documents.Document(CInt(restInvoice.Value(Doc.ciId)))
            Lines(read).Item(0).SetValue(DetailField.ciOpStatus, "SPPAID")
            Save(documents, read)
            ' Paying the 16 covers both order lines in full, so the header and both lines become
            ' SPPAID.
            Assert.Equal({"SPPAID", "SPPAID", "SPPAID"}, Statuses(documents.Document(CInt(fixings.Value(Doc.ciId)))))
        End Using
    End Sub

    <Fact>
    Public Sub DetailsForProgressionListTheSuppliersLinesThatMayGoOn()
        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_PURCH)
            Dim order = NewDocument(documents, "SPPG")
            AddLine(order, "Lamps", 2D, 10D)
            AddLine(order, "Bulbs", 6D, 1D, "SPN1")
            Save(documents, order)

            ' SPPG documents start in SPPROG, whose ADVANCE is SPGR, so both lines of this order
            ' are listed for progression to SPGR for Supplier.
            Dim progression = documents.DetailsForProgression("SPPG", "SPGR", Supplier, False)
            Assert.Equal(2, progression.Count)
            Assert.Equal("Lamps", progression.Item(0).Value(DetailField.ciDescription))
            Assert.Equal(2, documents.CountDetailsForProgression("SPPG", "SPGR", Supplier, False))
            ' Passing True or False as the last argument gives the same two lines for this data.
            Assert.Equal(2, documents.CountDetailsForProgression("SPPG", "SPGR", Supplier, True))
            Assert.Equal(2, documents.DetailsForProgression("SPPG", "SPGR", Supplier, True).Count)
            ' A line without a supplier whose stock item the supplier holds goes on too.
            Dim stock = NewDocument(documents, "SPPG", Nothing)
            Dim stockLine = AddLine(stock, "Desk lamp", 1D, 30D)
            ' Stock type SPST and item SPITEM carry ledger SPLG and account SPAC, the same ledger
            ' and account as supplier SPSUP2.
            stockLine.SetValue(DetailField.ciStockType, "SPST")
            stockLine.SetValue(DetailField.ciStockItem, "SPITEM")
            Save(documents, stock)
            ' For SPSUP2 only the stock line counts, because the earlier order's lines are on
            ' Supplier.
            Assert.Equal(1, documents.CountDetailsForProgression("SPPG", "SPGR", "SPSUP2", False))
            Assert.Equal("Desk lamp", documents.DetailsForProgression("SPPG", "SPGR", "SPSUP2", False).Item(0).Value(DetailField.ciDescription))
            ' Another target, another supplier or a blank argument find nothing.
            Assert.Equal(0, documents.CountDetailsForProgression("SPPG", "SPXX", Supplier, False))
            ' An unmatched supplier returns nothing, and so does a blank supplier; a blank does
            ' not act as a wildcard.
            Assert.Equal(0, documents.DetailsForProgression("SPPG", "SPGR", "SPOTHER", False).Count)
            Assert.Equal(0, documents.DetailsForProgression("SPPG", "SPGR", String.Empty, False).Count)
        End Using

        ' Only purchasing has lines to progress.
        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_DIST)
            ' In sales mode both calls return nothing, even with the same arguments that found
            ' lines in purchasing mode.
            Assert.Equal(0, documents.CountDetailsForProgression("SPPG", "SPGR", Supplier, False))
            Assert.Equal(0, documents.DetailsForProgression("SPPG", "SPGR", Supplier, False).Count)
        End Using
    End Sub

    <Fact>
    Public Sub ARecurringInvoiceGetsAStatusTheGroupMayUse()
        ' A sales document, QUOT 601, is inserted directly so the recurring definition can refer
        ' to it by number.
        _fixture.Execute(Db, "INSERT INTO [MS_DOCUMENT] ([DOCTYPE],[DOCNUM],[COMPANYCODE]) VALUES ('QUOT',601,@P1)", LibraryFixture.Company)
        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_DIST)
            ' An empty filter is passed, and AddNew starts a new recurring definition.
            Dim recurring = documents.RecurringDocumentList(String.Empty).AddNew()
            recurring.SetValue(PSFCI_RecurringDocument.FieldIndices.ciName, "SPRECUR")
            recurring.SetValue(PSFCI_RecurringDocument.FieldIndices.ciDocNum, 601)
            recurring.SetValue(PSFCI_RecurringDocument.FieldIndices.ciStartDate, #4/1/2030#)
            ' No status given, and none that invoices start in.
            Assert.Equal(StatusUpdateResult.FatalError, documents.UpdateData(recurring))
            Assert.Contains(1406, ErrorNumbers(documents))

            ' A status the group may not use gives way to the one invoices start in.
            recurring.SetValue(PSFCI_RecurringDocument.FieldIndices.ciTargetStatus, "SPHOLD")
            ' The SINV user row gives invoices SPOPEN as their first status, and the status row
            ' lets the group use it; the requested SPHOLD has no such row for SINV.
            _fixture.Execute(Db, "INSERT INTO [MP_DOCUSER] ([SQSUSERGROUP],[DOCTYPE],[ALLOWCREATE],[INITIALSTATUS]) VALUES (@P1,'SINV','Y','SPOPEN')", LibraryFixture.Group)
            _fixture.Execute(Db, "INSERT INTO [DP_DOCUSERSTATUS] ([DOCTYPE],[POPSTATUS],[SQSUSERGROUP],[ALLOCATE],[VIEWDOC]) VALUES ('SINV','SPOPEN',@P1,'Y','A')", LibraryFixture.Group)
            Save(documents, recurring)
            ' The stored target status is SPOPEN, not the SPHOLD that was set on the item.
            Assert.Equal("SPOPEN", documents.RecurringDocument("SPRECUR").Value(PSFCI_RecurringDocument.FieldIndices.ciTargetStatus))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentEventsAreWrittenForPurchasingDocuments()
        ' Events are counted by type, number, event name and line reference; the header's events
        ' use REFNO 0 and a line's events use its reference.
        Const events As String = "SELECT COUNT(*) FROM [MP_DOCEVENT] WHERE [DOCTYPE]='SPPQ' AND [DOCNUM]=@P1 AND [EVENT]=@P2 AND [REFNO]=@P3"
        Using documents = NewDocuments(MELRETIXNetSystem.AppModes.APPMODE_PURCH)
            Dim order = NewDocument(documents, "SPPQ")
            AddLine(order, "Pens", 5D, 1D)
            Save(documents, order)
            Dim number = CInt(order.Value(Doc.ciDocNum))
            ' The line reference is read after the save, which assigns it.
            Dim lineReference = CInt(Lines(order).Item(0).Value(DetailField.ciRefNo))
            Assert.Equal(1, Count(events, number, "ADD", 0))
            Assert.Equal(1, Count(events, number, "ADD", lineReference))

            Dim read = documents.Document("SPPQ", number)
            Lines(read).Item(0).SetValue(DetailField.ciDescription, "Blue pens")
            Save(documents, read)
            ' The CHANGE event names the field and records the old and the new description.
            Assert.Equal(1, Count(events & " AND [DATA1]='Description' AND [DATA2]='Pens' AND [DATA3]='Blue pens'", number, "CHANGE", lineReference))

            read = documents.Document("SPPQ", number)
            read.MarkDeleted()
            Save(documents, read)
            ' Deleting the document writes a DELETE event at REFNO 0, and the count shows that the
            ' event row remains after the document is gone.
            Assert.Equal(1, Count(events, number, "DELETE", 0))

            ' An event written directly: upper case, empty values stored as NULL.
            documents.SimplePurchDocEvent("SPPQ", number, "printed", "Emailed", Nothing, "orders@example.com")
            ' The lower-case event name is stored as PRINTED and the Nothing value as NULL, with
            ' REFNO 0 and the session's user.
            Assert.Equal(1, Count("SELECT COUNT(*) FROM [MP_DOCEVENT] WHERE [DOCTYPE]='SPPQ' AND [DOCNUM]=@P1 AND [EVENT]='PRINTED' AND [REFNO]=0 AND [DATA1]='Emailed' AND [DATA2] IS NULL AND [DATA3]='orders@example.com' AND [USERID]=@P2", number, LibraryFixture.User))
            ' The test expects an argument exception for a two-letter type, for a document number
            ' of 0, and for a one-letter event name.
            Assert.Throws(Of MelretixInvalidArgumentException)(Sub() documents.SimplePurchDocEvent("SP", number, "printed", Nothing, Nothing, Nothing))
            Assert.Throws(Of MelretixInvalidArgumentException)(Sub() documents.SimplePurchDocEvent("SPPQ", 0, "printed", Nothing, Nothing, Nothing))
            Assert.Throws(Of MelretixInvalidArgumentException)(Sub() documents.SimplePurchDocEvent("SPPQ", number, "P", Nothing, Nothing, Nothing))
        End Using
    End Sub

End Class
