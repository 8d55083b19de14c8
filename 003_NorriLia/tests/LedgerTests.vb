''' <summary>
''' Exercises the ledger business object against the shared library fixture: creating a ledger with
''' a comment, payment-term profiles and userfield definitions, changing and deleting them, reading
''' titles, types and lists, and checking whether a ledger is in use. Supporting rows such as
''' nominals, userfields and accounts are inserted straight into the database with the fixture's SQL
''' helpers, and direct counts confirm what each save removed. Each test builds its own ledgers
''' object on the shared session and uses ledger codes starting with LT, so lists filtered on LT%
''' may also hold ledgers from other tests. Refusals are checked by a FatalError result together
''' with a specific error number.
''' </summary>
<Collection("Library")>
Public Class LedgerTests

    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' Each test gets its own ledgers object bound to the fixture's session and disposes it with
    ''' Using.
    ''' </summary>
    Private Function NewLedgers() As IPSFBO_Ledgers
        Dim ledgers As IPSFBO_Ledgers = New PSFBO_Ledgers()
        ledgers.SetSession(_fixture.Session)
        Return ledgers
    End Function


    ''' <summary>
    ''' A nominal the payment-term profiles can name as their discount nominal, and a userfield.
    ''' </summary>
    Private Function AddNominalAndUserfield(nominal As String, userfield As String) As Integer
        ' Inserts a nominal in the fixture company that is open for input, then a userfield. The
        ' userfield's id is read back by title, so each test passes its own title (LTUF1, LTUF6).
        Dim db = LibraryFixture.Database
        _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED],[TYPE],[DETAILSTATUS]) VALUES (@P1,@P2,'Discounts',0,'Y','N','O')", nominal, LibraryFixture.Company)
        _fixture.Execute(db, "INSERT INTO [M_USERFIELDS] ([TITLE],[DATA_TYPE],[DESCRIPTION]) VALUES (@P1,1,'Region')", userfield)
        Return CInt(_fixture.Scalar(db, "SELECT [ID] FROM [M_USERFIELDS] WHERE [TITLE]=@P1", userfield))
    End Function

    Private Shared Function NewLedger(ledgers As IPSFBO_Ledgers, code As String) As IPSFNetDataItem
        ' The filter 1=0 matches no rows, so AddNew starts from an empty list without loading
        ' existing ledgers.
        Dim ledger = ledgers.LedgerList("1=0").AddNew()
        ledger.SetValue(PSFCI_Ledger.FieldIndices.ciLedger, code)
        ledger.SetValue(PSFCI_Ledger.FieldIndices.ciTitle, "Ledger " & code)
        ledger.SetValue(PSFCI_Ledger.FieldIndices.ciType, "S")
        Return ledger
    End Function

    Private Shared Sub AddProfile(ledger As IPSFNetDataItem, profile As String, nominal As String)
        ' Adds a payment-term profile with one month and 30 days. The tests pass a discount
        ' nominal seeded by AddNominalAndUserfield.
        Dim terms = ledger.AssocList(DataTypes.PSFDT_ACCTTERMS).AddNew()
        terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciProfile, profile)
        terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciTitle, "Profile " & profile)
        terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciTerms, "O")
        terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciTermType, "N")
        terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciTermMonths, 1)
        terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciTermDays, 30)
        terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciWriteoffType, "P")
        terms.SetValue(PSFCI_AccountTerm.FieldIndices.ciDiscountNominal, nominal)
    End Sub

    <Fact>
    Public Sub CreateChangeAndDeleteALedgerWithProfilesAndUserfields()
        Dim db = LibraryFixture.Database
        Dim userfieldId = AddNominalAndUserfield("LTN1", "LTUF1")
        Using ledgers = NewLedgers()
            Dim ledger = NewLedger(ledgers, "LT1")
            ' The comment is a single associated item, set through AssocItem, while profiles and
            ' definitions are lists.
            ledger.AssocItem(DataTypes.PSFDT_COMMENT).SetValue(PSFCI_Comment.FieldIndices.ciCommText, "Ledger comment")
            AddProfile(ledger, "NET30", "LTN1")
            Dim definition = ledger.AssocList(DataTypes.PSFDT_LEDGERUFDEFN).AddNew()
            definition.SetValue(PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldId, userfieldId)
            definition.SetValue(PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldPos, 1)
            definition.SetValue(PSFCI_LedgerUFDefn.FieldIndices.ciMandatory, True)
            ' One UpdateData saves the ledger together with its comment, profile and userfield
            ' definition.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, ledgers.UpdateData(ledger))

            Dim read = ledgers.Ledger("LT1")
            Assert.Equal("Ledger LT1", read.Value(PSFCI_Ledger.FieldIndices.ciTitle))
            ' NewLedger never sets the input flag, yet it reads back as Y after the save.
            Assert.Equal("Y", read.Value(PSFCI_Ledger.FieldIndices.ciInputAllowed))
            Assert.Equal("Ledger comment", read.AssocItem(DataTypes.PSFDT_COMMENT).Value(PSFCI_Comment.FieldIndices.ciCommText))
            Dim profiles = read.AssocList(DataTypes.PSFDT_ACCTTERMS)
            Assert.Equal(1, profiles.Count)
            Assert.Equal("Profile NET30", profiles.Item(0).Value(PSFCI_AccountTerm.FieldIndices.ciTitle))
            Assert.Equal(30, profiles.Item(0).Value(PSFCI_AccountTerm.FieldIndices.ciTermDays))
            Dim definitions = read.AssocList(DataTypes.PSFDT_LEDGERUFDEFN)
            Assert.Equal(1, definitions.Count)
            Assert.Equal(True, definitions.Item(0).Value(PSFCI_LedgerUFDefn.FieldIndices.ciMandatory))

            ' Change the title, the profile's days and the definition's position; add a profile.
            read.SetValue(PSFCI_Ledger.FieldIndices.ciTitle, "Sales ledger")
            profiles.Item(0).SetValue(PSFCI_AccountTerm.FieldIndices.ciTermDays, 45)
            definitions.Item(0).SetValue(PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldPos, 2)
            AddProfile(read, "NET60", "LTN1")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, ledgers.UpdateData(read))
            ' The ledger is read again by its numeric id, which exercises the id overload of
            ' Ledger.
            Dim changed = ledgers.Ledger(CInt(read.Value(PSFCI_Ledger.FieldIndices.ciId)))
            Assert.Equal("Sales ledger", changed.Value(PSFCI_Ledger.FieldIndices.ciTitle))
            Assert.Equal(2, changed.AssocList(DataTypes.PSFDT_ACCTTERMS).Count)
            ' FindItem picks the profile by code, so the check does not depend on the order of the
            ' profiles.
            Assert.Equal(45, changed.AssocList(DataTypes.PSFDT_ACCTTERMS).FindItem(PSFCI_AccountTerm.FieldIndices.ciProfile, "NET30").Value(PSFCI_AccountTerm.FieldIndices.ciTermDays))
            Assert.Equal(2, changed.AssocList(DataTypes.PSFDT_LEDGERUFDEFN).Item(0).Value(PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldPos))

            ' Remove the NET60 profile and the userfield definition.
            changed.AssocList(DataTypes.PSFDT_ACCTTERMS).FindItem(PSFCI_AccountTerm.FieldIndices.ciProfile, "NET60").MarkDeleted()
            changed.AssocList(DataTypes.PSFDT_LEDGERUFDEFN).Item(0).MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, ledgers.UpdateData(changed))
            ' Profiles are stored in D_NAMETERMS by ledger code; after NET60 is removed, one row
            ' is left.
            Assert.Equal(1, _fixture.Scalar(db, "SELECT COUNT(*) FROM [D_NAMETERMS] WHERE [LEDGER]='LT1'"))
            Assert.Equal(0, _fixture.Scalar(db, "SELECT COUNT(*) FROM [M_LEDGERUSERFIELDS] WHERE [USERFIELD_ID]=@P1", userfieldId))

            ' Deleting the ledger takes its profiles, accounts and comment with it.
            Dim ledgerId = CInt(changed.Value(PSFCI_Ledger.FieldIndices.ciId))
            ' An account row is inserted directly so that the ledger delete has an account to
            ' remove along with the profiles and the comment.
            _fixture.Execute(db, "INSERT INTO [M_ACCOUNT] ([LEDGER],[LEDGER_ID],[ACCOUNT],[TITLE]) VALUES ('LT1',@P1,'LTA1','Account')", ledgerId)
            Dim toDelete = ledgers.Ledger("LT1")
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, ledgers.UpdateData(toDelete))
            ' Once the ledger is deleted, CheckLedger reports DoesNotExist for its code.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, ledgers.CheckLedger("LT1"))
            Assert.Equal(0, _fixture.Scalar(db, "SELECT COUNT(*) FROM [D_NAMETERMS] WHERE [LEDGER]='LT1'"))
            Assert.Equal(0, _fixture.Scalar(db, "SELECT COUNT(*) FROM [M_ACCOUNT] WHERE [LEDGER]='LT1'"))
            Assert.Equal(0, _fixture.Scalar(db, "SELECT COUNT(*) FROM [M_COMMENTS] WHERE [COMMTEXT]='Ledger comment'"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadLedgersListsChecksAndTitles()
        Dim db = LibraryFixture.Database
        Using ledgers = NewLedgers()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, ledgers.UpdateData(NewLedger(ledgers, "LT2")))
            Dim closed = NewLedger(ledgers, "LT3")
            ' LT3 is saved with input not allowed, so it can be told apart in the posting list
            ' below.
            closed.SetValue(PSFCI_Ledger.FieldIndices.ciInputAllowed, "N")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, ledgers.UpdateData(closed))

            Assert.Equal("Ledger LT2", ledgers.LedgerTitle("LT2"))
            ' An unknown code gives an empty title, not an error.
            Assert.Equal(String.Empty, ledgers.LedgerTitle("LTX"))
            Assert.Equal("S", ledgers.Type("LT2"))
            Dim ledgerId = CInt(ledgers.Ledger("LT2").Value(PSFCI_Ledger.FieldIndices.ciId))
            Assert.Equal("LT2", ledgers.Ledger(ledgerId).Value(PSFCI_Ledger.FieldIndices.ciLedger))

            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.NotInUse, ledgers.CheckLedger("LT2"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.NotInUse, ledgers.CheckLedger(ledgerId))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, ledgers.CheckLedger("LTX"))
            ' A nominal tied to LT2 by both code and id turns both CheckLedger overloads from
            ' NotInUse to DefinitelyInUse.
            _fixture.Execute(db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[LEDGER],[LEDGER_ID]) VALUES ('LTN2',@P1,'LT2',@P2)", LibraryFixture.Company, ledgerId)
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, ledgers.CheckLedger("LT2"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, ledgers.CheckLedger(ledgerId))

            Dim codes As New List(Of String)
            For Each item As IPSFNetDataItem In ledgers.LedgerList("[LEDGER] LIKE 'LT%'", "[LEDGER] DESC")
                codes.Add(CStr(item.Value(PSFCI_Ledger.FieldIndices.ciLedger)))
            Next
            ' Other tests may have created LT ledgers on the shared database, so only LT2 and LT3
            ' are kept before checking the descending order.
            Assert.Equal({"LT3", "LT2"}, codes.Where(Function(c) c = "LT2" OrElse c = "LT3"))
            ' Only ledgers open for input are listed for posting.
            codes.Clear()
            For Each item As IPSFNetDataItem In ledgers.LedgerList("[LEDGER] LIKE 'LT%'", String.Empty, SecurityAccessFilter.PostOnly)
                codes.Add(CStr(item.Value(PSFCI_Ledger.FieldIndices.ciLedger)))
            Next
            Assert.Contains("LT2", codes)
            Assert.DoesNotContain("LT3", codes)
            ' Ledgers whose view role the user does not hold are not listed for viewing.
            _fixture.Execute(db, "UPDATE [M_LEDGER] SET [ROLE_VIEW]='LTSECRET' WHERE [LEDGER]='LT3'")
            codes.Clear()
            For Each item As IPSFNetDataItem In ledgers.LedgerList("[LEDGER] LIKE 'LT%'", String.Empty, SecurityAccessFilter.ViewOnly)
                codes.Add(CStr(item.Value(PSFCI_Ledger.FieldIndices.ciLedger)))
            Next
            Assert.Contains("LT2", codes)
            Assert.DoesNotContain("LT3", codes)
        End Using
    End Sub

    <Fact>
    Public Sub ALedgerCodeInUseOrInvalidIsRefused()
        Using ledgers = NewLedgers()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, ledgers.UpdateData(NewLedger(ledgers, "LT4")))
            ' Saving a second ledger with the code LT4 is refused with 3100.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, ledgers.UpdateData(NewLedger(ledgers, "LT4")))
            Assert.Contains(3100, ErrorNumbers(ledgers))

            ' A code containing a space is refused with 1066.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, ledgers.UpdateData(NewLedger(ledgers, "LT 5")))
            Assert.Contains(1066, ErrorNumbers(ledgers))
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateOrUnknownUserfieldsAndDuplicateProfilesAreRefused()
        Dim userfieldId = AddNominalAndUserfield("LTN6", "LTUF6")
        Using ledgers = NewLedgers()
            Dim ledger = NewLedger(ledgers, "LT6")
            ' Two definitions naming the same userfield are refused with 1222.
            For i = 1 To 2
                ledger.AssocList(DataTypes.PSFDT_LEDGERUFDEFN).AddNew().SetValue(PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldId, userfieldId)
            Next
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, ledgers.UpdateData(ledger))
            Assert.Contains(1222, ErrorNumbers(ledgers))

            ' The code LT6 is reused because none of the refused saves wrote a ledger, which the
            ' final CheckLedger confirms.
            ledger = NewLedger(ledgers, "LT6")
            ' Userfield id 999999 is taken to be absent, so the save is refused with 1223.
            ledger.AssocList(DataTypes.PSFDT_LEDGERUFDEFN).AddNew().SetValue(PSFCI_LedgerUFDefn.FieldIndices.ciUserFieldId, 999999)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, ledgers.UpdateData(ledger))
            Assert.Contains(1223, ErrorNumbers(ledgers))

            ledger = NewLedger(ledgers, "LT6")
            ' Two profiles sharing the code DUP are refused with 1288.
            AddProfile(ledger, "DUP", "LTN6")
            AddProfile(ledger, "DUP", "LTN6")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, ledgers.UpdateData(ledger))
            Assert.Contains(1288, ErrorNumbers(ledgers))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, ledgers.CheckLedger("LT6"))
        End Using
    End Sub

    <Fact>
    Public Sub ALedgerWithNominalsIsNotDeleted()
        Using ledgers = NewLedgers()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, ledgers.UpdateData(NewLedger(ledgers, "LT7")))
            ' This nominal names the ledger only by code, without a ledger id, and that alone
            ' blocks the delete with 3102 and leaves the ledger in place.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[LEDGER]) VALUES ('LTN7',@P1,'LT7')", LibraryFixture.Company)
            Dim ledger = ledgers.Ledger("LT7")
            ledger.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, ledgers.UpdateData(ledger))
            Assert.Contains(3102, ErrorNumbers(ledgers))
            Assert.NotEqual(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, ledgers.CheckLedger("LT7"))
        End Using
    End Sub

End Class
