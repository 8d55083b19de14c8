''' <summary>
''' These tests cover indices and keylists against the fixture database. They build unsaved items
''' together with their child lists of values, keys and nested folders, save them with UpdateData,
''' and then check what reads back through the business objects or directly in the tables. Index
''' tests cover closed and open sets, value validation, value titles, and the refusal to change or
''' delete an index itself. Keylist tests cover keys kept inside folders, use checks and the error
''' numbers of refused saves. Each business object is bound to the shared fixture session before it
''' is used.
''' </summary>
<Collection("Library")>
Public Class IndexKeylistTests

    ''' <summary>
    ''' The shared "Library" collection fixture. It provides the session and the Scalar and Execute
    ''' helpers used to check tables directly.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture

    ''' <summary>
    ''' xUnit hands over the one fixture instance shared by the collection.
    ''' </summary>
    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' Returns a PSFBO_Indices that already carries the fixture session.
    ''' </summary>
    Private Function NewIndices() As IPSFBO_Indices
        Dim indices As IPSFBO_Indices = New PSFBO_Indices()
        indices.SetSession(_fixture.Session)
        Return indices
    End Function

    ''' <summary>
    ''' Returns a PSFBO_Keylists that already carries the fixture session.
    ''' </summary>
    Private Function NewKeylists() As IPSFBO_Keylists
        Dim keylists As IPSFBO_Keylists = New PSFBO_Keylists()
        keylists.SetSession(_fixture.Session)
        Return keylists
    End Function



    ''' <summary>
    ''' A new index of type N (KEYVALUE "C", a closed set, unless openSet) with the given values.
    ''' </summary>
    Private Function NewIndex(indices As IPSFBO_Indices, name As String, openSet As Boolean, ParamArray valueNames() As String) As IPSFNetDataItem
        ' The filter "1=0" matches no row, so the list starts empty. AddNew then yields a lone new
        ' index without loading the stored ones.
        Dim index = indices.IndexList("1=0").AddNew()
        index.SetValue(PSFCI_Index.FieldIndices.ciKeyName, name)
        index.SetValue(PSFCI_Index.FieldIndices.ciTitle, "Index " & name)
        ' Sets index type "N". KEYVALUE is written only for an open set ("O"); otherwise the
        ' closed-set default applies, which IsClosedSet confirms in the first test.
        index.SetValue(PSFCI_Index.FieldIndices.ciKeyLedger, "N")
        If openSet Then index.SetValue(PSFCI_Index.FieldIndices.ciKeyValue, "O")
        ' Each name becomes a child value titled "Value " plus the name. Repeated names are passed
        ' through as given, so refusal tests can send "TWO" twice.
        For Each valueName In valueNames
            Dim value = index.AssocList(DataTypes.PSFDT_INDEXVALUE).AddNew()
            value.SetValue(PSFCI_IndexValue.FieldIndices.ciKeyValue, valueName)
            value.SetValue(PSFCI_IndexValue.FieldIndices.ciTitle, "Value " & valueName)
        Next
        Return index
    End Function

    Private Function NewKeylist(keylists As IPSFBO_Keylists, name As String, ParamArray keyNames() As String) As IPSFNetDataItem
        ' The same "1=0" filter gives an empty list, so the new keylist is built without reading
        ' stored ones.
        Dim keylist = keylists.KeylistList("1=0").AddNew()
        keylist.SetValue(PSFCI_Keylist.FieldIndices.ciKeyList, name)
        keylist.SetValue(PSFCI_Keylist.FieldIndices.ciTitle, "Keylist " & name)
        For Each keyName In keyNames
            AddKey(keylist, keyName)
        Next
        Return keylist
    End Function

    ''' <summary>
    ''' Takes a keylist or a folder, since both hold a PSFDT_KEYLISTKEY list. The keylist number is
    ''' fixed at 7, which the first keylist test reads back.
    ''' </summary>
    Private Shared Function AddKey(parent As IPSFNetDataItem, keyName As String) As IPSFNetDataItem
        Dim key = parent.AssocList(DataTypes.PSFDT_KEYLISTKEY).AddNew()
        key.SetValue(PSFCI_KeylistKey.FieldIndices.ciKeyListKey, keyName)
        key.SetValue(PSFCI_KeylistKey.FieldIndices.ciTitle, "Key " & keyName)
        key.SetValue(PSFCI_KeylistKey.FieldIndices.ciKeylistNumber, 7)
        Return key
    End Function

    ''' <summary>
    ''' Covers the life of an index and its values: save, read back, validate and title values, then
    ''' edit the values and save a whole list.
    ''' </summary>
    <Fact>
    Public Sub CreateReadAndChangeAnIndexAndItsValues()
        Using indices = NewIndices()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, indices.UpdateData(NewIndex(indices, "IXA", False, "RED", "GREEN")))

            Dim read = indices.Index("IXA")
            Assert.Equal("Index IXA", read.Value(PSFCI_Index.FieldIndices.ciTitle))
            ' Values come back ordered GREEN then RED, although RED was added first. The edits
            ' below rely on that order.
            Assert.Equal({"GREEN", "RED"}, Values(read.AssocList(DataTypes.PSFDT_INDEXVALUE), PSFCI_IndexValue.FieldIndices.ciKeyValue))
            Assert.Equal({"IXA"}, Values(indices.IndexList("[KEYNAME]='IXA'"), PSFCI_Index.FieldIndices.ciKeyName))
            Assert.True(indices.IsClosedSet("IXA"))
            Assert.Equal("Value RED", indices.ValueTitle("IXA", "RED"))
            Assert.Equal(PSFBO_Indices_Base.IndexValueValid.IsValid, indices.ValidateIndexValue("IXA", "RED"))
            ' In a closed set, a value not in its list (BLUE) is IsInvalid. An index that does not
            ' exist gives IndexDoesNotExist instead.
            Assert.Equal(PSFBO_Indices_Base.IndexValueValid.IsInvalid, indices.ValidateIndexValue("IXA", "BLUE"))
            Assert.Equal(PSFBO_Indices_Base.IndexValueValid.IndexDoesNotExist, indices.ValidateIndexValue("IXNONE", "RED"))

            ' Rename RED, delete GREEN, add BLUE.
            Dim valueList = read.AssocList(DataTypes.PSFDT_INDEXVALUE)
            ' Because of the order above, item 1 is RED, which gets a new title, and item 0 is
            ' GREEN, which is deleted. BLUE is added in the same save.
            valueList.Item(1).SetValue(PSFCI_IndexValue.FieldIndices.ciTitle, "Crimson")
            valueList.Item(0).MarkDeleted()
            Dim blue = valueList.AddNew()
            blue.SetValue(PSFCI_IndexValue.FieldIndices.ciKeyValue, "BLUE")
            blue.SetValue(PSFCI_IndexValue.FieldIndices.ciTitle, "Value BLUE")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, indices.UpdateData(read))
            ' After the save the values are BLUE and RED, and GREEN is no longer valid.
            Assert.Equal({"BLUE", "RED"}, Values(indices.Index("IXA").AssocList(DataTypes.PSFDT_INDEXVALUE), PSFCI_IndexValue.FieldIndices.ciKeyValue))
            Assert.Equal("Crimson", indices.ValueTitle("IXA", "RED"))
            Assert.Equal(PSFBO_Indices_Base.IndexValueValid.IsInvalid, indices.ValidateIndexValue("IXA", "GREEN"))

            ' A list that holds the unchanged IXA and a new index saves the new one.
            Dim list = indices.IndexList("[KEYNAME]='IXA'")
            Dim listed = list.AddNew()
            listed.SetValue(PSFCI_Index.FieldIndices.ciKeyName, "IXL")
            listed.SetValue(PSFCI_Index.FieldIndices.ciTitle, "Listed")
            listed.SetValue(PSFCI_Index.FieldIndices.ciKeyLedger, "N")
            listed.SetValue(PSFCI_Index.FieldIndices.ciKeyValue, "O")
            ' UpdateData also takes a whole list. The unchanged IXA in it is not refused as a
            ' change, while the new IXL is stored.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, indices.UpdateData(list))
            Assert.Equal(1, indices.IndexList("[KEYNAME]='IXL'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub AnOpenSetIndexTakesAnyValue()
        Using indices = NewIndices()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, indices.UpdateData(NewIndex(indices, "IXB", True, "LISTED")))
            ' With KEYVALUE "O", IsClosedSet is False.
            Assert.False(indices.IsClosedSet("IXB"))
            Assert.Equal(PSFBO_Indices_Base.IndexValueValid.IsValid, indices.ValidateIndexValue("IXB", "ANYTHING"))
            ' An open set takes values outside its list, such as "ANYTHING" (8 characters). "MORE
            ' THAN 12 CHARS" (18 characters) is still refused as IsInvalid.
            Assert.Equal(PSFBO_Indices_Base.IndexValueValid.IsInvalid, indices.ValidateIndexValue("IXB", "MORE THAN 12 CHARS"))
            ' A value accepted by the open set but not in its list has an empty title.
            Assert.Equal(String.Empty, indices.ValueTitle("IXB", "ANYTHING"))
        End Using
    End Sub

    <Fact>
    Public Sub AnIndexOrValueThatExistsOrIsIncompleteIsRefused()
        Using indices = NewIndices()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, indices.UpdateData(NewIndex(indices, "IXC", False, "ONE")))

            ' Saving a second index named IXC fails with 2613.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, indices.UpdateData(NewIndex(indices, "IXC", False)))
            Assert.Contains(2613, ErrorNumbers(indices))

            ' The same value twice in a new index: the second is refused and the index is not kept.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, indices.UpdateData(NewIndex(indices, "IXF", False, "TWO", "TWO")))
            Assert.Contains(2614, ErrorNumbers(indices))
            ' The refused IXF left nothing behind, since validation reports the index itself as
            ' missing.
            Assert.Equal(PSFBO_Indices_Base.IndexValueValid.IndexDoesNotExist, indices.ValidateIndexValue("IXF", "TWO"))

            Dim existing = indices.Index("IXC")
            ' A value already stored on an existing index is refused with 2614, the same number as
            ' a value repeated within a new index.
            Dim again = existing.AssocList(DataTypes.PSFDT_INDEXVALUE).AddNew()
            again.SetValue(PSFCI_IndexValue.FieldIndices.ciKeyValue, "ONE")
            again.SetValue(PSFCI_IndexValue.FieldIndices.ciTitle, "One again")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, indices.UpdateData(existing))
            Assert.Contains(2614, ErrorNumbers(indices))

            ' The value item is saved on its own, not through its index. It has a key name and a
            ' title but no value, and gives exactly one error, 2603.
            Dim blank = indices.Index("IXC").AssocList(DataTypes.PSFDT_INDEXVALUE).AddNew()
            blank.SetValue(PSFCI_IndexValue.FieldIndices.ciKeyName, "IXC")
            blank.SetValue(PSFCI_IndexValue.FieldIndices.ciTitle, "No value")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, indices.UpdateData(blank))
            Assert.Equal({2603}, ErrorNumbers(indices))

            Dim badType = NewIndex(indices, "IXD", False)
            badType.SetValue(PSFCI_Index.FieldIndices.ciKeyLedger, "Q")
            ' An unknown index type "Q" is a RecoverableError, reported with 2601 alone.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, indices.UpdateData(badType))
            Assert.Equal({2601}, ErrorNumbers(indices))

            ' A closed set of accounts (type C) needs the ledger they come from.
            badType.SetValue(PSFCI_Index.FieldIndices.ciKeyLedger, "C")
            ' The same item retyped to "C", with no ledger set, is now fatal, with 2602.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, indices.UpdateData(badType))
            Assert.Equal({2602}, ErrorNumbers(indices))
        End Using
    End Sub

    <Fact>
    Public Sub ChangingOrDeletingAnIndexItselfIsRefused()
        Using indices = NewIndices()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, indices.UpdateData(NewIndex(indices, "IXE", False)))

            Dim changed = indices.Index("IXE")
            changed.SetValue(PSFCI_Index.FieldIndices.ciTitle, "Renamed")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, indices.UpdateData(changed))
            Assert.Equal({1039}, ErrorNumbers(indices))

            Dim deleted = indices.Index("IXE")
            deleted.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, indices.UpdateData(deleted))
            Assert.Equal({1039}, ErrorNumbers(indices))
            ' Reading the index again confirms that neither refused save changed the stored row.
            Assert.Equal("Index IXE", indices.Index("IXE").Value(PSFCI_Index.FieldIndices.ciTitle))
        End Using
    End Sub

    ''' <summary>
    ''' Covers the life of a keylist with keys: save, read back, edit keys, then delete the keylist
    ''' and check that its key rows are gone.
    ''' </summary>
    <Fact>
    Public Sub CreateReadChangeAndDeleteAKeylistWithKeys()
        Using keylists = NewKeylists()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, keylists.UpdateData(NewKeylist(keylists, "KLA", "K1", "K2")))

            Dim read = keylists.Keylist("KLA")
            Assert.Equal("Keylist KLA", read.Value(PSFCI_Keylist.FieldIndices.ciTitle))
            Assert.Equal({"K1", "K2"}, Values(read.AssocList(DataTypes.PSFDT_KEYLISTKEY), PSFCI_KeylistKey.FieldIndices.ciKeyListKey))
            Assert.Equal({"KLA"}, Values(keylists.KeylistList("[KEYLIST]='KLA'"), PSFCI_Keylist.FieldIndices.ciKeyList))
            ' ciHierarchical was never set, so the type is Normal.
            Assert.Equal(PSFBO_Keylists_Base.KeylistTypes.Normal, keylists.KeylistType("KLA"))
            ' KeyValue returns a single key item, looked up by keylist and key name.
            Dim k1 = keylists.KeyValue("KLA", "K1")
            Assert.Equal("Key K1", k1.Value(PSFCI_KeylistKey.FieldIndices.ciTitle))
            Assert.Equal(7, k1.Value(PSFCI_KeylistKey.FieldIndices.ciKeylistNumber))

            ' Retitle the keylist and K1, delete K2, add K3.
            read.SetValue(PSFCI_Keylist.FieldIndices.ciTitle, "Renamed")
            Dim keys = read.AssocList(DataTypes.PSFDT_KEYLISTKEY)
            keys.Item(0).SetValue(PSFCI_KeylistKey.FieldIndices.ciTitle, "First")
            ' K2 is deleted and K3 is added on the same parent item, so one UpdateData applies the
            ' retitles, the delete and the add together.
            keys.Item(1).MarkDeleted()
            AddKey(read, "K3")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, keylists.UpdateData(read))
            Assert.Equal("Renamed", keylists.Keylist("KLA").Value(PSFCI_Keylist.FieldIndices.ciTitle))
            Assert.Equal({"K1", "K3"}, Values(keylists.Keylist("KLA").AssocList(DataTypes.PSFDT_KEYLISTKEY), PSFCI_KeylistKey.FieldIndices.ciKeyListKey))
            Assert.Equal("First", keylists.KeyValue("KLA", "K1").Value(PSFCI_KeylistKey.FieldIndices.ciTitle))

            Dim toDelete = keylists.Keylist("KLA")
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, keylists.UpdateData(toDelete))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, keylists.CheckKeylist("KLA"))
            Assert.Equal(PSFBO_Keylists_Base.KeylistTypes.DoesNotExist, keylists.KeylistType("KLA"))
            ' Deleting the keylist also removes its rows from D_KEYLISTKEY.
            Assert.Equal(0, _fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [D_KEYLISTKEY] WHERE [KEYLIST]='KLA'"))
        End Using
    End Sub

    <Fact>
    Public Sub AHierarchicalKeylistKeepsKeysInFolders()
        Using keylists = NewKeylists()
            Dim keylist = NewKeylist(keylists, "KLB", "TOP")
            ' Marking the keylist hierarchical is what makes KeylistType report Hierarchical
            ' below.
            keylist.SetValue(PSFCI_Keylist.FieldIndices.ciHierarchical, True)
            Dim folder = keylist.AssocList(DataTypes.PSFDT_KEYLISTFOLDER).AddNew()
            folder.SetValue(PSFCI_KeylistFolder.FieldIndices.ciTitle, "Main group")
            ' INNER is added to the folder's key list, not the keylist's own. Read back, the
            ' keylist itself holds only TOP.
            AddKey(folder, "INNER")
            ' A subfolder nests inside the folder through the same PSFDT_KEYLISTFOLDER list that
            ' the keylist uses.
            Dim subFolder = folder.AssocList(DataTypes.PSFDT_KEYLISTFOLDER).AddNew()
            subFolder.SetValue(PSFCI_KeylistFolder.FieldIndices.ciTitle, "Sub group")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, keylists.UpdateData(keylist))

            Assert.Equal(PSFBO_Keylists_Base.KeylistTypes.Hierarchical, keylists.KeylistType("KLB"))
            Dim read = keylists.Keylist("KLB")
            Assert.Equal({"TOP"}, Values(read.AssocList(DataTypes.PSFDT_KEYLISTKEY), PSFCI_KeylistKey.FieldIndices.ciKeyListKey))
            Dim readFolder = read.AssocList(DataTypes.PSFDT_KEYLISTFOLDER).Item(0)
            Assert.Equal("Main group", readFolder.Value(PSFCI_KeylistFolder.FieldIndices.ciTitle))
            Assert.Equal({"INNER"}, Values(readFolder.AssocList(DataTypes.PSFDT_KEYLISTKEY), PSFCI_KeylistKey.FieldIndices.ciKeyListKey))
            Assert.Equal({"Sub group"}, Values(readFolder.AssocList(DataTypes.PSFDT_KEYLISTFOLDER), PSFCI_KeylistFolder.FieldIndices.ciTitle))

            ' Retitle the folder, then delete it with its key and subfolder.
            readFolder.SetValue(PSFCI_KeylistFolder.FieldIndices.ciTitle, "Main")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, keylists.UpdateData(read))
            Dim again = keylists.Keylist("KLB")
            Dim folderAgain = again.AssocList(DataTypes.PSFDT_KEYLISTFOLDER).Item(0)
            Assert.Equal("Main", folderAgain.Value(PSFCI_KeylistFolder.FieldIndices.ciTitle))
            ' Deleting the folder takes INNER and the subfolder with it. Only TOP is left, so one
            ' key row remains.
            folderAgain.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, keylists.UpdateData(again))
            Assert.Equal(1, _fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [D_KEYLISTKEY] WHERE [KEYLIST]='KLB'"))
        End Using
    End Sub

    <Fact>
    Public Sub KeylistUseIsChecked()
        Using keylists = NewKeylists()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, keylists.UpdateData(NewKeylist(keylists, "KLC", "K1")))
            ' A saved keylist with no recorded use gives PossiblyInUse, not NotInUse, and so does
            ' a stored key within it. An unknown key or keylist gives DoesNotExist.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.PossiblyInUse, keylists.CheckKeylist("KLC"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.PossiblyInUse, keylists.CheckKeylist("KLC", "K1"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, keylists.CheckKeylist("KLC", "K9"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, keylists.CheckKeylist("KLNONE"))
            ' A D_NOMANALYSIS row that names KLC changes the result to DefinitelyInUse.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [D_NOMANALYSIS] ([KEYLIST]) VALUES ('KLC')")
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, keylists.CheckKeylist("KLC"))
        End Using
    End Sub

    <Fact>
    Public Sub AKeylistOrKeyThatExistsOrIsMissingIsRefused()
        Using keylists = NewKeylists()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, keylists.UpdateData(NewKeylist(keylists, "KLD", "K1")))

            ' Saving a second keylist named KLD is refused with 2612.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, keylists.UpdateData(NewKeylist(keylists, "KLD")))
            Assert.Equal({2612}, ErrorNumbers(keylists))

            Dim existing = keylists.Keylist("KLD")
            ' Adding a key that the stored keylist already has (K1) is refused with 2610.
            AddKey(existing, "K1")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, keylists.UpdateData(existing))
            Assert.Equal({2610}, ErrorNumbers(keylists))

            ' The same key twice in a new keylist: the second is refused and the keylist is not kept.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, keylists.UpdateData(NewKeylist(keylists, "KLF", "K1", "K1")))
            Assert.Equal({2610}, ErrorNumbers(keylists))
            ' The refused KLF was not kept, so CheckKeylist finds nothing.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, keylists.CheckKeylist("KLF"))

            ' The name "BAD NAME" is refused with 1066 alone.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, keylists.UpdateData(NewKeylist(keylists, "BAD NAME")))
            Assert.Equal({1066}, ErrorNumbers(keylists))

            ' Keylist returns an item even for the unknown KLNONE. Marking it deleted and saving
            ' it is refused with 2609.
            Dim missing = keylists.Keylist("KLNONE")
            missing.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, keylists.UpdateData(missing))
            Assert.Equal({2609}, ErrorNumbers(keylists))
        End Using
    End Sub

End Class
