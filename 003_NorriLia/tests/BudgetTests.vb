''' <summary>
''' Exercises the budget business object against the library database: creating, reading, changing
''' and refusing budgets and budget profiles, checking whether codes are in use, reading the default
''' budget parameter and checking a document's lines against a budget. Each test gets a fresh
''' budgets object bound to the fixture's session through NewBudgets. The AddBudget and AddProfile
''' helpers build unsaved items that the tests then pass to UpdateData. Where a test needs rows the
''' object does not write itself, it inserts them with raw SQL through the fixture and asks the same
''' question again, so the answers before and after can be compared.
''' </summary>
<Collection("Library")>
Public Class BudgetTests

    ''' <summary>
    ''' Shared by every test class in the "Library" collection, so rows written here stay visible to
    ''' later tests; the test codes therefore use their own BT and BTP prefixes.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' Each test builds its own object on the fixture's session and disposes it through Using, so
    ''' no state in the object carries from one test to the next.
    ''' </summary>
    Private Function NewBudgets() As IPSFBO_Budgets
        Dim budgets As IPSFBO_Budgets = New PSFBO_Budgets()
        budgets.SetSession(_fixture.Session)
        Return budgets
    End Function



    Private Function AddBudget(budgets As IPSFBO_Budgets, code As String, access As Integer) As IPSFNetDataItem
        ' The "1=0" filter matches no row, so the list starts empty and holds only the item added
        ' here; nothing is saved until the caller passes the item to UpdateData.
        Dim budget = budgets.BudgetList("1=0", String.Empty, SecurityAccessFilter.ShowAll).AddNew()
        budget.SetValue(PSFCI_Budget.FieldIndices.ciCode, code)
        budget.SetValue(PSFCI_Budget.FieldIndices.ciTitle, "Budget " & code)
        budget.SetValue(PSFCI_Budget.FieldIndices.ciAccess, access)
        Return budget
    End Function

    Private Function AddProfile(budgets As IPSFBO_Budgets, code As String) As IPSFNetDataItem
        Dim profile = budgets.ProfileList("1=0", String.Empty, SecurityAccessFilter.ShowAll).AddNew()
        profile.SetValue(PSFCI_BudgetProfile.FieldIndices.ciProfile, code)
        profile.SetValue(PSFCI_BudgetProfile.FieldIndices.ciTitle, "Profile " & code)
        Return profile
    End Function

    <Fact>
    Public Sub CreateReadAndChangeABudget()
        Using budgets = NewBudgets()
            Dim added = AddBudget(budgets, "BT-ONE", 3)
            ' Saving must also fill in the new row's identifier, which the next line expects to be
            ' positive.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, budgets.UpdateData(added))
            Assert.True(CInt(added.Value(PSFCI_Budget.FieldIndices.ciId)) > 0)

            Dim read = budgets.Budget("BT-ONE")
            Assert.Equal("Budget BT-ONE", read.Value(PSFCI_Budget.FieldIndices.ciTitle))
            Assert.Equal(3, read.Value(PSFCI_Budget.FieldIndices.ciAccess))
            ' The transactional flag is never set on the new budget, so the test expects it to
            ' default to True.
            Assert.Equal(True, read.Value(PSFCI_Budget.FieldIndices.ciTransactional))
            Assert.True(budgets.BudgetExists("BT-ONE"))
            Assert.False(budgets.BudgetExists("BT-NONE"))
            ' An empty filter lists every budget visible to the session, and BT-ONE must be among
            ' them.
            Assert.Contains("BT-ONE", Values(budgets.BudgetList(String.Empty, String.Empty, SecurityAccessFilter.ShowAll), PSFCI_Budget.FieldIndices.ciCode))

            read.SetValue(PSFCI_Budget.FieldIndices.ciTitle, "Renamed")
            read.SetValue(PSFCI_Budget.FieldIndices.ciTransactional, False)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, budgets.UpdateData(read))
            Dim reread = budgets.Budget("BT-ONE")
            Assert.Equal("Renamed", reread.Value(PSFCI_Budget.FieldIndices.ciTitle))
            Assert.Equal(False, reread.Value(PSFCI_Budget.FieldIndices.ciTransactional))

            ' A list that holds the unchanged BT-ONE and a new budget saves the new one.
            Dim list = budgets.BudgetList("[BUDGETCODE]='BT-ONE'", String.Empty, SecurityAccessFilter.ShowAll)
            Dim listed = list.AddNew()
            listed.SetValue(PSFCI_Budget.FieldIndices.ciCode, "BT-LIST")
            listed.SetValue(PSFCI_Budget.FieldIndices.ciTitle, "Listed")
            ' The whole list is passed to UpdateData rather than the single new item.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, budgets.UpdateData(list))
            Assert.True(budgets.BudgetExists("BT-LIST"))
        End Using
    End Sub

    <Fact>
    Public Sub ABudgetCodeIsCheckedForUse()
        Using budgets = NewBudgets()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, budgets.UpdateData(AddBudget(budgets, "BT-USE", 0)))
            ' The test expects the three answers in order: an unknown code gives DoesNotExist, a
            ' saved budget with no figures gives PossiblyInUse, and once a figure row in
            ' M_NPBUDGET names the code it gives DefinitelyInUse.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, budgets.CheckBudgetCode("BT-NOUSE"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.PossiblyInUse, budgets.CheckBudgetCode("BT-USE"))
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_NPBUDGET] ([BUDGETCODE],[COMPANYCODE],[NOMINAL],[YEARCODE],[PERIOD],[BALANCE]) VALUES ('BT-USE',@P1,'BTN-USE','2040','01',10)", LibraryFixture.Company)
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, budgets.CheckBudgetCode("BT-USE"))
        End Using
    End Sub

    <Fact>
    Public Sub ABudgetIsRefusedWhenItsCodeIsTakenOrItsDataIsWrong()
        Using budgets = NewBudgets()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, budgets.UpdateData(AddBudget(budgets, "BT-TWICE", 0)))
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, budgets.UpdateData(AddBudget(budgets, "BT-TWICE", 0)))
            ' Exact equality here, and again for 1039 later after 3012 has been seen, means the
            ' test expects each call to report only its own error numbers.
            Assert.Equal({1612}, ErrorNumbers(budgets))

            Dim unnamed = AddBudget(budgets, String.Empty, 0)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, budgets.UpdateData(unnamed))
            ' Contains rather than Equal: an empty code may raise more than one error, and only
            ' 3012 is required.
            Assert.Contains(3012, ErrorNumbers(budgets))

            Dim restricted = budgets.Budget("BT-TWICE")
            ' Setting 10 must read back as 9, so the test expects the access value to be held at
            ' 9.
            restricted.SetValue(PSFCI_Budget.FieldIndices.ciAccess, 10)
            Assert.Equal(9, restricted.Value(PSFCI_Budget.FieldIndices.ciAccess))

            Dim toDelete = budgets.Budget("BT-TWICE")
            toDelete.MarkDeleted()
            ' Deleting the budget is refused with error 1039, and the row must still exist
            ' afterwards.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, budgets.UpdateData(toDelete))
            Assert.Equal({1039}, ErrorNumbers(budgets))
            Assert.True(budgets.BudgetExists("BT-TWICE"))
        End Using
    End Sub

    <Fact>
    Public Sub CreateReadChangeAndCheckABudgetProfile()
        Using budgets = NewBudgets()
            Dim added = AddProfile(budgets, "BTP-ONE")
            ' A new profile already carries entry mode "W" before it is saved.
            Assert.Equal("W", added.Value(PSFCI_BudgetProfile.FieldIndices.ciEntryMode))
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, budgets.UpdateData(added))

            Dim read = budgets.Profile("BTP-ONE")
            Assert.Equal("Profile BTP-ONE", read.Value(PSFCI_BudgetProfile.FieldIndices.ciTitle))
            Assert.Contains("BTP-ONE", Values(budgets.ProfileList(String.Empty, String.Empty, SecurityAccessFilter.ShowAll), PSFCI_BudgetProfile.FieldIndices.ciProfile))

            read.SetValue(PSFCI_BudgetProfile.FieldIndices.ciEntryMode, "P")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, budgets.UpdateData(read))
            Assert.Equal("P", budgets.Profile("BTP-ONE").Value(PSFCI_BudgetProfile.FieldIndices.ciEntryMode))

            ' Unlike a budget, a saved profile that nothing refers to is NotInUse rather than
            ' PossiblyInUse; a nominal row naming the profile then makes it DefinitelyInUse.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.NotInUse, budgets.CheckProfile("BTP-ONE"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, budgets.CheckProfile("BTP-NONE"))
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[PROFILE]) VALUES ('BTN-PROF',@P1,'BTP-ONE')", LibraryFixture.Company)
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, budgets.CheckProfile("BTP-ONE"))
        End Using
    End Sub

    <Fact>
    Public Sub ABudgetProfileIsRefusedWhenItsNameIsTakenOrItsDataIsWrong()
        Using budgets = NewBudgets()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, budgets.UpdateData(AddProfile(budgets, "BTP-TWICE")))
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, budgets.UpdateData(AddProfile(budgets, "BTP-TWICE")))
            Assert.Equal({1633}, ErrorNumbers(budgets))

            Dim wrongMode = AddProfile(budgets, "BTP-MODE")
            wrongMode.SetValue(PSFCI_BudgetProfile.FieldIndices.ciEntryMode, "X")
            ' A bad entry mode gives RecoverableError, not the FatalError returned for a duplicate
            ' or empty name.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, budgets.UpdateData(wrongMode))
            Assert.Equal({3008}, ErrorNumbers(budgets))

            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, budgets.UpdateData(AddProfile(budgets, String.Empty)))
            Assert.Contains(3009, ErrorNumbers(budgets))

            Dim toDelete = budgets.Profile("BTP-TWICE")
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, budgets.UpdateData(toDelete))
            Assert.Equal({1039}, ErrorNumbers(budgets))
            ' The refused delete leaves the profile in place, so it is still found and still
            ' NotInUse rather than DoesNotExist.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.NotInUse, budgets.CheckProfile("BTP-TWICE"))
        End Using
    End Sub

    <Fact>
    Public Sub TheDefaultBudgetIsAParameter()
        ' Removing any earlier row for this key first leaves exactly one parameter row, whatever
        ' earlier runs wrote.
        _fixture.Execute(LibraryFixture.Database, "DELETE FROM [M_PARAMSTRINGS] WHERE [PARAMKEY]=@P1", CInt(PSFBO_Params_Base.MELRETIXStringParams.PK_DEFAULT_BUDGET))
        _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_PARAMSTRINGS] ([PARAMKEY],[PARAMSTRING]) VALUES (@P1,'BT-DEF')", CInt(PSFBO_Params_Base.MELRETIXStringParams.PK_DEFAULT_BUDGET))
        ' The object is created only after the row is written, so the result does not depend on
        ' when DefaultBudget reads the parameter.
        Using budgets = NewBudgets()
            Assert.Equal("BT-DEF", budgets.DefaultBudget)
        End Using
    End Sub

    ''' <summary>
    ''' Budget BTC: 1000 for nominal BTN-1 in 2041/01, threshold 80 % (document type BTCD, status
    ''' CHECK warns, ENFORCE fails). Already spent: 300 posted and 200 committed by another
    ''' document, so a document line of 100 is within the budget, 400 is over the threshold and
    ''' 600 is over the budget; BTN-2 has no budget.
    ''' </summary>
    Private Sub AddBudgetCheckData()
        ' The fixture's database outlives one test, so the data is inserted only once; the
        ' presence of the BTC budget row stands for all six inserts.
        If CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [M_NPBUDGET] WHERE [BUDGETCODE]='BTC'")) > 0 Then Return
        Dim db = LibraryFixture.Database
        Dim company = LibraryFixture.Company
        ' The two status rows differ only in the status name and the BUDGET column ('C' or 'E');
        ' that difference alone turns the same overspend into a warning or an error.
        _fixture.Execute(db, "INSERT INTO [DP_DOCUSERSTATUS] ([DOCTYPE],[POPSTATUS],[SQSUSERGROUP],[BUDGET],[AMOUNT],[THRESHOLD],[YTD_BUDGET]) VALUES ('BTCD','CHECK',@P1,'C',0,80,'N')", LibraryFixture.Group)
        _fixture.Execute(db, "INSERT INTO [DP_DOCUSERSTATUS] ([DOCTYPE],[POPSTATUS],[SQSUSERGROUP],[BUDGET],[AMOUNT],[THRESHOLD],[YTD_BUDGET]) VALUES ('BTCD','ENFORCE',@P1,'E',0,80,'N')", LibraryFixture.Group)
        _fixture.Execute(db, "INSERT INTO [M_NPBUDGET] ([BUDGETCODE],[COMPANYCODE],[NOMINAL],[YEARCODE],[PERIOD],[BALANCE]) VALUES ('BTC',@P1,'BTN-1','2041','01',1000)", company)
        _fixture.Execute(db, "INSERT INTO [D_DETAILS] ([COMPANYCODE],[NOMINAL],[LEDGER],[YEARCODE],[PERIOD],[VALUE],[TRANSACTIONTYPE]) VALUES (@P1,'BTN-1','NL','2041','01',300,0)", company)
        _fixture.Execute(db, "INSERT INTO [M_COMMITMENTS] ([DOCTYPE],[DOCNUM],[REFNO],[NOMINAL],[COMMITVAL],[COMPANYCODE]) VALUES ('BTCD',7,1,'BTN-1',200,@P1)", company)
        _fixture.Execute(db, "INSERT INTO [DP_DETAILS] ([DOCTYPE],[DOCNUM],[REFNO],[COMPANYCODE],[BUDGETCODE]) VALUES ('BTCD',7,1,@P1,'BTC')", company)
    End Sub

    ''' <summary>
    ''' A document of type BTCD, number 8, in 2041/01, with one line on the nominal, built in
    ''' memory as the documents code builds one.
    ''' </summary>
    Private Function NewDocument(status As String, nominal As String, amount As Decimal) As IPSFNetDataItem
        ' The document is built only in memory and handed straight to CheckDocument; it is never
        ' saved.
        Dim documents As IPSFNetDataList = New PSFCL_Documents()
        documents.Session = _fixture.Session
        documents.Key = MELRETIXDataListBase.EMPTY_DATALIST
        Dim document = documents.AddNew()
        document.SetValue(PSFCI_Document.FieldIndices.ciDocType, "BTCD")
        ' Number 8 keeps this document apart from document 7, whose 200 is already committed.
        document.SetValue(PSFCI_Document.FieldIndices.ciDocNum, 8)
        document.SetValue(PSFCI_Document.FieldIndices.ciOpStatus, status)
        document.SetValue(PSFCI_Document.FieldIndices.ciDocYear, "2041")
        document.SetValue(PSFCI_Document.FieldIndices.ciDocPeriod, "01")
        Dim detail = document.AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew()
        detail.SetValue(PSFCI_DocumentDetail.FieldIndices.ciNominal, nominal)
        detail.SetValue(PSFCI_DocumentDetail.FieldIndices.ciLedger, "NL")
        detail.SetValue(PSFCI_DocumentDetail.FieldIndices.ciBudgetCode, "BTC")
        ' Ledger NL and period 2041/01 match the posted row in D_DETAILS, so the 300 posted there
        ' counts against this line.
        detail.SetValue(PSFCI_DocumentDetail.FieldIndices.ciTotalCost, amount)
        Return document
    End Function

    <Fact>
    Public Sub ADocumentIsCheckedAgainstItsBudget()
        AddBudgetCheckData()
        Using budgets = NewBudgets()
            ' 300 posted plus 200 committed is 500; adding 100 gives 600, below the 80% threshold
            ' of 800, so there is no error at all.
            Assert.Equal(PSFBO_Budgets_Base.BUDSTATUS.BC_OK, budgets.CheckDocument(NewDocument("CHECK", "BTN-1", 100D)))
            Assert.Empty(ErrorNumbers(budgets))

            ' 500 plus 400 is 900: above the threshold of 800 but within the budget of 1000, so
            ' error 3005 is raised as a warning.
            Assert.Equal(PSFBO_Budgets_Base.BUDSTATUS.BC_WARNINGS, budgets.CheckDocument(NewDocument("CHECK", "BTN-1", 400D)))
            Assert.Equal({3005}, ErrorNumbers(budgets))

            ' 500 plus 600 is 1100, over the budget of 1000; under CHECK error 3004 is only a
            ' warning, while the next call with ENFORCE gives the same 3004 as an error.
            Assert.Equal(PSFBO_Budgets_Base.BUDSTATUS.BC_WARNINGS, budgets.CheckDocument(NewDocument("CHECK", "BTN-1", 600D)))
            Assert.Equal({3004}, ErrorNumbers(budgets))
            Assert.Equal(PSFBO_Budgets_Base.BUDSTATUS.BC_ERRORS, budgets.CheckDocument(NewDocument("ENFORCE", "BTN-1", 600D)))
            Assert.Equal({3004}, ErrorNumbers(budgets))

            ' BTN-2 has no budget figures, so even 5000 under ENFORCE passes with no errors.
            Assert.Equal(PSFBO_Budgets_Base.BUDSTATUS.BC_OK, budgets.CheckDocument(NewDocument("ENFORCE", "BTN-2", 5000D)))
            Assert.Empty(ErrorNumbers(budgets))
        End Using
    End Sub

End Class
