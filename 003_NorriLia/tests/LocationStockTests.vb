Imports StatusUpdateResult = NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult

''' <summary>
''' Locations, contacts and stock live in the tables of the application mode: these tests run the
''' session in purchasing mode (MP_/DP_ tables) and put it back to accounts mode afterwards.
''' </summary>
<Collection("Library")>
Public Class LocationStockTests
    Implements IDisposable

    ''' <summary>
    ''' Db names the company database, whose MP_, DP_ and DD_ tables the tests seed and check
    ''' directly with SQL, bypassing the business objects.
    ''' </summary>
    Private Const Db As String = LibraryFixture.Database
    ''' <summary>
    ''' One fixture serves every test class of the Library collection, so rows written here stay for
    ''' later tests, and the session's mode is shared state.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
        ' xUnit builds a new instance for each test, so each test starts in purchasing mode; the
        ' assembly runs its tests one at a time, so no other test sees the switched mode.
        _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Puts the shared session back to accounts mode after every test, also after tests that
        ' switched to distribution mode part-way.
        _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC
    End Sub

    ''' <summary>
    ''' Each test makes a fresh object bound to the fixture's session; tests that change the mode
    ''' make another one after the change.
    ''' </summary>
    Private Function NewLocations() As IPSFBO_Locations
        Dim locations As IPSFBO_Locations = New PSFBO_Locations()
        locations.SetSession(_fixture.Session)
        Return locations
    End Function

    Private Function NewStock() As IPSFBO_Stock
        Dim stock As IPSFBO_Stock = New PSFBO_Stock()
        stock.SetSession(_fixture.Session)
        Return stock
    End Function

    Private Shared Function NewLocation(locations As IPSFBO_Locations, code As String, account As String, title As String) As IPSFNetDataItem
        ' The empty-filter list only hosts the new item, which is saved by passing it to
        ' UpdateData.
        Dim item = locations.LocationList(String.Empty).AddNew()
        item.SetValue(PSFCI_Location.FieldIndices.ciLocation, code)
        item.SetValue(PSFCI_Location.FieldIndices.ciAccount, account)
        item.SetValue(PSFCI_Location.FieldIndices.ciTitle, title)
        Return item
    End Function

    Private Shared Function AddContact(location As IPSFNetDataItem, code As String, forenames As String, surname As String) As IPSFNetDataItem
        ' The contact goes into the location's associated contact list, so saving the location
        ' saves its new contacts too.
        Dim contact = location.AssocList(DataTypes.PSFDT_CONTACT).AddNew()
        contact.SetValue(PSFCI_Contact.FieldIndices.ciContactCode, code)
        contact.SetValue(PSFCI_Contact.FieldIndices.ciForenames, forenames)
        contact.SetValue(PSFCI_Contact.FieldIndices.ciSurname, surname)
        Return contact
    End Function


    <Fact>
    Public Sub CreateChangeAndDeleteALocationWithItsContacts()
        Using locations = NewLocations()
            Dim added = NewLocation(locations, "LSDEPOT", "", "Depot")
            added.SetValue(PSFCI_Location.FieldIndices.ciDeliveryAddress, "1 Quay Street")
            ' The contact is saved in the same UpdateData as its new location.
            AddContact(added, "JANES", "Jane", "Smith")
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(added))
            Assert.Equal(0, locations.Errors.ErrorCount)
            ' Saving fills in fields the caller left unset: in purchasing mode the location type
            ' comes back as SUPPLIERS on the item that was saved.
            Assert.Equal("SUPPLIERS", added.Value(PSFCI_Location.FieldIndices.ciLocationType))

            Dim read = locations.Location("LSDEPOT")
            Assert.Equal("Depot", read.Value(PSFCI_Location.FieldIndices.ciTitle))
            Assert.Equal("1 Quay Street", read.Value(PSFCI_Location.FieldIndices.ciDeliveryAddress))
            ' Checks the table itself: in purchasing mode the row lands in MP_LOCATION.
            Assert.Equal(1L, CLng(_fixture.Scalar(Db, "SELECT COUNT(*) FROM [MP_LOCATION] WHERE [LOCATION]='LSDEPOT'")))
            Assert.Equal("Smith", locations.Contact("LSDEPOT", "JANES").Value(PSFCI_Contact.FieldIndices.ciSurname))

            read.SetValue(PSFCI_Location.FieldIndices.ciTitle, "Main depot")
            ' The location is read back with its one contact; changing it and adding a second
            ' before one save updates and inserts contacts together.
            Dim contacts = read.AssocList(DataTypes.PSFDT_CONTACT)
            Assert.Equal(1, contacts.Count)
            contacts.Item(0).SetValue(PSFCI_Contact.FieldIndices.ciTelephone, "555 0101")
            AddContact(read, "TOMB", "Tom", "Brown")
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(read))
            Assert.Equal("Main depot", locations.Location("LSDEPOT").Value(PSFCI_Location.FieldIndices.ciTitle))
            Assert.Equal("555 0101", locations.Contact("LSDEPOT", "JANES").Value(PSFCI_Contact.FieldIndices.ciTelephone))

            Dim withContacts = locations.Location("LSDEPOT")
            ' FindItem looks up the contact by code in the loaded list; deleting it and saving the
            ' parent removes only that contact, leaving one.
            Dim tom = withContacts.AssocList(DataTypes.PSFDT_CONTACT).FindItem(PSFCI_Contact.FieldIndices.ciContactCode, "TOMB")
            tom.MarkDeleted()
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(withContacts))
            Assert.Equal(1, locations.Location("LSDEPOT").AssocList(DataTypes.PSFDT_CONTACT).Count)

            ' Deleting the depot deletes its sub-location and the sub-location's contacts too.
            Dim bay = NewLocation(locations, "LSBAY", "", "Bay")
            ' Setting the parent makes LSBAY a sub-location of LSDEPOT, which the cascading delete
            ' below relies on.
            bay.SetValue(PSFCI_Location.FieldIndices.ciParent, "LSDEPOT")
            AddContact(bay, "BAYK", "Kim", "Bay")
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(bay))

            Dim toDelete = locations.Location("LSDEPOT")
            toDelete.MarkDeleted()
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(toDelete))
            ' Both locations are gone when the depot alone is marked deleted.
            Assert.Equal(0, locations.LocationList("[LOCATION] IN ('LSDEPOT','LSBAY')").Count)
            ' The contacts of both the depot and the bay are also removed from DP_CONTACT, not
            ' only from what the object returns.
            Assert.Equal(0L, CLng(_fixture.Scalar(Db, "SELECT COUNT(*) FROM [DP_CONTACT] WHERE [LOCATION] IN ('LSDEPOT','LSBAY')")))
        End Using
    End Sub

    <Fact>
    Public Sub LocationAndContactCodesAreGenerated()
        Using locations = NewLocations()
            For Each title In {"First", "Second", "Third"}
                ' A blank code is derived from the account: the first save takes LSGEN itself and
                ' later ones get a counter, so the three titles receive LSGEN, LSGEN(2) and
                ' LSGEN(3).
                Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(NewLocation(locations, "", "LSGEN", title)))
            Next
            ' With neither a code nor an account the location gets the code NEWLOCN, as read back
            ' below.
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(NewLocation(locations, "", "", "No account")))

            ' Sorting by title (First, Second, Third) matches the order of saving, so each
            ' position shows the code handed out at that save.
            Dim list = locations.LocationList("[ACCOUNT]='LSGEN'", "[TITLE]")
            Assert.Equal(3, list.Count)
            Assert.Equal("LSGEN", list.Item(0).Value(PSFCI_Location.FieldIndices.ciLocation))
            Assert.Equal("LSGEN(2)", list.Item(1).Value(PSFCI_Location.FieldIndices.ciLocation))
            Assert.Equal("LSGEN(3)", list.Item(2).Value(PSFCI_Location.FieldIndices.ciLocation))
            Assert.Equal("No account", locations.Location("NEWLOCN").Value(PSFCI_Location.FieldIndices.ciTitle))

            Dim withContacts = locations.Location("LSGEN")
            ' Two contacts with equal names and no code in one save: the second gets the first
            ' one's generated code with (2) appended.
            AddContact(withContacts, "", "Jane", "Smith")
            AddContact(withContacts, "", "Jane", "Smith")
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(withContacts))
            Assert.Equal("Smith", locations.Contact("LSGEN", "JANES").Value(PSFCI_Contact.FieldIndices.ciSurname))
            Assert.Equal("Smith", locations.Contact("LSGEN", "JANES(2)").Value(PSFCI_Contact.FieldIndices.ciSurname))
        End Using
    End Sub

    <Fact>
    Public Sub ReadLocationsByListAccountAndMode()
        ' Ledger, account and nominal are written straight to the tables; the nominal's
        ' INSERT...SELECT takes LEDGER_ID from the ledger row, so the ledger must go in first.
        _fixture.Execute(Db, "INSERT INTO [M_LEDGER] ([LEDGER],[TITLE],[TYPE],[INPUTALLOWED]) VALUES ('LSLED','Suppliers','P','Y')")
        _fixture.Execute(Db, "INSERT INTO [M_ACCOUNT] ([LEDGER],[ACCOUNT],[TITLE],[INPUTALLOWED]) VALUES ('LSLED','LSA1','Supplier one','Y')")
        _fixture.Execute(Db, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[TITLE],[LEDGER],[LEDGER_ID],[INPUTALLOWED],[TYPE]) SELECT 'LSNOM',@P1,'Creditors','LSLED',[ID],'Y','T' FROM [M_LEDGER] WHERE [LEDGER]='LSLED'", LibraryFixture.Company)
        Using locations = NewLocations()
            ' The blank title is left for the save to fill: the location is read back with the
            ' title of account LSA1.
            Dim supplier = NewLocation(locations, "LSSUP1", "LSA1", "")
            supplier.SetValue(PSFCI_Location.FieldIndices.ciNominal, "LSNOM")
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(supplier))
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(NewLocation(locations, "LSSUP2", "", "Second")))

            Assert.Equal("Supplier one", locations.Location("LSSUP1").Value(PSFCI_Location.FieldIndices.ciTitle))
            ' LocnFromAccount maps a ledger and account to the location that uses them, and gives
            ' an empty string when none does.
            Assert.Equal("LSSUP1", locations.LocnFromAccount("LSLED", "LSA1"))
            Assert.Equal(String.Empty, locations.LocnFromAccount("LSLED", "LSA9"))
            ' Sorted by code descending, LSSUP2 comes first and LSSUP1, with the nominal it was
            ' saved with, second.
            Dim list = locations.LocationList("[LOCATION] LIKE 'LSSUP%'", "[LOCATION] DESC")
            Assert.Equal(2, list.Count)
            Assert.Equal("LSSUP2", list.Item(0).Value(PSFCI_Location.FieldIndices.ciLocation))
            Assert.Equal("LSNOM", list.Item(1).Value(PSFCI_Location.FieldIndices.ciNominal))
        End Using

        ' Sales mode reads the sales locations (MS_LOCATION), which hold none of these.
        _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST
        ' A new object is made after the switch to distribution mode; Dispose puts the session
        ' back to accounts mode afterwards.
        Using locations = NewLocations()
            Assert.Equal(0, locations.LocationList("[LOCATION] LIKE 'LSSUP%'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub SavingALocationRefusesUsedOrBadCodesAndUnknownNominals()
        Using locations = NewLocations()
            ' The first save must succeed so that the code is already taken for the next one.
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(NewLocation(locations, "LSUSED", "", "Used")))

            ' ErrorNumbers reports the messages of the last call only, so each check looks at the
            ' refusal just made.
            Assert.Equal(StatusUpdateResult.FatalError, locations.UpdateData(NewLocation(locations, "LSUSED", "", "Again")))
            Assert.Contains(1260, ErrorNumbers(locations))
            ' A blank inside the code is refused with its own message.
            Assert.Equal(StatusUpdateResult.FatalError, locations.UpdateData(NewLocation(locations, "LS USED", "", "Blank in code")))
            Assert.Contains(3201, ErrorNumbers(locations))
            Dim noNominal = NewLocation(locations, "LSNONOM", "", "No nominal")
            ' LSNOSUCH has no M_NOMINAL row, so the save is refused.
            noNominal.SetValue(PSFCI_Location.FieldIndices.ciNominal, "LSNOSUCH")
            Assert.Equal(StatusUpdateResult.FatalError, locations.UpdateData(noNominal))
            Assert.Contains(3202, ErrorNumbers(locations))

            Dim withContact = locations.Location("LSUSED")
            AddContact(withContact, "ANNA", "Anna", "Lee")
            Assert.Equal(StatusUpdateResult.OK, locations.UpdateData(withContact))
            Dim again = locations.Location("LSUSED")
            ' A second contact with a code the location already has is refused, even with
            ' different names.
            AddContact(again, "ANNA", "Ann", "Lee")
            Assert.Equal(StatusUpdateResult.FatalError, locations.UpdateData(again))
            Assert.Contains(1261, ErrorNumbers(locations))

            ' A purchasing document names the location as its account.
            _fixture.Execute(Db, "INSERT INTO [MP_DOCUMENT] ([ACCOUNT]) VALUES ('LSUSED')")
            ' With a purchasing document naming LSUSED as its account, deleting the location is
            ' refused and its row is still listed afterwards.
            Dim toDelete = locations.Location("LSUSED")
            toDelete.MarkDeleted()
            Assert.Equal(StatusUpdateResult.FatalError, locations.UpdateData(toDelete))
            Assert.Contains(1259, ErrorNumbers(locations))
            Assert.Equal(1, locations.LocationList("[LOCATION]='LSUSED'").Count)
        End Using
    End Sub

    Private Sub InsertStock()
        ' Two tests call this and the database outlives each test, so only the first caller
        ' inserts; checking LSBOLT alone is enough because all rows go in together.
        If CLng(_fixture.Scalar(Db, "SELECT COUNT(*) FROM [MP_STOCKTYPE] WHERE [STOCKTYPE]='LSBOLT'")) > 0 Then Return
        _fixture.Execute(Db, "INSERT INTO [MP_STOCKTYPE] ([STOCKTYPE],[TITLE],[UNIT],[NODE]) VALUES ('LSBOLT','Bolts','BOX','HARDWARE'),('LSNUT','Nuts','BAG','HARDWARE')")
        Dim item = "INSERT INTO [DP_STOCKITEM] ([STOCKTYPE],[STOCKITEM],[TITLE],[UNIT],[ITEMSPERBATCH],[LEDGER],[ACCOUNT],[PRICE]) VALUES (@P1,@P2,@P3,@P4,@P5,@P6,@P7,@P8)"
        ' B20 belongs to ledger LSLEDS and account LSACME with 50 per batch; B10 to account
        ' LSOTHER with 100 per batch at price 1.25.
        _fixture.Execute(Db, item, "LSBOLT", "B20", "Bolt 20mm", "EACH", 50D, "LSLEDS", "LSACME", 2.5D)
        _fixture.Execute(Db, item, "LSBOLT", "B10", "Bolt 10mm", "EACH", 100D, "LSLEDS", "LSOTHER", 1.25D)
        Dim split = "INSERT INTO [DD_STOCKNOMSPLIT] ([STOCKTYPE],[STOCKITEM],[ITEMTYPE],[COMPANYCODE],[NOMINAL],[RATE]) VALUES ('LSBOLT','B10',@P1,@P2,@P3,@P4)"
        ' B10 gets two purchase splits (ITEMTYPE P) of 60 and 40 and one sales split of 100, so a
        ' reader's filtering by item type shows in the count.
        _fixture.Execute(Db, split, "P", LibraryFixture.Company, "LSN1", 60D)
        _fixture.Execute(Db, split, "P", LibraryFixture.Company, "LSN2", 40D)
        _fixture.Execute(Db, split, "S", LibraryFixture.Company, "LSN3", 100D)
    End Sub

    <Fact>
    Public Sub ReadStockTypesItemsAndNominalSplits()
        InsertStock()
        Using stock = NewStock()
            Dim bolts = stock.StockType("LSBOLT")
            Assert.Equal("Bolts", bolts.Value(PSFCI_StockType.FieldIndices.ciTitle))
            ' The id from the read by code feeds the by-id overload, which must give the same type
            ' back.
            Dim boltsId = CInt(bolts.Value(PSFCI_StockType.FieldIndices.ciId))
            Assert.Equal("LSBOLT", stock.StockType(boltsId).Value(PSFCI_StockType.FieldIndices.ciStockType))
            ' Both hardware types, code descending: LSNUT before LSBOLT.
            Dim types = stock.StockTypeList("[NODE]='HARDWARE'", "[STOCKTYPE] DESC")
            Assert.Equal(2, types.Count)
            Assert.Equal("LSNUT", types.Item(0).Value(PSFCI_StockType.FieldIndices.ciStockType))
            Assert.Equal(2, bolts.AssocList(DataTypes.PSFDT_STOCKITEM).Count)

            Dim bolt = stock.StockItem("LSBOLT", "B10")
            Assert.Equal("Bolt 10mm", bolt.Value(PSFCI_StockItem.FieldIndices.ciTitle))
            Assert.Equal(1.25D, CDec(bolt.Value(PSFCI_StockItem.FieldIndices.ciPrice)))
            Assert.Equal("Bolts", bolt.AssocItem(DataTypes.PSFDT_STOCKTYPE).Value(PSFCI_StockType.FieldIndices.ciTitle))
            Dim items = stock.StockItemList("[STOCKTYPE]='LSBOLT'")
            Assert.Equal(2, items.Count)
            ' B10 comes first though B20 was inserted first, so the list is not in insertion
            ' order.
            Assert.Equal("B10", items.Item(0).Value(PSFCI_StockItem.FieldIndices.ciStockItem))

            ' Purchasing reads only the purchase splits (ITEMTYPE P) of the item.
            Dim splits = bolt.AssocList(DataTypes.PSFDT_STOCKNOMSPLIT)
            Assert.Equal(2, splits.Count)
            ' Only the P rows come back: LSN1 at 60, then LSN2 at 40; the S row for LSN3 is left
            ' out.
            Assert.Equal("LSN1", splits.Item(0).Value(PSFCI_StockNomSplit.FieldIndices.ciNominal))
            Assert.Equal(40D, CDec(splits.Item(1).Value(PSFCI_StockNomSplit.FieldIndices.ciRate)))
        End Using
    End Sub

    <Fact>
    Public Sub LookUpStockCodesUnitsAndBatches()
        InsertStock()
        Using stock = NewStock()
            ' With blank ledger and account the test expects B10; with B20's ledger and account it
            ' expects B20; a type with no items gives an empty string.
            Assert.Equal("B10", stock.ItemFromType("LSBOLT", "", ""))
            Assert.Equal("B20", stock.ItemFromType("LSBOLT", "LSLEDS", "LSACME"))
            Assert.Equal(String.Empty, stock.ItemFromType("LSNUT", "", ""))
            Assert.True(stock.TypeExists("LSBOLT"))
            Assert.False(stock.TypeExists("LSSCREW"))
            Assert.True(stock.ItemExists("LSBOLT", "B20"))
            Assert.False(stock.ItemExists("LSNUT", "B20"))
            ' The type's unit (BOX) and the item's unit (EACH) are kept apart; the batch size
            ' belongs to the item, so asking with the type only gives 0.
            Assert.Equal("BOX", stock.Unit("LSBOLT"))
            Assert.Equal("EACH", stock.Unit("LSBOLT", "B20"))
            Assert.Equal(50D, stock.ItemsPerBatch("LSBOLT", "B20"))
            Assert.Equal(0D, stock.ItemsPerBatch("LSBOLT"))
        End Using

        ' Batches are kept for purchasing only.
        _fixture.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST
        Using stock = NewStock()
            ' In distribution mode the same item gives 0 items per batch.
            Assert.Equal(0D, stock.ItemsPerBatch("LSBOLT", "B20"))
        End Using
    End Sub

    <Fact>
    Public Sub StockUpdatesAreRefused()
        _fixture.Execute(Db, "INSERT INTO [MP_STOCKTYPE] ([STOCKTYPE],[TITLE]) VALUES ('LSFIXED','Fixed')")
        Using stock = NewStock()
            Dim fixedType = stock.StockType("LSFIXED")
            ' Saving an unchanged stock type returns OK; only a real change is refused.
            Assert.Equal(StatusUpdateResult.OK, stock.UpdateData(fixedType))

            fixedType.SetValue(PSFCI_StockType.FieldIndices.ciTitle, "Changed")
            Assert.Equal(StatusUpdateResult.FatalError, stock.UpdateData(fixedType))
            Assert.Contains(3303, ErrorNumbers(stock))
            ' The filter 1=0 gives an empty list that only hosts the new item.
            Dim newItem = stock.StockItemList("1=0").AddNew()
            newItem.SetValue(PSFCI_StockItem.FieldIndices.ciStockType, "LSFIXED")
            newItem.SetValue(PSFCI_StockItem.FieldIndices.ciStockItem, "F1")
            Assert.Equal(StatusUpdateResult.FatalError, stock.UpdateData(newItem))
            ' Neither the refused change nor the refused item reached the tables.
            Assert.Equal("Fixed", stock.StockType("LSFIXED").Value(PSFCI_StockType.FieldIndices.ciTitle))
            Assert.False(stock.ItemExists("LSFIXED", "F1"))
        End Using
    End Sub

End Class
