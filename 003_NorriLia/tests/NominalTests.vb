Imports StatusUpdateResult = NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
Imports SecurityCheckType = NorriLia.MELRETIXBusinessObjectBase.SecurityCheckType

<Collection("Library")>
Public Class NominalTests

    Private Const Db As String = LibraryFixture.Database
    Private ReadOnly _fixture As LibraryFixture

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, but the fixture and its database
    ''' are shared by the whole "Library" collection. That is why the insert below is guarded with
    ''' NOT EXISTS: it runs before every test and must add the 'Manual' profile only once.
    ''' </summary>
    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
        ' Every nominal is validated against its budget profile, "Manual" unless set (budgets area).
        _fixture.Execute(Db, "INSERT INTO [M_BUDPROFILE] ([PROFILE],[TITLE]) SELECT 'Manual','Manual' WHERE NOT EXISTS (SELECT 1 FROM [M_BUDPROFILE] WHERE [PROFILE]='Manual')")
    End Sub

    ''' <summary>
    ''' Returns a nominals object bound to the fixture's signed-in session. The caller owns it and
    ''' disposes it, which every test does through Using.
    ''' </summary>
    Private Function NewNominals() As IPSFBO_Nominals
        Dim nominals As IPSFBO_Nominals = New PSFBO_Nominals()
        nominals.SetSession(_fixture.Session)
        Return nominals
    End Function

    ''' <summary>
    ''' Adds an unsaved nominal to a list read with an empty filter and sets only its code and
    ''' title. Nothing reaches the database until the item is passed to UpdateData. Callers set any
    ''' further fields before that call.
    ''' </summary>
    Private Shared Function NewNominal(nominals As IPSFBO_Nominals, code As String, title As String) As IPSFNetDataItem
        Dim item = nominals.NominalList(String.Empty).AddNew()
        item.SetValue(PSFCI_Nominal.FieldIndices.ciNominal, code)
        item.SetValue(PSFCI_Nominal.FieldIndices.ciTitle, title)
        Return item
    End Function


    ''' <summary>
    ''' A nominal row of a ledger (ledgers are another area's), with its id.
    ''' </summary>
    Private Function InsertLedgerNominal(code As String, title As String, ledger As String, access As Integer, inputAllowed As String) As Integer
        ' Looks up the ledger's id first so the row carries both LEDGER and LEDGER_ID. The row is
        ' written straight to M_NOMINAL, bypassing the business object's save checks. Its id is
        ' then read back by code, so the code must not already exist.
        Dim ledgerId = _fixture.Scalar(Db, "SELECT [ID] FROM [M_LEDGER] WHERE [LEDGER]=@P1", ledger)
        _fixture.Execute(Db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[LEDGER],[LEDGER_ID],[ACCESS],[INPUTALLOWED],[TYPE]) VALUES (@P1,@P2,@P3,@P4,@P5,@P6,@P7,'T')",
                         code, LibraryFixture.Company, title, ledger, ledgerId, access, inputAllowed)
        Return CInt(_fixture.Scalar(Db, "SELECT [ID] FROM [M_NOMINAL] WHERE [NOMINAL]=@P1", code))
    End Function

    Private Sub InsertLedger(ledger As String, type As String, access As Integer, inputAllowed As String, Optional rolePost As String = Nothing)
        ' @P1 is used twice, so the ledger's title is its own code. A null rolePost leaves
        ' ROLE_POST unset, which means no role is needed for the ledger.
        _fixture.Execute(Db, "INSERT INTO [M_LEDGER] ([LEDGER],[TITLE],[TYPE],[ACCESS],[INPUTALLOWED],[ROLE_POST]) VALUES (@P1,@P1,@P2,@P3,@P4,@P5)", ledger, type, access, inputAllowed, rolePost)
    End Sub

    Private Function InsertAccount(ledger As String, account As String, access As Integer, inputAllowed As String, Optional rolePost As String = Nothing) As Integer
        ' The account title repeats the account code. The id is read back by ledger and account
        ' together because the same account code may exist under another ledger.
        _fixture.Execute(Db, "INSERT INTO [M_ACCOUNT] ([LEDGER],[ACCOUNT],[TITLE],[ACCESS],[INPUTALLOWED],[ROLE_POST]) VALUES (@P1,@P2,@P2,@P3,@P4,@P5)", ledger, account, access, inputAllowed, rolePost)
        Return CInt(_fixture.Scalar(Db, "SELECT [ID] FROM [M_ACCOUNT] WHERE [LEDGER]=@P1 AND [ACCOUNT]=@P2", ledger, account))
    End Function

    ''' <summary>
    ''' Signs in a second user whose group has access level 2 and the role NTPOST, with nominal
    ''' security switched on for that session (the session keeps the setting once read).
    ''' </summary>
    Private Function SignInWithNominalSecurity() As [Shared].PsfDatabaseAccess
        _fixture.AddUser("NTUSER", "NTGROUP", LibraryFixture.Password)
        ' The group's ACCESSLEVEL is 2. The access tests later compare this level against
        ' nominals, accounts and ledgers stored with access 1 or 5.
        _fixture.Execute("PSFSYSTEM", "INSERT INTO [M_ACCESS] ([USERGROUP],[DATABASE],[APPLICATION],[COMPANYCODE],[ACCESS],[ACCESSLEVEL]) VALUES ('NTGROUP',@P1,'Accounting',@P2,6,2)", Db, LibraryFixture.Company)
        _fixture.Execute(Db, "INSERT INTO [M_USERGROUP_ROLES] ([USERGROUP],[ROLE_NAME]) VALUES ('NTGROUP','NTPOST')")
        ' The nominal-security parameter exists only for the moment the new session starts.
        ' ResetCache before sign-in makes the session read it fresh, and the assertion after
        ' sign-in confirms it was picked up.
        _fixture.Execute(Db, "INSERT INTO [M_PARAMNUMS] ([PARAMKEY],[PARAMVALUE]) VALUES (@P1,1)", CInt(PSFBO_Params_Base.MELRETIXNumericParams.PK_USENOMINALSECURITY))
        Try
            MELRETIXBusinessObjectBase.ResetCache()
            Dim access As New [Shared].PsfDatabaseAccess()
            Assert.True(access.InitialiseSession(False, _fixture.Server, Db, "NTUSER", LibraryFixture.Company, LibraryFixture.Password))
            Assert.True(access.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals))
            Return access
        Finally
            ' Removing the parameter and clearing the cache again means other tests in the shared
            ' collection start their sessions with nominal security off. The returned session
            ' still keeps the setting it has already read.
            _fixture.Execute(Db, "DELETE FROM [M_PARAMNUMS] WHERE [PARAMKEY]=@P1", CInt(PSFBO_Params_Base.MELRETIXNumericParams.PK_USENOMINALSECURITY))
            MELRETIXBusinessObjectBase.ResetCache()
        End Try
    End Function

    <Fact>
    Public Sub CreateChangeAndDeleteANominalWithItsIndexValuesAndAnalysisCode()
        ' M_KEYS supplies the index name NTREGION. Its TITLE 'Region' is what the index item
        ' reports as its title when read back below.
        _fixture.Execute(Db, "INSERT INTO [M_KEYS] ([KEYNAME],[TITLE],[KEYLEDGER]) VALUES ('NTREGION','Region','N')")
        Using nominals = NewNominals()
            ' Analysis code 9 is saved first so that the nominal's ciNomAn9 value has a defined
            ' analysis code. The same code is renamed and deleted at the end of this test, leaving
            ' code 9 free for other tests.
            Dim analysis = nominals.AnalysisCodeList().AddNew()
            analysis.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciCode, 9)
            analysis.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciTitle, "Cost centre")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(analysis))

            Dim added = NewNominal(nominals, "NT1000", "Sales")
            added.SetValue(PSFCI_Nominal.FieldIndices.ciNomAn9, "CC1")
            ' The index value is attached as an associated item of the nominal. It is saved by the
            ' single UpdateData call on the nominal, not separately.
            Dim index = added.AssocList(DataTypes.PSFDT_NOMINDEX).AddNew()
            index.SetValue(PSFCI_NominalIndex.FieldIndices.ciName, "NTREGION")
            index.SetValue(PSFCI_NominalIndex.FieldIndices.ciValue, "NORTH")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(added))

            Dim read = nominals.Nominal("NT1000")
            Assert.Equal("Sales", read.Value(PSFCI_Nominal.FieldIndices.ciTitle))
            Assert.Equal("CC1", read.Value(PSFCI_Nominal.FieldIndices.ciNomAn9))
            ' The company code is never set on the new item; the save fills it from the session's
            ' company.
            Assert.Equal(LibraryFixture.Company, read.Value(PSFCI_Nominal.FieldIndices.ciCompany))
            Dim indices = read.AssocList(DataTypes.PSFDT_NOMINDEX)
            Assert.Equal(1, indices.Count)
            Assert.Equal("NORTH", indices.Item(0).Value(PSFCI_NominalIndex.FieldIndices.ciValue))
            Assert.Equal("Region", indices.Item(0).Value(PSFCI_NominalIndex.FieldIndices.ciTitle))

            ' A nominal with index values keeps its change (the unchanged index is saved with it).
            read.SetValue(PSFCI_Nominal.FieldIndices.ciTitle, "Sales (home)")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(read))
            Assert.Equal("Sales (home)", nominals.Nominal("NT1000").Value(PSFCI_Nominal.FieldIndices.ciTitle))

            ' The nominal is read afresh before deletion. The count query afterwards shows that
            ' deleting a nominal also removes its index rows from D_NOMKEYS.
            Dim toDelete = nominals.Nominal("NT1000")
            toDelete.MarkDeleted()
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(toDelete))
            Assert.Equal(0, nominals.NominalList("[NOMINAL]='NT1000'").Count)
            Assert.Equal(0L, CLng(_fixture.Scalar(Db, "SELECT COUNT(*) FROM [D_NOMKEYS] WHERE [NOMINAL]='NT1000'")))

            Dim analysisRead = nominals.AnalysisCode(9)
            Assert.Equal("Cost centre", analysisRead.Value(PSFCI_NominalAnalysis.FieldIndices.ciTitle))
            analysisRead.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciTitle, "Cost centres")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(analysisRead))
            ' This looks the code up by title rather than by number, so it succeeds only if the
            ' rename to "Cost centres" was saved.
            Dim analysisToDelete = nominals.AnalysisCode("Cost centres")
            analysisToDelete.MarkDeleted()
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(analysisToDelete))
            ' Once the analysis code is deleted, its title lookup returns an empty string rather
            ' than failing.
            Assert.Equal(String.Empty, nominals.AnalysisCodeTitle(9))
        End Using
    End Sub

    <Fact>
    Public Sub ReadNominalsByCodeIdAndList()
        Using nominals = NewNominals()
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(NewNominal(nominals, "NT2000", "Rent")))
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(NewNominal(nominals, "NT2001", "Rates")))

            ' The id overload taking company and database gives the same id as the short form when
            ' passed the session's own company and database.
            Dim id = nominals.IdOfNominal("NT2000")
            Assert.True(id > 0)
            Assert.Equal(id, nominals.IdOfNominal("NT2000", LibraryFixture.Company, Db))
            Assert.Equal("NT2000", nominals.NominalCode(id))
            Assert.Equal("Rent", nominals.NominalTitle("NT2000"))
            Assert.Equal("Rent", nominals.Nominal(id).Value(PSFCI_Nominal.FieldIndices.ciTitle))
            Assert.Equal(id, nominals.Nominal("NT2000").Value(PSFCI_Nominal.FieldIndices.ciId))
            ' An unknown code yields Integer.MinValue as its id and an empty title, not an
            ' exception.
            Assert.Equal(Integer.MinValue, nominals.IdOfNominal("NT2999"))
            Assert.Equal(String.Empty, nominals.NominalTitle("NT2999"))

            ' The filter and the sort order are SQL fragments. With DESC, NT2001 comes first and
            ' NT2000 ("Rent") second.
            Dim list = nominals.NominalList("[NOMINAL] LIKE 'NT200%'", "[NOMINAL] DESC")
            Assert.Equal(2, list.Count)
            Assert.Equal("NT2001", list.Item(0).Value(PSFCI_Nominal.FieldIndices.ciNominal))
            Assert.Equal("Rent", list.Item(1).Value(PSFCI_Nominal.FieldIndices.ciTitle))
        End Using
    End Sub

    <Fact>
    Public Sub ReadAnalysisCodesAndTheirKeys()
        ' Key list NTDEPTS holds two keys. Analysis code 8 points at it through ciKeyList, which
        ' is how AnalysisKeys and AnalysisKeyTitle find these rows.
        _fixture.Execute(Db, "INSERT INTO [M_KEYLIST] ([KEYLIST],[TITLE]) VALUES ('NTDEPTS','Departments')")
        _fixture.Execute(Db, "INSERT INTO [D_KEYLISTKEY] ([KEYLIST],[KEYLISTKEY],[TITLE]) VALUES ('NTDEPTS','D1','Design'),('NTDEPTS','D2','Delivery')")
        Using nominals = NewNominals()
            Dim analysis = nominals.AnalysisCodeList().AddNew()
            analysis.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciCode, 8)
            analysis.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciTitle, "Department")
            analysis.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciKeyList, "NTDEPTS")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(analysis))
            Try
                Assert.Equal("Department", nominals.AnalysisCodeTitle(8))
                Assert.Equal("NTDEPTS", nominals.AnalysisCode(8).Value(PSFCI_NominalAnalysis.FieldIndices.ciKeyList))
                Assert.Equal(8, nominals.AnalysisCode("Department").Value(PSFCI_NominalAnalysis.FieldIndices.ciCode))
                Dim list = nominals.AnalysisCodeList("[ANALYSISCODE]=8")
                Assert.Equal(1, list.Count)
                Assert.Equal("Department", list.Item(0).Value(PSFCI_NominalAnalysis.FieldIndices.ciTitle))

                ' AnalysisKeys returns a DataSet whose KEYS table has KEYVAL and DESCRIPTION
                ' columns. The rows come back D1 then D2, so row 1 is "Delivery". An unknown key
                ' gives an empty title.
                Dim keys = nominals.AnalysisKeys(8).Tables("KEYS")
                Assert.Equal(2, keys.Rows.Count)
                Assert.Equal("D1", keys.Rows(0)("KEYVAL"))
                Assert.Equal("Delivery", keys.Rows(1)("DESCRIPTION"))
                Assert.Equal("Design", nominals.AnalysisKeyTitle(8, "D1"))
                Assert.Equal(String.Empty, nominals.AnalysisKeyTitle(8, "D9"))
            Finally
                ' Analysis code 8 is deleted even when an assertion fails, so it is free for other
                ' tests. The delete's result is not checked.
                Dim toDelete = nominals.AnalysisCode(8)
                toDelete.MarkDeleted()
                nominals.UpdateData(toDelete)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReadTheTaxNominals()
        ' NTTAX is stored with type "T" and carries both tax nominals. The one tax account row
        ' covers 2077-01-01 to 2077-12-31.
        InsertLedger("NTTAX", "T", 0, "Y")
        InsertLedgerNominal("NT4000", "VAT output", "NTTAX", 0, "Y")
        InsertLedgerNominal("NT4001", "VAT input", "NTTAX", 0, "Y")
        _fixture.Execute(Db, "INSERT INTO [M_TAXACCOUNT] ([LEDGER],[ACCOUNT],[STARTDATE],[ENDDATE],[TAXSTATUS]) VALUES ('NTTAX','V1','20770101','20771231','O')")
        Using nominals = NewNominals()
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(NewNominal(nominals, "NT4002", "Not tax")))

            ' 1 June 2077 falls inside that date range and yields NT4001. 1 June 2078 falls after
            ' it and yields an empty string.
            Assert.Equal("NT4001", nominals.DefaultTaxNominal(#6/1/2077#))
            Assert.Equal(String.Empty, nominals.DefaultTaxNominal(#6/1/2078#))
            ' NT4002 has no ledger, and it is not reported as a tax nominal.
            Assert.True(nominals.IsTaxNominal("NT4000"))
            Assert.False(nominals.IsTaxNominal("NT4002"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadTheIntercompanyUserValueAndInUseSettings()
        Using nominals = NewNominals()
            Dim intercompany = NewNominal(nominals, "NT6000", "Due to group")
            ' ShowUserValue "C" on NT6000 is reported as IsCompulsory and "O" on NT6001 as
            ' IsOptional. The unknown NT6999 gives NotRequired.
            intercompany.SetValue(PSFCI_Nominal.FieldIndices.ciShowUserValue, "C")
            Dim index = intercompany.AssocList(DataTypes.PSFDT_NOMINDEX).AddNew()
            ' The INTERCOMPANY index set to YES is what the test pairs with IsIntercompany
            ' returning True. The SERVER, DATABASE and COMPANY index values are what
            ' NominalIntercompanySettings hands back.
            index.SetValue(PSFCI_NominalIndex.FieldIndices.ciName, "INTERCOMPANY")
            index.SetValue(PSFCI_NominalIndex.FieldIndices.ciValue, "YES")
            For Each key In {"SERVER", "DATABASE", "COMPANY"}
                index = intercompany.AssocList(DataTypes.PSFDT_NOMINDEX).AddNew()
                index.SetValue(PSFCI_NominalIndex.FieldIndices.ciName, key)
                index.SetValue(PSFCI_NominalIndex.FieldIndices.ciValue, "GRP" & key)
            Next
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(intercompany))
            Dim plain = NewNominal(nominals, "NT6001", "Sundries")
            plain.SetValue(PSFCI_Nominal.FieldIndices.ciShowUserValue, "O")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(plain))
            ' A single posted detail row for NT6000 is enough for IsNominalInUse to report it in
            ' use. NT6001 has no details, so it is not in use.
            _fixture.Execute(Db, "INSERT INTO [D_DETAILS] ([COMPANYCODE],[NOMINAL],[VALUE],[TRANSACTIONTYPE]) VALUES (@P1,'NT6000',1,0)", LibraryFixture.Company)

            Assert.True(nominals.IsIntercompany("NT6000"))
            ' The three settings are filled through the by-reference arguments, so they must be
            ' variables rather than literals. The call's result tells whether the nominal has
            ' intercompany settings.
            Dim serverName = "", databaseCode = "", companyCode = ""
            Assert.True(nominals.NominalIntercompanySettings("NT6000", serverName, databaseCode, companyCode))
            Assert.Equal({"GRPSERVER", "GRPDATABASE", "GRPCOMPANY"}, {serverName, databaseCode, companyCode})
            Assert.False(nominals.IsIntercompany("NT6001"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsRequiredStates.IsCompulsory, nominals.IsUserValueRequired("NT6000"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsRequiredStates.IsOptional, nominals.IsUserValueRequired("NT6001"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsRequiredStates.NotRequired, nominals.IsUserValueRequired("NT6999"))
            Assert.True(nominals.IsNominalInUse("NT6000"))
            Assert.False(nominals.IsNominalInUse("NT6001", LibraryFixture.Company))
        End Using
    End Sub

    <Fact>
    Public Sub CalculateTheBalanceOverPostedDetails()
        Dim insert = "INSERT INTO [D_DETAILS] ([COMPANYCODE],[NOMINAL],[ACCOUNT],[YEARCODE],[PERIOD],[VALUE],[NOMCURRENCY],[ACCCURRENCY],[TRANSACTIONTYPE]) VALUES (@P1,'NT7000',@P2,@P3,@P4,@P5,@P6,@P7,@P8)"
        ' Of the five rows, the TRANSACTIONTYPE 1 row and the row for company OTHER never count.
        ' Only the three type 0 rows of the session's company add up in the results below.
        _fixture.Execute(Db, insert, LibraryFixture.Company, "A1", "2071", "01", 100D, 110D, 120D, 0)
        _fixture.Execute(Db, insert, LibraryFixture.Company, "A2", "2071", "02", 50D, 55D, 60D, 0)
        _fixture.Execute(Db, insert, LibraryFixture.Company, "A1", "2072", "01", 7D, 8D, 9D, 0)
        _fixture.Execute(Db, insert, LibraryFixture.Company, "A1", "2071", "01", 1000D, 1000D, 1000D, 1)
        _fixture.Execute(Db, insert, "OTHER", "A1", "2071", "01", 1000D, 1000D, 1000D, 0)
        Using nominals = NewNominals()
            ' Without an account, False sums VALUE (100+50+7=157) and True sums NOMCURRENCY
            ' (110+55+8=173).
            Assert.Equal(157D, nominals.CalculateBalance(False, "NT7000"))
            Assert.Equal(173D, nominals.CalculateBalance(True, "NT7000"))
            ' With account A1, only its two rows count. False gives 100+7=107, and True switches
            ' to ACCCURRENCY, giving 120+9=129.
            Assert.Equal(107D, nominals.CalculateBalance(False, "NT7000", "A1"))
            Assert.Equal(129D, nominals.CalculateBalance(True, "NT7000", "A1"))
            ' Year 2071 alone gives 100+50=150. Year 2071 with period 02 and no account takes
            ' NOMCURRENCY from the one matching row: 55. A nominal with no details gives 0.
            Assert.Equal(150D, nominals.CalculateBalance(False, "NT7000", "", "2071", ""))
            Assert.Equal(55D, nominals.CalculateBalance(True, "NT7000", "", "2071", "02"))
            Assert.Equal(0D, nominals.CalculateBalance(False, "NT7999"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckNominalAccessByCodeAndId()
        Using nominals = NewNominals()
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(NewNominal(nominals, "NT8000", "Open")))
            Dim closed = NewNominal(nominals, "NT8001", "Closed")
            closed.SetValue(PSFCI_Nominal.FieldIndices.ciInputAllowed, "N")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(closed))
            Dim openId = nominals.IdOfNominal("NT8000")

            ' The fixture's session has nominal security off, so Post, View and Change on an open
            ' nominal all pass. Passing Integer.MinValue for the extra arguments gives the same
            ' result as leaving them out.
            Assert.Equal(NominalAccessStatus.AccessIsOk, nominals.CheckNominalAccess(SecurityCheckType.Post, "NT8000"))
            Assert.Equal(NominalAccessStatus.AccessIsOk, nominals.CheckNominalAccess(SecurityCheckType.View, openId))
            Assert.Equal(NominalAccessStatus.AccessIsOk, nominals.CheckNominalAccess(SecurityCheckType.Change, openId, Integer.MinValue))
            Assert.Equal(NominalAccessStatus.AccessIsOk, nominals.CheckNominalAccess(SecurityCheckType.NoCheck, "NT8000", Integer.MinValue, Integer.MinValue))
            ' NoCheck skips the security test but still applies the input flag: NT8001 saved with
            ' ciInputAllowed "N" is refused. An unknown code, a negative id and an empty code are
            ' all InvalidNominal.
            Assert.Equal(NominalAccessStatus.NoInputAllowedToNominal, nominals.CheckNominalAccess(SecurityCheckType.NoCheck, "NT8001"))
            Assert.Equal(NominalAccessStatus.InvalidNominal, nominals.CheckNominalAccess(SecurityCheckType.NoCheck, "NT8999"))
            Assert.Equal(NominalAccessStatus.InvalidNominal, nominals.CheckNominalAccess(SecurityCheckType.NoCheck, -5))
            Assert.Equal(NominalAccessStatus.InvalidNominal, nominals.CheckNominalAccess(SecurityCheckType.NoCheck, "", Integer.MinValue, Integer.MinValue))
        End Using
    End Sub

    <Fact>
    Public Sub CheckNominalAccountAccessByCodesAndIds()
        ' NTSHUT is stored with INPUTALLOWED "N", so nominal NT9001 and account B1 under it test
        ' the ledger-level input block.
        InsertLedger("NTLED", "S", 0, "Y")
        InsertLedger("NTSHUT", "S", 0, "N")
        Dim nominalId = InsertLedgerNominal("NT9000", "Debtors", "NTLED", 0, "Y")
        InsertLedgerNominal("NT9001", "Old debtors", "NTSHUT", 0, "Y")
        Dim openId = InsertAccount("NTLED", "A1", 0, "Y")
        Dim closedId = InsertAccount("NTLED", "A2", 0, "N")
        InsertAccount("NTSHUT", "B1", 0, "Y")
        Using nominals = NewNominals()
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(NewNominal(nominals, "NT9002", "No ledger")))

            Assert.Equal(NominalAccountAccessStatus.AccessIsOk, nominals.CheckNominalAccountAccess(SecurityCheckType.Post, "NT9000", "A1"))
            Assert.Equal(NominalAccountAccessStatus.AccessIsOk, nominals.CheckNominalAccountAccess(SecurityCheckType.Post, nominalId, openId))
            ' NT9002 has no ledger, so an empty account is accepted for it.
            Assert.Equal(NominalAccountAccessStatus.AccessIsOk, nominals.CheckNominalAccountAccess(SecurityCheckType.View, "NT9002", ""))
            ' Account A2 is stored with INPUTALLOWED "N". The trailing True argument turns that
            ' refusal into AccessIsOk, whether the nominal and account are given by code or by id.
            Assert.Equal(NominalAccountAccessStatus.NoInputAllowedToAccount, nominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, "NT9000", "A2"))
            Assert.Equal(NominalAccountAccessStatus.AccessIsOk, nominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, "NT9000", "A2", True))
            Assert.Equal(NominalAccountAccessStatus.AccessIsOk, nominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, nominalId, closedId, True))
            ' This overload takes codes and ids together. With both codes empty, the ids alone
            ' identify the nominal and the account.
            Assert.Equal(NominalAccountAccessStatus.AccessIsOk, nominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, "", "", nominalId, closedId, True))
            Assert.Equal(NominalAccountAccessStatus.NoInputAllowedToLedger, nominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, "NT9001", "B1"))
            ' An empty or unknown account under a ledger nominal is InvalidAccount. So is any
            ' account on NT9002, which has no ledger to hold it.
            Assert.Equal(NominalAccountAccessStatus.InvalidAccount, nominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, "NT9000", ""))
            Assert.Equal(NominalAccountAccessStatus.InvalidAccount, nominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, "NT9000", "A9"))
            Assert.Equal(NominalAccountAccessStatus.InvalidAccount, nominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, "NT9002", "A1"))
            Assert.Equal(NominalAccountAccessStatus.InvalidNominal, nominals.CheckNominalAccountAccess(SecurityCheckType.NoCheck, "NT9999", "A1"))
        End Using
    End Sub

    <Fact>
    Public Sub AccessChecksApplyAccessLevelsAndRoles()
        ' Both roles are registered in PSFSYSTEM so that saving NT9100 with them passes the role
        ' check. An unregistered role is refused when saving, as the duplicates test shows.
        _fixture.Execute("PSFSYSTEM", "INSERT INTO [M_SECURITY_ROLES] ([ROLE_NAME],[DESCRIPTION]) VALUES ('NTPOST','Post'),('NTVIEW','View')")
        InsertLedger("NTSEC", "S", 0, "Y")
        ' Ledger NTHIGH has access 5, above the signed-in group's level 2. Ledger NTROLE requires
        ' NTVIEW for posting, which that group lacks.
        InsertLedger("NTHIGH", "S", 5, "Y")
        InsertLedger("NTROLE", "S", 0, "Y", "NTVIEW")
        Using nominals = NewNominals()
            Dim roles = NewNominal(nominals, "NT9100", "Post only")
            ' NT9100 has access 1, within level 2. Posting needs NTPOST, which the group holds;
            ' viewing needs NTVIEW, which it lacks. NT9101 has access 5, which is too high.
            roles.SetValue(PSFCI_Nominal.FieldIndices.ciAccess, 1)
            roles.SetValue(PSFCI_Nominal.FieldIndices.ciRolePost, "NTPOST")
            roles.SetValue(PSFCI_Nominal.FieldIndices.ciRoleView, "NTVIEW")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(roles))
            Dim high = NewNominal(nominals, "NT9101", "Level five")
            high.SetValue(PSFCI_Nominal.FieldIndices.ciAccess, 5)
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(high))
        End Using
        InsertLedgerNominal("NT9102", "Secured", "NTSEC", 0, "Y")
        InsertLedgerNominal("NT9103", "High ledger", "NTHIGH", 0, "Y")
        InsertLedgerNominal("NT9104", "Role ledger", "NTROLE", 0, "Y")
        InsertAccount("NTSEC", "S1", 0, "Y")
        ' S1 is open. S2 has access 5, above level 2. S3 requires NTVIEW to post.
        InsertAccount("NTSEC", "S2", 5, "Y")
        InsertAccount("NTSEC", "S3", 0, "Y", "NTVIEW")
        InsertAccount("NTHIGH", "H1", 0, "Y")
        InsertAccount("NTROLE", "R1", 0, "Y")

        ' These checks run on the second user's session, where nominal security is on, not on the
        ' fixture's session.
        Using access = SignInWithNominalSecurity()
            Dim nominals As IPSFBO_Nominals = New PSFBO_Nominals()
            nominals.SetSession(access.Session)
            Using nominals
                Assert.Equal(NominalAccessStatus.AccessIsOk, nominals.CheckNominalAccess(SecurityCheckType.Post, "NT9100"))
                ' Both View and Change are blocked for NT9100. The user holds only NTPOST, not
                ' NTVIEW.
                Assert.Equal(NominalAccessStatus.NominalAccessBlocked, nominals.CheckNominalAccess(SecurityCheckType.View, "NT9100"))
                Assert.Equal(NominalAccessStatus.NominalAccessBlocked, nominals.CheckNominalAccess(SecurityCheckType.Change, "NT9100"))
                ' Under NoCheck the role tests are skipped, yet access 5 still exceeds the user's
                ' level 2.
                Assert.Equal(NominalAccessStatus.AccessLevelTooLowForNominal, nominals.CheckNominalAccess(SecurityCheckType.NoCheck, "NT9101"))

                Assert.Equal(NominalAccountAccessStatus.AccessIsOk, nominals.CheckNominalAccountAccess(SecurityCheckType.Post, "NT9102", "S1"))
                ' Account access 5 exceeds level 2. The role NTVIEW on S3 is not held, so that
                ' account is blocked.
                Assert.Equal(NominalAccountAccessStatus.AccessLevelTooLowForAccount, nominals.CheckNominalAccountAccess(SecurityCheckType.Post, "NT9102", "S2"))
                Assert.Equal(NominalAccountAccessStatus.AccountAccessBlocked, nominals.CheckNominalAccountAccess(SecurityCheckType.Post, "NT9102", "S3"))
                ' For NT9103 and NT9104 the accounts themselves are open. The refusal comes from
                ' the ledger's access level or its posting role.
                Assert.Equal(NominalAccountAccessStatus.AccessLevelTooLowForLedger, nominals.CheckNominalAccountAccess(SecurityCheckType.Post, "NT9103", "H1"))
                Assert.Equal(NominalAccountAccessStatus.LedgerAccessBlocked, nominals.CheckNominalAccountAccess(SecurityCheckType.Post, "NT9104", "R1"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ANominalGivenOnlyALedgerIdTakesThatLedgersCode()
        InsertLedger("NTBYID", "S", 0, "Y")
        Dim ledgerId = CInt(_fixture.Scalar(Db, "SELECT [ID] FROM [M_LEDGER] WHERE [LEDGER]='NTBYID'"))
        Using nominals = NewNominals()
            Dim byId = NewNominal(nominals, "NT9800", "By ledger id")
            ' Only the ledger id is set. The save fills in the ledger code from M_LEDGER, which
            ' the read-back checks.
            byId.SetValue(PSFCI_Nominal.FieldIndices.ciLedgerId, ledgerId)
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(byId))
            Assert.Equal("NTBYID", nominals.Nominal("NT9800").Value(PSFCI_Nominal.FieldIndices.ciLedger))
        End Using
    End Sub

    <Fact>
    Public Sub SavingANominalRefusesDuplicatesBadCodesRolesAndMissingRows()
        Using nominals = NewNominals()
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(NewNominal(nominals, "NT9500", "First")))

            ' Each refused save returns FatalError and records an error number. The duplicate code
            ' expects 3700, the blank inside "NT 95" expects 1066, and an unregistered view role
            ' expects 8014.
            Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(NewNominal(nominals, "NT9500", "Again")))
            Assert.Contains(3700, ErrorNumbers(nominals))
            Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(NewNominal(nominals, "NT 95", "Blank in code")))
            Assert.Contains(1066, ErrorNumbers(nominals))
            Dim badRole = NewNominal(nominals, "NT9501", "Unknown role")
            badRole.SetValue(PSFCI_Nominal.FieldIndices.ciRoleView, "NTNOROLE")
            Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(badRole))
            Assert.Contains(8014, ErrorNumbers(nominals))

            ' A nominal another user deleted after it was read.
            Dim missing = nominals.Nominal("NT9500")
            ' The item's fields are loaded while the row still exists. The row is then deleted
            ' behind the object's back, so the later save finds nothing to update and reports
            ' 3703.
            missing.LoadAll()
            _fixture.Execute(Db, "DELETE FROM [M_NOMINAL] WHERE [NOMINAL]='NT9500'")
            missing.SetValue(PSFCI_Nominal.FieldIndices.ciTitle, "Nowhere")
            Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(missing))
            Assert.Contains(3703, ErrorNumbers(nominals))
            ' The nominal refused for its unknown role was never written, so its id lookup gives
            ' Integer.MinValue.
            Assert.Equal(Integer.MinValue, nominals.IdOfNominal("NT9501"))
        End Using
    End Sub

    <Fact>
    Public Sub DeletingANominalInUseIsRefused()
        Using nominals = NewNominals()
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(NewNominal(nominals, "NT9600", "Posted to")))
            ' A posted detail row makes NT9600 in use. The delete is refused with 3706, and the
            ' nominal is still found afterwards.
            _fixture.Execute(Db, "INSERT INTO [D_DETAILS] ([COMPANYCODE],[NOMINAL],[VALUE],[TRANSACTIONTYPE]) VALUES (@P1,'NT9600',5,0)", LibraryFixture.Company)
            Dim toDelete = nominals.Nominal("NT9600")
            toDelete.MarkDeleted()
            Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(toDelete))
            Assert.Contains(3706, ErrorNumbers(nominals))
            Assert.True(nominals.IdOfNominal("NT9600") > 0)
        End Using
    End Sub

    <Fact>
    Public Sub IndexValuesCannotRepeatChangeOrBeDeletedAlone()
        _fixture.Execute(Db, "INSERT INTO [M_KEYS] ([KEYNAME],[TITLE],[KEYLEDGER]) VALUES ('NTTAG','Tag','N')")
        Using nominals = NewNominals()
            Dim twice = NewNominal(nominals, "NT9700", "Twice")
            ' Two index items with the same name and value make the whole save fail with 3704.
            ' Neither the nominal nor its indices are written.
            For Each value In {"X", "X"}
                Dim index = twice.AssocList(DataTypes.PSFDT_NOMINDEX).AddNew()
                index.SetValue(PSFCI_NominalIndex.FieldIndices.ciName, "NTTAG")
                index.SetValue(PSFCI_NominalIndex.FieldIndices.ciValue, value)
            Next
            Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(twice))
            Assert.Contains(3704, ErrorNumbers(nominals))
            Assert.Equal(Integer.MinValue, nominals.IdOfNominal("NT9700"))

            Dim noName = NewNominal(nominals, "NT9701", "No name")
            ' An index item with a value but no name is refused with 1235.
            noName.AssocList(DataTypes.PSFDT_NOMINDEX).AddNew().SetValue(PSFCI_NominalIndex.FieldIndices.ciValue, "X")
            Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(noName))
            Assert.Contains(1235, ErrorNumbers(nominals))

            Dim once = NewNominal(nominals, "NT9702", "Once")
            Dim tag = once.AssocList(DataTypes.PSFDT_NOMINDEX).AddNew()
            tag.SetValue(PSFCI_NominalIndex.FieldIndices.ciName, "NTTAG")
            tag.SetValue(PSFCI_NominalIndex.FieldIndices.ciValue, "A")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(once))
            Dim saved = nominals.Nominal("NT9702").AssocList(DataTypes.PSFDT_NOMINDEX)
            saved.Item(0).SetValue(PSFCI_NominalIndex.FieldIndices.ciValue, "B")
            ' A saved index item cannot be changed or deleted on its own; both attempts report
            ' 3705. A change to the nominal itself still saves with its unchanged index, as the
            ' first test shows.
            Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(saved.Item(0)))
            Assert.Contains(3705, ErrorNumbers(nominals))
            saved.Item(0).MarkDeleted()
            Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(saved.Item(0)))
            Assert.Contains(3705, ErrorNumbers(nominals))
        End Using
    End Sub

    <Fact>
    Public Sub AnalysisCodesMustBeUniqueAndNumberedOneToTen()
        Using nominals = NewNominals()
            Dim first = nominals.AnalysisCodeList().AddNew()
            first.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciCode, 7)
            first.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciTitle, "Project")
            Assert.Equal(StatusUpdateResult.OK, nominals.UpdateData(first))
            Try
                Dim again = nominals.AnalysisCodeList().AddNew()
                again.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciCode, 7)
                ' A second analysis code numbered 7 is refused with 3701. The numbers used
                ' elsewhere (7, 8 and 9) are accepted, while 11 is refused with 1238.
                Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(again))
                Assert.Contains(3701, ErrorNumbers(nominals))

                Dim outOfRange = nominals.AnalysisCodeList().AddNew()
                outOfRange.SetValue(PSFCI_NominalAnalysis.FieldIndices.ciCode, 11)
                Assert.Equal(StatusUpdateResult.FatalError, nominals.UpdateData(outOfRange))
                Assert.Contains(1238, ErrorNumbers(nominals))
            Finally
                ' Analysis code 7 is deleted even when an assertion fails, so other tests can use
                ' it. The delete's result is not checked.
                Dim toDelete = nominals.AnalysisCode(7)
                toDelete.MarkDeleted()
                nominals.UpdateData(toDelete)
            End Try
        End Using
    End Sub

End Class
