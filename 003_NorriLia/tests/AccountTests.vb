''' <summary>
''' Exercises the accounts business object for both ledger accounts and bank accounts against the
''' database of the shared "Library" collection fixture. Each test seeds its own ledgers, nominals,
''' keys or userfields, through the ledger object or with SQL run by the fixture. It then builds
''' items on an IPSFBO_Accounts tied to the fixture's session and saves them with UpdateData.
''' Results are checked through the object's read and check methods and also by querying tables
''' directly. Top-level ledgers, accounts and bank accounts are made by calling AddNew on a list
''' fetched with the filter 1=0. Each test uses its own AT-prefixed codes so rows from one test
''' cannot clash with another's in the shared database.
''' </summary>
<Collection("Library")>
Public Class AccountTests

    ''' <summary>
    ''' Given by xUnit through the constructor and shared by every test in the collection. It
    ''' supplies the session, the database and company names, and the Execute and Scalar helpers
    ''' used throughout.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' Every call gives a new object with SetSession already applied. Each test wraps it in Using
    ''' so it is disposed at the end.
    ''' </summary>
    Private Function NewAccounts() As IPSFBO_Accounts
        Dim accounts As IPSFBO_Accounts = New PSFBO_Accounts()
        accounts.SetSession(_fixture.Session)
        Return accounts
    End Function


    ''' <summary>
    ''' A ledger made through the library, with one userfield definition when a userfield is named.
    ''' </summary>
    Private Function AddLedger(code As String, type As String, Optional userfield As String = Nothing) As Integer
        ' The ledger object lives only inside this helper. Using disposes it after the save, and
        ' only the new ledger's id leaves the method.
        Using ledgers As IPSFBO_Ledgers = New PSFBO_Ledgers()
            ledgers.SetSession(_fixture.Session)
            ' The filter 1=0 matches no row, so the list loads no existing ledgers and AddNew
            ' simply gives a fresh unsaved item.
            Dim ledger = ledgers.LedgerList("1=0").AddNew()
            ledger.SetValue(PSFCI_Ledger.FieldIndices.ciLedger, code)
            ledger.SetValue(PSFCI_Ledger.FieldIndices.ciType, type)
            If userfield IsNot Nothing Then
                ' The userfield row is written with SQL before the definition because the
                ' definition needs its ID. The ID is found again by title on the next line, which
                ' is why each test passes a title of its own.
                _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_USERFIELDS] ([TITLE],[DATA_TYPE],[DESCRIPTION]) VALUES (@P1,1,'Alternative code')", userfield)
                Dim definition = ledger.AssocList(DataTypes.PSFDT_LEDGERUFDEFN).AddNew()
                definition.SetValue(PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldId, _fixture.Scalar(LibraryFixture.Database, "SELECT [ID] FROM [M_USERFIELDS] WHERE [TITLE]=@P1", userfield))
                ' This is the ledger's only definition. Because of it, each new account in this
                ' ledger arrives with exactly one userfield item, which the first test checks with
                ' its Count assertion.
                definition.SetValue(PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldPos, 1)
            End If
            ' Asserting OK here makes a failed setup stop the test at the point of setup, instead
            ' of surfacing later as an unrelated failure.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, ledgers.UpdateData(ledger))
            ' ciId is read after the save, when it holds the id given by UpdateData. Tests that
            ' address a ledger by id rather than by code use this return value.
            Return CInt(ledger.Value(PSFCI_Ledger.FieldIndices.ciId))
        End Using
    End Function

    Private Shared Function NewAccount(accounts As IPSFBO_Accounts, ledger As String, code As String) As IPSFNetDataItem
        ' Uses the filter 1=0 with ShowAll, so the list starts empty and AddNew gives an unsaved
        ' account. Callers either save it through AddAccount or pass it to UpdateData expecting a
        ' refusal.
        Dim account = accounts.AccountList("1=0", String.Empty, SecurityAccessFilter.ShowAll).AddNew()
        account.SetValue(PSFCI_Account.FieldIndices.ciLedger, ledger)
        account.SetValue(PSFCI_Account.FieldIndices.ciAccount, code)
        account.SetValue(PSFCI_Account.FieldIndices.ciTitle, "Account " & code)
        Return account
    End Function

    ''' <summary>
    ''' Saves the account and asserts OK, for tests that only need the account to exist.
    ''' </summary>
    Private Function AddAccount(accounts As IPSFBO_Accounts, ledger As String, code As String) As IPSFNetDataItem
        Dim account = NewAccount(accounts, ledger, code)
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(account))
        Return account
    End Function

    <Fact>
    Public Sub CreateChangeAndDeleteAnAccountWithTermsIndicesUserfieldsAndComment()
        Dim db = LibraryFixture.Database
        ' The nominal ATN1 and the key ATREGION are inserted directly so that the terms and the
        ' index value below can refer to them by code.
        AddLedger("AT1", "S", "ATUF1")
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS]) VALUES ('ATN1',@P1,'Discounts',0,'Y','N','O')", LibraryFixture.Company)
        _fixture.Execute(db, "INSERT INTO [M_KEYS] ([KEYNAME],[TITLE],[KEYLEDGER]) VALUES ('ATREGION','Region','L')")
        Using accounts = NewAccounts()
            Dim account = NewAccount(accounts, "AT1", "ACC1")
            account.SetValue(PSFCI_Account.FieldIndices.ciAddress1, "1 High Street")
            ' The comment is a single associated item (AssocItem), while terms, indices and
            ' userfields are lists (AssocList).
            account.AssocItem(DataTypes.PSFDT_COMMENT).SetValue(PSFCI_Comment.FieldIndices.ciCommText, "Account comment")
            Dim terms = account.AssocList(DataTypes.PSFDT_ACCTTERMS).AddNew()
            terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciTerms, "O")
            terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciTitle, "Net 14 days")
            terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciTermType, "N")
            terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciTermDays, 14)
            terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciWriteoffType, "P")
            terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciDiscountNominal, "ATN1")
            Dim index = account.AssocList(DataTypes.PSFDT_ACCTINDEX).AddNew()
            index.SetValue(PSFCI_AccountIndex.FieldIndices.ciName, "ATREGION")
            index.SetValue(PSFCI_AccountIndex.FieldIndices.ciValue, "NORTH")
            ' The list already holds one item without any AddNew, because ledger AT1 has one
            ' userfield definition. The value is therefore set on that existing item.
            Dim userfields = account.AssocList(DataTypes.PSFDT_ACCTUF)
            Assert.Equal(1, userfields.Count)
            userfields.Item(0).SetValue(PSFCI_AccountUFValue.FieldIndices.ciValue, "ALT-1")
            ' A single save writes the account together with its comment, terms, index value and
            ' userfield value.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(account))
            Dim accountId = CInt(account.Value(PSFCI_Account.FieldIndices.ciId))

            ' The account is read back fresh by ledger and code. Matching the saved id shows the
            ' same row was found.
            Dim read = accounts.Account("AT1", "ACC1")
            Assert.Equal(accountId, read.Value(PSFCI_Account.FieldIndices.ciId))
            Assert.Equal("Account ACC1", read.Value(PSFCI_Account.FieldIndices.ciTitle))
            Assert.Equal("1 High Street", read.Value(PSFCI_Account.FieldIndices.ciAddress1))
            Assert.Equal("Account comment", read.AssocItem(DataTypes.PSFDT_COMMENT).Value(PSFCI_Comment.FieldIndices.ciCommText))
            Assert.Equal(14, read.AssocList(DataTypes.PSFDT_ACCTTERMS).Item(0).Value(PSFCI_AccountTerm.FieldIndices.ciTermDays))
            Assert.Equal("Net 14 days", read.AssocList(DataTypes.PSFDT_ACCTTERMS).Item(0).Value(PSFCI_AccountTerm.FieldIndices.ciTitle))
            Assert.Equal("NORTH", read.AssocList(DataTypes.PSFDT_ACCTINDEX).Item(0).Value(PSFCI_AccountIndex.FieldIndices.ciValue))
            Assert.Equal("ALT-1", read.AssocList(DataTypes.PSFDT_ACCTUF).Item(0).Value(PSFCI_AccountUFValue.FieldIndices.ciValue))

            ' Change the title, the address, the terms, the index value and the userfield value.
            read.SetValue(PSFCI_Account.FieldIndices.ciTitle, "Customer one")
            read.SetValue(PSFCI_Account.FieldIndices.ciAddress1, "2 Low Road")
            ' The terms, index and userfield changes are made on the read item and saved with the
            ' title and address in one UpdateData call.
            read.AssocList(DataTypes.PSFDT_ACCTTERMS).Item(0).SetValue(PSFCI_AccountTerm.FieldIndices.ciTermDays, 28)
            read.AssocList(DataTypes.PSFDT_ACCTINDEX).Item(0).SetValue(PSFCI_AccountIndex.FieldIndices.ciValue, "SOUTH")
            read.AssocList(DataTypes.PSFDT_ACCTUF).Item(0).SetValue(PSFCI_AccountUFValue.FieldIndices.ciValue, "ALT-2")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(read))
            ' A second read, this time by id, confirms the changes reached the database and were
            ' not just kept on the item in memory.
            Dim changed = accounts.Account(accountId)
            Assert.Equal("Customer one", changed.Value(PSFCI_Account.FieldIndices.ciTitle))
            Assert.Equal("2 Low Road", changed.Value(PSFCI_Account.FieldIndices.ciAddress1))
            Assert.Equal(28, changed.AssocList(DataTypes.PSFDT_ACCTTERMS).Item(0).Value(PSFCI_AccountTerm.FieldIndices.ciTermDays))
            Assert.Equal("SOUTH", changed.AssocList(DataTypes.PSFDT_ACCTINDEX).Item(0).Value(PSFCI_AccountIndex.FieldIndices.ciValue))
            ' Looks the userfield up by its title, ATUF1, rather than through the item list.
            Assert.Equal("ALT-2", accounts.UserFieldValue("AT1", "ACC1", "ATUF1"))
            ' Adding and changing an account each count up its ledger's CHANGEREF.
            Assert.Equal(2, CInt(_fixture.Scalar(db, "SELECT [CHANGEREF] FROM [M_LEDGER] WHERE [LEDGER]='AT1'")))

            ' Deleting the account takes its terms, index values, userfield values and comment.
            Dim toDelete = accounts.Account("AT1", "ACC1")
            ' MarkDeleted followed by UpdateData is how a delete is written.
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(toDelete))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, accounts.CheckAccount("AT1", "ACC1"))
            ' ACC1 was the only account in ledger AT1, so each of these tables should have no rows
            ' left for that ledger.
            For Each table In {"D_NAMETERMS", "D_ACCTKEYS", "M_NAMEACCOUNT"}
                Assert.Equal(0, _fixture.Scalar(db, "SELECT COUNT(*) FROM [" & table & "] WHERE [LEDGER]='AT1'"))
            Next
            ' Checked by the account id kept from before the delete, since the deleted item can no
            ' longer be read.
            Assert.Equal(0, _fixture.Scalar(db, "SELECT COUNT(*) FROM [D_ACCOUNTUSERFIELDS] WHERE [ACCOUNT_ID]=@P1", accountId))
            Assert.Equal(0, _fixture.Scalar(db, "SELECT COUNT(*) FROM [M_COMMENTS] WHERE [COMMTEXT]='Account comment'"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadAccountsByIdCodeAndAlternativeCodeListsTitlesAndTaxAccounts()
        Dim db = LibraryFixture.Database
        AddLedger("AT2", "S", "ATUF2")
        ' Ledger type T with no userfield holds the tax account used at the end of this test.
        AddLedger("AT2T", "T")
        ' Each nominal names its ledger in the LEDGER column; NominalAccount and TaxAccountCode
        ' below resolve accounts through this link.
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[LEDGER]) VALUES ('ATN2',@P1,'Debtors',0,'Y','AT2'),('ATN2T',@P1,'Tax',0,'Y','AT2T')", LibraryFixture.Company)
        Using accounts = NewAccounts()
            Dim first = NewAccount(accounts, "AT2", "ACC21")
            ' OLD-21 becomes the alternative code that the three-argument Account call finds
            ' later.
            first.AssocList(DataTypes.PSFDT_ACCTUF).Item(0).SetValue(PSFCI_AccountUFValue.FieldIndices.ciValue, "OLD-21")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(first))
            Dim closed = NewAccount(accounts, "AT2", "ACC22")
            ' Setting ciInputAllowed to N makes ACC22 the account left out of the PostOnly list.
            closed.SetValue(PSFCI_Account.FieldIndices.ciInputAllowed, "N")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(closed))
            Dim firstId = CInt(first.Value(PSFCI_Account.FieldIndices.ciId))

            Assert.Equal("ACC21", accounts.Account(firstId).Value(PSFCI_Account.FieldIndices.ciAccount))
            ' The second argument is a userfield value and the third is the userfield title, so
            ' this finds ACC21 through OLD-21.
            Assert.Equal(firstId, accounts.Account("AT2", "OLD-21", "ATUF2").Value(PSFCI_Account.FieldIndices.ciId))
            Assert.Equal(firstId, accounts.AccountId("AT2", "ACC21"))
            ' An unknown code gives Integer.MinValue rather than an exception.
            Assert.Equal(Integer.MinValue, accounts.AccountId("AT2", "NOPE"))
            Assert.Equal("Account ACC21", accounts.AccountTitle("AT2", "ACC21"))
            ' An unknown code gives an empty title rather than Nothing.
            Assert.Equal(String.Empty, accounts.AccountTitle("AT2", "NOPE"))
            Assert.Equal(firstId, accounts.NominalAccount("ATN2", "ACC21").Value(PSFCI_Account.FieldIndices.ciId))

            Dim codes As New List(Of String)
            ' Sorted with DESC on the account code, so ACC22 comes before ACC21.
            For Each item As IPSFNetDataItem In accounts.AccountList("[M_ACCOUNT].[LEDGER]='AT2'", "[M_ACCOUNT].[ACCOUNT] DESC", SecurityAccessFilter.ShowAll)
                codes.Add(CStr(item.Value(PSFCI_Account.FieldIndices.ciAccount)))
            Next
            Assert.Equal({"ACC22", "ACC21"}, codes)
            ' Accounts closed for input are not listed for posting.
            codes.Clear()
            ' PostOnly drops ACC22, whose ciInputAllowed is N, and leaves only ACC21.
            For Each item As IPSFNetDataItem In accounts.AccountList("[M_ACCOUNT].[LEDGER]='AT2'", String.Empty, SecurityAccessFilter.PostOnly)
                codes.Add(CStr(item.Value(PSFCI_Account.FieldIndices.ciAccount)))
            Next
            Assert.Equal({"ACC21"}, codes)

            ' The tax account of a nominal is the automatic one of its ledger that is still open at the date.
            Dim tax = NewAccount(accounts, "AT2T", "VAT1")
            ' Start and end dates cover all of 2030; the lookups below fall inside and just
            ' outside that span.
            tax.SetValue(PSFCI_Account.FieldIndices.ciStartDate, #1/1/2030#)
            tax.SetValue(PSFCI_Account.FieldIndices.ciEndDate, #12/31/2030#)
            tax.SetValue(PSFCI_Account.FieldIndices.ciAutomatic, "Y")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(tax))
            Dim ledger As String = Nothing
            ' ledger is passed by reference and comes back holding the tax account's ledger, AT2T.
            Assert.Equal("VAT1", accounts.TaxAccountCode("ATN2T", #6/1/2030#, ledger))
            Assert.Equal("AT2T", ledger)
            Assert.Equal("VAT1", accounts.TaxAccount("ATN2T", #6/1/2030#).Value(PSFCI_Account.FieldIndices.ciAccount))
            ' 1/1/2031 is one day after the end date of 12/31/2030. The code form of the lookup
            ' gives an empty string, and the item form gives Nothing.
            Assert.Equal(String.Empty, accounts.TaxAccountCode("ATN2T", #1/1/2031#, ledger))
            Assert.Null(accounts.TaxAccount("ATN2T", #1/1/2031#))
        End Using
    End Sub

    <Fact>
    Public Sub AccountChecks()
        Dim db = LibraryFixture.Database
        Dim ledgerId = AddLedger("AT3", "S", "ATUF3")
        ' Sets the ledger's VALIDATION column to the pattern ^C[0-9]+$. The code checks below are
        ' matched against it.
        _fixture.Execute(db, "UPDATE [M_LEDGER] SET [VALIDATION]='^C[0-9]+$' WHERE [LEDGER]='AT3'")
        Using accounts = NewAccounts()
            Dim account = NewAccount(accounts, "AT3", "C31")
            account.AssocList(DataTypes.PSFDT_ACCTUF).Item(0).SetValue(PSFCI_AccountUFValue.FieldIndices.ciValue, "UF-31")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(account))
            Dim closed = NewAccount(accounts, "AT3", "C32")
            closed.SetValue(PSFCI_Account.FieldIndices.ciInputAllowed, "N")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(closed))
            Dim accountId = CInt(account.Value(PSFCI_Account.FieldIndices.ciId))

            ' All three overloads (ledger and code, id, ledger id and code) report a saved account
            ' with no other rows as PossiblyInUse.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.PossiblyInUse, accounts.CheckAccount("AT3", "C31"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.PossiblyInUse, accounts.CheckAccount(accountId))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.PossiblyInUse, accounts.CheckAccount(ledgerId, "C31"))
            ' C39 is never saved.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, accounts.CheckAccount("AT3", "C39"))

            Assert.True(accounts.CanPostToAccount("AT3", "C31"))
            ' C32 exists but has ciInputAllowed set to N, so nothing can be posted to it.
            Assert.False(accounts.CanPostToAccount("AT3", "C32"))
            Assert.False(accounts.CanPostToAccount("AT3", "C39"))

            ' C33 matches ^C[0-9]+$, D33 fails on its first letter, and in C 33 the space is not a
            ' digit.
            Assert.True(accounts.IsAccountCodeValid("AT3", "C33"))
            Assert.False(accounts.IsAccountCodeValid("AT3", "D33"))
            Assert.False(accounts.IsAccountCodeValid("AT3", "C 33"))

            ' A code is unique while no ledger holds it yet.
            Assert.True(accounts.IsAccountUnique("C39"))
            ' C31 is already held by ledger AT3.
            Assert.False(accounts.IsAccountUnique("C31"))

            Assert.True(accounts.CanModifyAccountsInLedger("AT3", False))
            ' An empty ledger code gives False.
            Assert.False(accounts.CanModifyAccountsInLedger(String.Empty, True))

            Assert.Equal("UF-31", accounts.UserFieldValue("AT3", "C31", "ATUF3"))
            ' C32 was saved without a userfield value, so the lookup gives String.Empty.
            Assert.Equal(String.Empty, accounts.UserFieldValue("AT3", "C32", "ATUF3"))

            Assert.False(accounts.IsAccountInUse("AT3", "C31"))
            ' A single D_DETAILS row naming C31 is enough to make IsAccountInUse true.
            _fixture.Execute(db, "INSERT INTO [D_DETAILS] ([COMPANYCODE],[LEDGER],[ACCOUNT],[VALUE]) VALUES (@P1,'AT3','C31',10)", LibraryFixture.Company)
            Assert.True(accounts.IsAccountInUse("AT3", "C31"))
            ' When ledger and code are empty, the id alone is used to find the account.
            Assert.True(accounts.IsAccountInUse(String.Empty, String.Empty, accountId))
            Assert.False(accounts.IsAccountInUse("AT3", "C32"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadAccountTurnovers()
        AddLedger("AT4", "S")
        Using accounts = NewAccounts()
            AddAccount(accounts, "AT4", "ACC41")
            ' Two turnover rows are written directly and then read through the account's turnover
            ' list.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [D_NAMETURNOVER] ([LEDGER],[ACCOUNT],[YEARCODE],[TURNOVER],[ACCCURRENCY],[USERVALUE]) VALUES ('AT4','ACC41','2030',100,110,1),('AT4','ACC41','2031',250,275,2)")
            Dim turnovers = accounts.Account("AT4", "ACC41").AssocList(DataTypes.PSFDT_ACCOUNTTURNOVER)
            Assert.Equal(2, turnovers.Count)
            ' Item(1) is the 2031 row, which carries 250 and 275.
            Assert.Equal("2031", turnovers.Item(1).Value(PSFCI_AccountTurnover.FieldIndices.ciYearCode))
            Assert.Equal(250D, CDec(turnovers.Item(1).Value(PSFCI_AccountTurnover.FieldIndices.ciTurnover)))
            Assert.Equal(275D, CDec(turnovers.Item(1).Value(PSFCI_AccountTurnover.FieldIndices.ciAccCurrency)))
        End Using
    End Sub

    <Fact>
    Public Sub AnAccountCodeInUseInvalidOrOutOfRangeOrAnUnknownLedgerIsRefused()
        AddLedger("AT5", "S")
        ' Gives AT5 the range bounds B and D. C51 falls between them, and E53 falls after D.
        _fixture.Execute(LibraryFixture.Database, "UPDATE [M_LEDGER] SET [ACCOUNTRANGE]='V',[FROMACCOUNT]='B',[TOACCOUNT]='D' WHERE [LEDGER]='AT5'")
        Using accounts = NewAccounts()
            AddAccount(accounts, "AT5", "C51")
            ' Saving a second C51 in the same ledger is refused.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(NewAccount(accounts, "AT5", "C51")))
            Assert.Contains(1240, ErrorNumbers(accounts))

            ' A code containing a space is refused.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(NewAccount(accounts, "AT5", "C 52")))
            Assert.Contains(1066, ErrorNumbers(accounts))

            ' An out-of-range code is the one refusal in this test reported as RecoverableError
            ' rather than FatalError.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, accounts.UpdateData(NewAccount(accounts, "AT5", "E53")))
            Assert.Contains(1207, ErrorNumbers(accounts))

            ' The ledger ATNONE does not exist.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(NewAccount(accounts, "ATNONE", "C54")))
            Assert.Contains(1209, ErrorNumbers(accounts))
        End Using
    End Sub

    <Fact>
    Public Sub AnAccountIsCheckedByTheRulesOfItsLedger()
        Dim db = LibraryFixture.Database
        AddLedger("AT8", "S")
        ' Ledger AT8 is given ACCOUNTRANGE U, which the comment below explains.
        _fixture.Execute(db, "UPDATE [M_LEDGER] SET [ACCOUNTRANGE]='U' WHERE [LEDGER]='AT8'")
        Dim bankLedgerId = AddLedger("AT9", "S", "ATUF9")
        ' Ledger AT9 requires bank details, and its only userfield becomes mandatory with data
        ' type 4.
        _fixture.Execute(db, "UPDATE [M_LEDGER] SET [BANK_DETAILS_REQUIRED]=1 WHERE [LEDGER]='AT9'")
        _fixture.Execute(db, "UPDATE [M_USERFIELDS] SET [DATA_TYPE]=4 WHERE [TITLE]='ATUF9'")
        _fixture.Execute(db, "UPDATE [M_LEDGERUSERFIELDS] SET [MANDATORY]=1 WHERE [LEDGER_ID]=@P1", bankLedgerId)
        Using accounts = NewAccounts()
            ' A U ledger refuses a code that another ledger already holds.
            AddLedger("AT7", "S")
            AddAccount(accounts, "AT7", "C81")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(NewAccount(accounts, "AT8", "C81")))
            Assert.Contains(1208, ErrorNumbers(accounts))

            ' A ledger given by its key alone still asks for bank details, and a mandatory decimal
            ' userfield must hold a number.
            Dim byKey = NewAccount(accounts, String.Empty, "C91")
            ' Only ciLedgerId is set; the ledger code was left empty, so the ledger is known by
            ' its id alone.
            byKey.SetValue(PSFCI_Account.FieldIndices.ciLedgerId, bankLedgerId)
            byKey.AssocList(DataTypes.PSFDT_ACCTUF).Item(0).SetValue(PSFCI_AccountUFValue.FieldIndices.ciValue, "many")
            ' One save reports both 1271 and 1246, so the checks on the account do not stop at the
            ' first error.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(byKey))
            Assert.Contains(1271, ErrorNumbers(accounts))
            Assert.Contains(1246, ErrorNumbers(accounts))
        End Using
    End Sub

    <Fact>
    Public Sub AnAccountInUseIsNotDeleted()
        AddLedger("AT6", "S")
        Using accounts = NewAccounts()
            AddAccount(accounts, "AT6", "ACC61")
            ' A budget row naming ACC61 is what keeps the account from being deleted.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_APBUDGET] ([BUDGETCODE],[COMPANYCODE],[LEDGER],[ACCOUNT],[BALANCE]) VALUES ('ATB',@P1,'AT6','ACC61',5)", LibraryFixture.Company)
            Dim account = accounts.Account("AT6", "ACC61")
            account.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(account))
            Assert.Contains(1269, ErrorNumbers(accounts))
            ' After the refused delete, the account still exists.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.PossiblyInUse, accounts.CheckAccount("AT6", "ACC61"))
        End Using
    End Sub

    ''' <summary>
    ''' A bank nominal whose userfield set holds one text userfield; returns the userfield's id.
    ''' </summary>
    Private Function AddBankNominal(nominal As String, userfield As String) As Integer
        Dim db = LibraryFixture.Database
        ' The userfield set takes the same name as the userfield, so the next two statements can
        ' join the rows by that one name.
        _fixture.Execute(db, "INSERT INTO [M_USERFIELDS] ([TITLE],[DATA_TYPE],[DESCRIPTION]) VALUES (@P1,1,'Project')", userfield)
        _fixture.Execute(db, "INSERT INTO [M_USERFIELD_SETS] ([SET_NAME],[DESCRIPTION]) VALUES (@P1,'Bank analysis')", userfield)
        ' Matching both rows on the same name links exactly this set to this userfield, with
        ' MANDATORY 0.
        _fixture.Execute(db, "INSERT INTO [D_USERFIELD_SETS] ([SET_ID],[USERFIELD_ID],[MANDATORY]) SELECT [S].[ID],[U].[ID],0 FROM [M_USERFIELD_SETS] [S],[M_USERFIELDS] [U] WHERE [S].[SET_NAME]=@P1 AND [U].[TITLE]=@P1", userfield)
        ' The nominal takes the set's ID from a SELECT, so it only exists if the set row above was
        ' written.
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[USERFIELD_SET_ID]) SELECT @P1,@P2,'Bank',0,'Y',[ID] FROM [M_USERFIELD_SETS] WHERE [SET_NAME]=@P3", nominal, LibraryFixture.Company, userfield)
        Return CInt(_fixture.Scalar(db, "SELECT [ID] FROM [M_USERFIELDS] WHERE [TITLE]=@P1", userfield))
    End Function

    Private Shared Function NewBankAccount(accounts As IPSFBO_Accounts, code As String, nominal As String) As IPSFNetDataItem
        ' Uses the same 1=0 pattern as NewAccount, through BankAccountList.
        Dim bank = accounts.BankAccountList("1=0", String.Empty, SecurityAccessFilter.ShowAll).AddNew()
        bank.SetValue(PSFCI_BankAccount.FieldIndices.ciBankAcct, code)
        bank.SetValue(PSFCI_BankAccount.FieldIndices.ciTitle, "Bank " & code)
        bank.SetValue(PSFCI_BankAccount.FieldIndices.ciNominal, nominal)
        ' A six-digit sort code. The second bank test shows that a two-digit one is refused.
        bank.SetValue(PSFCI_BankAccount.FieldIndices.ciSortCode, "112233")
        Return bank
    End Function

    Private Shared Function AddLine(sheet As IPSFNetDataItem, description As String, value As Decimal) As IPSFNetDataItem
        Dim line = sheet.AssocList(DataTypes.PSFDT_BANKDETAIL).AddNew()
        ' Every line is dated 3/1/2030; only the description and value differ.
        line.SetValue(PSFCI_BankDetail.FieldIndices.ciTransDate, #3/1/2030#)
        line.SetValue(PSFCI_BankDetail.FieldIndices.ciDescription, description)
        line.SetValue(PSFCI_BankDetail.FieldIndices.ciValue, value)
        Return line
    End Function

    <Fact>
    Public Sub CreateAndChangeABankAccountWithSheetsLinesAndAnalysisValues()
        Dim userfieldId = AddBankNominal("ATNB1", "ATBUF1")
        Using accounts = NewAccounts()
            Dim bank = NewBankAccount(accounts, "ATBK1", "ATNB1")
            Dim sheet = bank.AssocList(DataTypes.PSFDT_BANKSHEET).AddNew()
            Dim line = AddLine(sheet, "Opening", 100D)
            ' The analysis value attaches userfield ATBUF1 to the Opening line.
            Dim analysis = line.AssocList(DataTypes.PSFDT_BANK_ANALYSIS_VALUE).AddNew()
            analysis.SetValue(PSFCI_BankDetailAnalysisValue.FieldIndices.ciUserfieldId, userfieldId)
            analysis.SetValue(PSFCI_BankDetailAnalysisValue.FieldIndices.ciValue, "P1")
            AddLine(sheet, "Charges", -25.5D)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(bank))
            ' The balance is the sum of the lines: 100 + (-25.5) = 74.5. It is set on the item in
            ' memory by the save itself.
            Assert.Equal(74.5D, CDec(bank.Value(PSFCI_BankAccount.FieldIndices.ciBalance)))

            Dim read = accounts.BankAccount("ATBK1")
            Assert.Equal("Bank ATBK1", read.Value(PSFCI_BankAccount.FieldIndices.ciTitle))
            Assert.Equal(74.5D, CDec(read.Value(PSFCI_BankAccount.FieldIndices.ciBalance)))
            Dim sheets = read.AssocList(DataTypes.PSFDT_BANKSHEET)
            Assert.Equal(1, sheets.Count)
            Assert.Equal(74.5D, CDec(sheets.Item(0).Value(PSFCI_BankSheet.FieldIndices.ciValue)))
            Dim lines = sheets.Item(0).AssocList(DataTypes.PSFDT_BANKDETAIL)
            Assert.Equal(2, lines.Count)
            ' Line balances run in order, so the second line carries 100 - 25.5 = 74.5.
            Assert.Equal(74.5D, CDec(lines.Item(1).Value(PSFCI_BankDetail.FieldIndices.ciBalance)))
            Assert.Equal("P1", lines.Item(0).AssocList(DataTypes.PSFDT_BANK_ANALYSIS_VALUE).Item(0).Value(PSFCI_BankDetailAnalysisValue.FieldIndices.ciValue))

            ' Change a line's amount and add a second sheet; the balance is recalculated.
            lines.Item(1).SetValue(PSFCI_BankDetail.FieldIndices.ciValue, -50D)
            ' With the second line changed to -50 and the new sheet's 200, the account balance is
            ' 100 - 50 + 200 = 250.
            AddLine(sheets.AddNew(), "Receipt", 200D)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(read))
            Dim changed = accounts.BankAccount("ATBK1")
            Assert.Equal(250D, CDec(changed.Value(PSFCI_BankAccount.FieldIndices.ciBalance)))
            Dim changedSheets = changed.AssocList(DataTypes.PSFDT_BANKSHEET)
            Assert.Equal(2, changedSheets.Count)
            ' ciLastSheet follows the number of the newest sheet.
            Assert.Equal(CInt(changedSheets.Item(1).Value(PSFCI_BankSheet.FieldIndices.ciSheetNum)), CInt(changed.Value(PSFCI_BankAccount.FieldIndices.ciLastSheet)))
            ' The running balance carries across sheets: the first sheet ends at 50, and the new
            ' sheet's only line takes it to 250.
            Assert.Equal(250D, CDec(changedSheets.Item(1).AssocList(DataTypes.PSFDT_BANKDETAIL).Item(0).Value(PSFCI_BankDetail.FieldIndices.ciBalance)))

            ' Without an allocated line, an existing bank account reports PossiblyInUse.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.PossiblyInUse, accounts.CheckBankAccount("ATBK1"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, accounts.CheckBankAccount("ATBKX"))
            ' A line allocated to a posting puts the bank account in use.
            _fixture.Execute(LibraryFixture.Database, "UPDATE [D_BANKDETS] SET [ALLOCATION]=1 WHERE [BANKACCT]='ATBK1' AND [DESCRIPTION]='Receipt'")
            ' With the Receipt line allocated, the status rises to DefinitelyInUse.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, accounts.CheckBankAccount("ATBK1"))
            Dim codes As New List(Of String)
            ' The LIKE filter finds every ATBK bank account; the test only needs ATBK1 to be among
            ' them.
            For Each item As IPSFNetDataItem In accounts.BankAccountList("[M_BANKACCT].[BANKACCT] LIKE 'ATBK%'", String.Empty, SecurityAccessFilter.ShowAll)
                codes.Add(CStr(item.Value(PSFCI_BankAccount.FieldIndices.ciBankAcct)))
            Next
            Assert.Contains("ATBK1", codes)
        End Using
    End Sub

    <Fact>
    Public Sub ABankAccountCodeInUseAnEmptySheetAndDeletionAreRefused()
        AddBankNominal("ATNB2", "ATBUF2")
        Using accounts = NewAccounts()
            Dim bank = NewBankAccount(accounts, "ATBK2", "ATNB2")
            AddLine(bank.AssocList(DataTypes.PSFDT_BANKSHEET).AddNew(), "Opening", 10D)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, accounts.UpdateData(bank))

            ' A second bank account with the code ATBK2 is refused.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(NewBankAccount(accounts, "ATBK2", "ATNB2")))
            Assert.Contains(1252, ErrorNumbers(accounts))

            Dim badSortCode = NewBankAccount(accounts, "ATBK3", "ATNB2")
            ' A two-digit sort code is refused.
            badSortCode.SetValue(PSFCI_BankAccount.FieldIndices.ciSortCode, "12")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(badSortCode))
            Assert.Contains(1218, ErrorNumbers(accounts))

            Dim read = accounts.BankAccount("ATBK2")
            Dim emptySheet = read.AssocList(DataTypes.PSFDT_BANKSHEET).AddNew()
            ' A sheet with no lines is refused.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(read))
            Assert.Contains(1253, ErrorNumbers(accounts))
            ' The refused sheet is left new, so a later save writes it again.
            Assert.Equal(DataStates.PSFDS_NEW, emptySheet.State)

            Dim toDelete = accounts.BankAccount("ATBK2")
            toDelete.MarkDeleted()
            ' Deleting ATBK2 is refused, and the next line shows the account is still there.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, accounts.UpdateData(toDelete))
            Assert.Contains(1039, ErrorNumbers(accounts))
            Assert.NotEqual(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, accounts.CheckBankAccount("ATBK2"))
        End Using
    End Sub

End Class
