''' <summary>
''' Tests the misc business object against the fixture's shared databases: user tasks kept in
''' PSFSYSTEM, scheduled tasks and events written to D_EVENT, userfield definitions and sets with
''' their rules for the global sets, and comments numbered from a counter in M_PARAMNUMS. Each test
''' makes its own object and binds it to a session with SetSession before calling it. The fixture
''' and its rows outlive each test, so helpers such as UserfieldIdOf and BuiltInSet reuse a row when
''' it is already there instead of adding it again. Event tests run through WithEventEngine, which
''' switches the database flag on, signs in a second session that reads the flag, and switches the
''' flag off again afterwards.
''' </summary>
<Collection("Library")>
Public Class MiscTests

    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    Private Function NewMisc() As IPSFBO_Misc
        ' Binds the new object to the fixture's signed-in session; the shared overload below takes
        ' any session, so event tests can bind it to the second session that WithEventEngine
        ' opens.
        Return NewMisc(_fixture.Session)
    End Function

    Private Shared Function NewMisc(session As IPSFSession) As IPSFBO_Misc
        Dim misc As IPSFBO_Misc = New PSFBO_Misc()
        misc.SetSession(session)
        Return misc
    End Function



#Region "Tasks"

    ''' <summary>
    ''' Builds an unsaved task for the user; UpdateData stores it, and the user id decides whether
    ''' the save is accepted, as the unknown-user test shows.
    ''' </summary>
    Private Shared Function NewTask(misc As IPSFBO_Misc, userId As String, text As String) As IPSFNetDataItem
        ' The filter 1=0 returns an empty list, which only serves as the list the new task is
        ' added to.
        Dim task = misc.TaskList("1=0").AddNew()
        task.SetValue(PSFCI_Task.FieldIndices.ciUserId, userId)
        task.SetValue(PSFCI_Task.FieldIndices.ciTaskDate, #3/4/2031#)
        task.SetValue(PSFCI_Task.FieldIndices.ciText, text)
        task.SetValue(PSFCI_Task.FieldIndices.ciHyperlink, "http://example.org/budgets")
        Return task
    End Function

    <Fact>
    Public Sub CreateListAndDeleteATask()
        Using misc = NewMisc()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(NewTask(misc, LibraryFixture.User, "BM check budgets")))

            ' The text is the key the test finds its task by, since the task's id is only known
            ' after the save.
            Dim listed = misc.TaskList("[TEXT]='BM check budgets'", String.Empty)
            Assert.Equal(1, listed.Count)
            ' The id comes from the listed item and feeds the by-id lookup, which must return the
            ' same task with every field as it was set.
            Dim read = misc.Task(CInt(listed.Item(0).Value(PSFCI_Task.FieldIndices.ciId)))
            Assert.Equal(LibraryFixture.User, read.Value(PSFCI_Task.FieldIndices.ciUserId))
            Assert.Equal(#3/4/2031#, read.Value(PSFCI_Task.FieldIndices.ciTaskDate))
            Assert.Equal("http://example.org/budgets", read.Value(PSFCI_Task.FieldIndices.ciHyperlink))

            ' Marking the item deleted and passing it to UpdateData removes the row, so a second
            ' listing by the same text finds none.
            read.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(read))
            Assert.Equal(0, misc.TaskList("[TEXT]='BM check budgets'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub ATaskForAnUnknownUserIsRefused()
        Using misc = NewMisc()
            ' A user id with no M_USER row makes the save fail before anything is written.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(NewTask(misc, "NOBODY", "BM unknown user")))
            ' Comparing with a one-element array checks that this is the only message reported,
            ' not merely one of several.
            Assert.Equal({1023}, ErrorNumbers(misc))
            ' Tasks live in PSFSYSTEM, not in the company database, so the check for a stray row
            ' looks there.
            Assert.Equal(0, _fixture.Scalar("PSFSYSTEM", "SELECT COUNT(*) FROM [MELRETIX_TASKS] WHERE [TEXT]='BM unknown user'"))
        End Using
    End Sub

#End Region

#Region "Scheduled tasks and events"

    ''' <summary>
    ''' A session of its own on a database whose event engine is on (the setting is read once per
    ''' session); the engine is switched off again afterwards.
    ''' </summary>
    Private Sub WithEventEngine(action As Action(Of IPSFSession))
        ' The flag is set before the new session signs in, because the session reads it only at
        ' sign-in; the fixture's own session signed in with the flag off and keeps it off.
        _fixture.Execute("PSFSYSTEM", "UPDATE [M_DATABASE] SET [EVENTENGINE]=1 WHERE [NAME]=@P1", LibraryFixture.Database)
        ' The Finally block resets the flag even when an assertion inside the action fails, so the
        ' test that expects the engine off still sees it off.
        Try
            ' The Using block closes the second session before the flag is reset; the action must
            ' finish all of its work with that session inside the block.
            Using access As New [Shared].PsfDatabaseAccess()
                Assert.True(access.InitialiseSession(False, _fixture.Server, LibraryFixture.Database, LibraryFixture.User, LibraryFixture.Company, LibraryFixture.Password))
                Assert.True(access.Session.IsEventEngineEnabled)
                action(access.Session)
            End Using
        Finally
            _fixture.Execute("PSFSYSTEM", "UPDATE [M_DATABASE] SET [EVENTENGINE]=0 WHERE [NAME]=@P1", LibraryFixture.Database)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the recorded events for one object type and row id straight from D_EVENT in the
    ''' company database, bypassing the business object, so the tests see what was actually stored.
    ''' </summary>
    Private Function EventRows(objectType As PSFBO_Misc_Base.MELRETIXEventObjectType, rowId As Integer) As List(Of String)
        Dim rows As New List(Of String)
        Using connection As New Data.SqlClient.SqlConnection(_fixture.ConnectionString(LibraryFixture.Database))
            connection.Open()
            Using command As New Data.SqlClient.SqlCommand("SELECT [EVENT_TYPE],[PARAMETER],[USER_ID],[COMPANYCODE] FROM [D_EVENT] WHERE [OBJECT_TYPE]=@P1 AND [ROW_ID]=@P2", connection)
                ' The enum is passed as its integer value because OBJECT_TYPE holds the number.
                command.Parameters.AddWithValue("@P1", CInt(objectType))
                command.Parameters.AddWithValue("@P2", rowId)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        ' Each row becomes type|parameter|user|company; a NULL parameter comes
                        ' back as DBNull, whose text is empty, so an event without a parameter
                        ' reads as 1||user|MAIN.
                        rows.Add(String.Format("{0}|{1}|{2}|{3}", reader.GetValue(0), reader.GetValue(1), reader.GetValue(2), reader.GetValue(3)))
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    <Fact>
    Public Sub SetChangeAndClearAScheduledTask()
        WithEventEngine(
            Sub(session)
                Using misc = NewMisc(session)
                    ' Id 0 asks for a new scheduled task; the id it returns must be positive and
                    ' is used for every later call.
                    Dim taskId = misc.SetScheduledTask(0, 41, #5/6/2031 8:00:00 AM#, 2, PSFBO_Misc_Base.ScheduledTaskRepeat.Days)
                    Assert.True(taskId > 0)
                    Assert.Equal(41, _fixture.Scalar(LibraryFixture.Database, "SELECT [RULE_ID] FROM [M_SCHEDULED_TASK] WHERE [ID]=@P1", taskId))
                    ' The company code is not a parameter of SetScheduledTask; it is taken from
                    ' the session, which signed in to MAIN.
                    Assert.Equal(LibraryFixture.Company, _fixture.Scalar(LibraryFixture.Database, "SELECT [COMPANYCODE] FROM [M_SCHEDULED_TASK] WHERE [ID]=@P1", taskId))

                    ' Passing the existing id updates the same row, so the returned id does not
                    ' change while the rule, run time and repeat unit do.
                    Assert.Equal(taskId, misc.SetScheduledTask(taskId, 42, #5/7/2031 9:00:00 AM#, 3, PSFBO_Misc_Base.ScheduledTaskRepeat.Weeks))
                    Assert.Equal(42, _fixture.Scalar(LibraryFixture.Database, "SELECT [RULE_ID] FROM [M_SCHEDULED_TASK] WHERE [ID]=@P1", taskId))
                    Assert.Equal(#5/7/2031 9:00:00 AM#, _fixture.Scalar(LibraryFixture.Database, "SELECT [RUN_AT] FROM [M_SCHEDULED_TASK] WHERE [ID]=@P1", taskId))
                    ' REPEAT_UNIT holds the enum's integer value, so the expected value is
                    ' converted before comparing.
                    Assert.Equal(CInt(PSFBO_Misc_Base.ScheduledTaskRepeat.Weeks), _fixture.Scalar(LibraryFixture.Database, "SELECT [REPEAT_UNIT] FROM [M_SCHEDULED_TASK] WHERE [ID]=@P1", taskId))

                    ' Rule 0 with Date.MinValue and a negative interval clears the task: the call
                    ' still returns the id, but the row is gone afterwards.
                    Assert.Equal(taskId, misc.SetScheduledTask(taskId, 0, Date.MinValue, -1, PSFBO_Misc_Base.ScheduledTaskRepeat.Days))
                    Assert.Equal(0, _fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [M_SCHEDULED_TASK] WHERE [ID]=@P1", taskId))

                    Dim user = session.LoggedUserIdentifier
                    ' Setting, changing and clearing each record one event for the task's row id,
                    ' with types 1, 2 and 3, no parameter, and the session's user and company.
                    Assert.Equal({"1||" & user & "|MAIN", "2||" & user & "|MAIN", "3||" & user & "|MAIN"},
                                 EventRows(PSFBO_Misc_Base.MELRETIXEventObjectType.ScheduledTask, taskId))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub RaiseEventsWithEveryOverload()
        WithEventEngine(
            Sub(session)
                Using misc = NewMisc(session)
                    ' Without a row id the event is recorded against row 0; Contains is used
                    ' because other rows may share object type FileSystem and row 0.
                    misc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.FileSystem, PSFBO_Misc_Base.MELRETIXEventType.Insert)
                    misc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Ledger, PSFBO_Misc_Base.MELRETIXEventType.Change, 9101)
                    ' A 300-character parameter is stored cut down to its first 256 characters, as
                    ' the expected row below shows.
                    misc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Ledger, PSFBO_Misc_Base.MELRETIXEventType.Delete, 9102, New String("x"c, 300))
                End Using
                Dim user = session.LoggedUserIdentifier
                ' The three calls give event types 1, 2 and 3, matching Insert, Change and Delete
                ' in the order they were raised.
                Assert.Contains("1||" & user & "|MAIN", EventRows(PSFBO_Misc_Base.MELRETIXEventObjectType.FileSystem, 0))
                Assert.Equal({"2||" & user & "|MAIN"}, EventRows(PSFBO_Misc_Base.MELRETIXEventObjectType.Ledger, 9101))
                Assert.Equal({"3|" & New String("x"c, 256) & "|" & user & "|MAIN"}, EventRows(PSFBO_Misc_Base.MELRETIXEventObjectType.Ledger, 9102))
            End Sub)
    End Sub

    <Fact>
    Public Sub QueuedEventsAreRaisedWhenTheQueueIsCommitted()
        WithEventEngine(
            Sub(session)
                ' The object is a test subclass of the misc object, so the protected queue methods
                ' can be called from outside.
                Using caller As New EventQueueingObject()
                    caller.SetSession(session)
                    ' With commit True both queued rows, 9201 and 9202, are written once each when
                    ' the queue ends.
                    caller.QueueEvents(True, 9201, 9202)
                    ' Ending the queue without commit drops the queued event, so no row for 9203
                    ' appears.
                    caller.QueueEvents(False, 9203)
                End Using
                Assert.Equal(1, EventRows(PSFBO_Misc_Base.MELRETIXEventObjectType.Account, 9201).Count)
                Assert.Equal(1, EventRows(PSFBO_Misc_Base.MELRETIXEventObjectType.Account, 9202).Count)
                Assert.Empty(EventRows(PSFBO_Misc_Base.MELRETIXEventObjectType.Account, 9203))
            End Sub)
    End Sub

    <Fact>
    Public Sub NoEventIsRecordedWhileTheEventEngineIsOff()
        ' The fixture's session signed in while the flag was off, so this object raises nothing
        ' into D_EVENT.
        Using misc = NewMisc()
            Assert.False(_fixture.Session.IsEventEngineEnabled)
            misc.RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Ledger, PSFBO_Misc_Base.MELRETIXEventType.Change, 9301)
            ' The scheduled task is still created while the engine is off; only the event is
            ' missing.
            Dim taskId = misc.SetScheduledTask(0, 43, #5/6/2031 8:00:00 AM#, 1, PSFBO_Misc_Base.ScheduledTaskRepeat.Hours)
            Assert.True(taskId > 0)
        End Using
        ' The query runs after the object is disposed, so nothing recorded late could be missed.
        Assert.Empty(EventRows(PSFBO_Misc_Base.MELRETIXEventObjectType.Ledger, 9301))
    End Sub

#End Region

#Region "Userfield definitions"

    ''' <summary>
    ''' Builds an unsaved definition with only a title and description; the type is left to the
    ''' save, which gives text by default.
    ''' </summary>
    Private Shared Function NewUserfield(misc As IPSFBO_Misc, title As String) As IPSFNetDataItem
        Dim userfield = misc.UserfieldDefinitionList("1=0").AddNew()
        userfield.SetValue(PSFCI_UserFieldDefinition.FieldIndices.ciTitle, title)
        userfield.SetValue(PSFCI_UserFieldDefinition.FieldIndices.ciDescription, "About " & title)
        Return userfield
    End Function

    ''' <summary>
    ''' The id of the userfield with the title, added first when there is none.
    ''' </summary>
    Private Shared Function UserfieldIdOf(misc As IPSFBO_Misc, title As String) As Integer
        ' Integer.MinValue is what GetUserfieldId gives for a title with no definition, so the
        ' field is added only on the first run against the shared database.
        If misc.GetUserfieldId(title) = Integer.MinValue Then
            ' After a successful save the title resolves, so the second lookup returns a real id.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(NewUserfield(misc, title)))
        End If
        Return misc.GetUserfieldId(title)
    End Function

    <Fact>
    Public Sub CreateReadChangeAndDeleteAUserfieldDefinition()
        Using misc = NewMisc()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(NewUserfield(misc, "BM colour")))

            Dim id = misc.GetUserfieldId("BM colour")
            Assert.True(id > 0)
            Dim byTitle = misc.UserfieldDefinition("BM colour")
            Assert.Equal(id, byTitle.Value(PSFCI_UserFieldDefinition.FieldIndices.ciId))
            ' No type was set, so the stored type is the text type; the enum is converted because
            ' the item holds the integer.
            Assert.Equal(CInt(UFTypes.PSFUFT_TEXT), byTitle.Value(PSFCI_UserFieldDefinition.FieldIndices.ciType))
            ' Values turns each title to text, so the new title can be found among all the
            ' definitions.
            Assert.Contains("BM colour", Values(misc.UserfieldDefinitionList(), PSFCI_UserFieldDefinition.FieldIndices.ciTitle))

            Dim byId = misc.UserfieldDefinition(id)
            Assert.Equal("About BM colour", byId.Value(PSFCI_UserFieldDefinition.FieldIndices.ciDescription))
            byId.SetValue(PSFCI_UserFieldDefinition.FieldIndices.ciDescription, "Colour of the item")
            ' Saving a changed description keeps the same id, which the next lookup by id relies
            ' on.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(byId))
            Assert.Equal("Colour of the item", misc.UserfieldDefinition(id).Value(PSFCI_UserFieldDefinition.FieldIndices.ciDescription))

            Dim toDelete = misc.UserfieldDefinition(id)
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(toDelete))
            ' Once deleted, the title resolves to Integer.MinValue again, the same value as for a
            ' title that never existed.
            Assert.Equal(Integer.MinValue, misc.GetUserfieldId("BM colour"))
        End Using
    End Sub

    <Fact>
    Public Sub AUserfieldDefinitionIsRefusedWhenItsTitleIsTakenOrMissingOrItsTypeChanges()
        Using misc = NewMisc()
            ' The first definition with this title is made sure to exist, so the next save of the
            ' same title is a duplicate.
            UserfieldIdOf(misc, "BM size")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(NewUserfield(misc, "BM size")))
            Assert.Equal({1050}, ErrorNumbers(misc))

            ' An empty title is refused on its own, with a single message different from the
            ' duplicate's.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(NewUserfield(misc, String.Empty)))
            Assert.Equal({1048}, ErrorNumbers(misc))

            ' Giving a text field a keylist makes it a keylist field.
            Dim toKeylist = misc.UserfieldDefinition("BM size")
            ' Setting a keylist changes the item's type to the key type at once, before any save.
            toKeylist.SetValue(PSFCI_UserFieldDefinition.FieldIndices.ciKeyList, "BMKEYS")
            Assert.Equal(CInt(UFTypes.PSFUFT_KEY), toKeylist.Value(PSFCI_UserFieldDefinition.FieldIndices.ciType))
            ' Saving turns that type change on an existing definition into a refusal, so the
            ' stored definition keeps its text type.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(toKeylist))
            Assert.Contains(1070, ErrorNumbers(misc))
        End Using
    End Sub

    <Fact>
    Public Sub AUserfieldDefinitionInASetIsNotDeleted()
        Using misc = NewMisc()
            Dim id = UserfieldIdOf(misc, "BM weight")
            ' Putting the field in a set is what blocks the deletion below.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(NewSet(misc, "BM-WEIGHT", id)))

            Dim toDelete = misc.UserfieldDefinition(id)
            toDelete.MarkDeleted()
            ' A definition that a set still names is refused for deletion, and its id still
            ' resolves afterwards.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(toDelete))
            Assert.Equal({1051}, ErrorNumbers(misc))
            Assert.Equal(id, misc.GetUserfieldId("BM weight"))
        End Using
    End Sub

    <Fact>
    Public Sub TheDetailAnalysisFieldsOfANominalAreThoseOfItsSetAndTheGlobalSet()
        Using misc = NewMisc()
            ' The global field is added to the accounting global set only when the set does not
            ' list it yet, because the set and its entries outlive each test.
            Dim globalField = UserfieldIdOf(misc, "BM global field")
            Dim accountingSet = BuiltInSet(misc, PSFBO_Misc_Base.GlobalUserfieldSetName)
            If accountingSet.AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY).FindItem(PSFCI_UserfieldSetEntry.FieldIndices.ciUserFieldId, globalField) Is Nothing Then
                AddEntry(accountingSet, globalField)
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(accountingSet))
            End If
            Dim nominalField = UserfieldIdOf(misc, "BM nominal field")
            Dim nominalSet = NewSet(misc, "BM-NOMINAL", nominalField)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(nominalSet))
            ' The nominal is written straight to M_NOMINAL and points at the new set by its id,
            ' which the save filled into the set item.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[USERFIELD_SET_ID]) VALUES ('BMN-UF',@P1,@P2)", LibraryFixture.Company, nominalSet.Value(PSFCI_UserfieldSet.FieldIndices.ciId))
            ' The cache is cleared after the direct insert, so the lookup below reads the new
            ' nominal and set rather than anything cached earlier.
            MELRETIXBusinessObjectBase.ResetCache()

            ' A nominal's detail fields are its own set's fields plus the global set's, so both
            ' ids appear.
            Dim fields = Values(misc.GetDetailAnalysisFieldsForNominal("BMN-UF"), PSFCI_UserfieldSetEntry.FieldIndices.ciUserFieldId)
            Assert.Contains(CStr(globalField), fields)
            Assert.Contains(CStr(nominalField), fields)
            ' An empty nominal code gives the global set's fields only, without the field of the
            ' nominal's set.
            Dim globalFields = Values(misc.GetDetailAnalysisFieldsForNominal(String.Empty), PSFCI_UserfieldSetEntry.FieldIndices.ciUserFieldId)
            Assert.Contains(CStr(globalField), globalFields)
            Assert.DoesNotContain(CStr(nominalField), globalFields)
        End Using
    End Sub

#End Region

#Region "Userfield sets"

    ''' <summary>
    ''' The entry is added to the set's associated list, so it is saved together with the set in the
    ''' same UpdateData.
    ''' </summary>
    Private Shared Function AddEntry(userfieldSet As IPSFNetDataItem, fieldId As Integer) As IPSFNetDataItem
        Dim entry = userfieldSet.AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY).AddNew()
        entry.SetValue(PSFCI_UserfieldSetEntry.FieldIndices.ciUserFieldId, fieldId)
        Return entry
    End Function

    ''' <summary>
    ''' With no field ids the set has no entries, which is how the built-in and plain sets are made.
    ''' </summary>
    Private Shared Function NewSet(misc As IPSFBO_Misc, name As String, ParamArray fieldIds() As Integer) As IPSFNetDataItem
        Dim userfieldSet = misc.UserfieldSetList("1=0").AddNew()
        userfieldSet.SetValue(PSFCI_UserfieldSet.FieldIndices.ciSetName, name)
        userfieldSet.SetValue(PSFCI_UserfieldSet.FieldIndices.ciDescription, "Set " & name)
        For Each fieldId In fieldIds
            AddEntry(userfieldSet, fieldId)
        Next
        Return userfieldSet
    End Function

    ''' <summary>
    ''' The built-in set of the name, added when there is none.
    ''' </summary>
    Private Shared Function BuiltInSet(misc As IPSFBO_Misc, name As String) As IPSFNetDataItem
        ' DoesNotExist means no set has the name, so the set is added once and then read back by
        ' name on every call.
        If misc.IsUserfieldSetInUse(name, False) = MELRETIXBusinessObjectBase.IsInUse.DoesNotExist Then
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(NewSet(misc, name)))
        End If
        Return misc.UserfieldSet(name)
    End Function

    <Fact>
    Public Sub CreateReadChangeAndDeleteAUserfieldSet()
        Using misc = NewMisc()
            Dim first = UserfieldIdOf(misc, "BM set first")
            Dim second = UserfieldIdOf(misc, "BM set second")
            ' The name is given in lower case with a blank; the saved set is found as BM_SET, so
            ' the name is stored in upper case with the blank as an underscore.
            Dim added = NewSet(misc, "bm set", first)
            added.AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY).Item(0).SetValue(PSFCI_UserfieldSetEntry.FieldIndices.ciMandatory, True)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(added))
            ' Saving writes the new id back into the item, which the id lookups below use.
            Dim setId = CInt(added.Value(PSFCI_UserfieldSet.FieldIndices.ciId))
            Assert.True(setId > 0)

            Dim read = misc.UserfieldSet("BM_SET")
            Assert.Equal(setId, read.Value(PSFCI_UserfieldSet.FieldIndices.ciId))
            Assert.Equal("Set bm set", misc.UserfieldSet(setId).Value(PSFCI_UserfieldSet.FieldIndices.ciDescription))
            Assert.Contains("BM_SET", Values(misc.UserfieldSetList(), PSFCI_UserfieldSet.FieldIndices.ciSetName))
            Dim entries = read.AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY)
            Assert.Equal({CStr(first)}, Values(entries, PSFCI_UserfieldSetEntry.FieldIndices.ciUserFieldId))
            Assert.Equal(True, entries.Item(0).Value(PSFCI_UserfieldSetEntry.FieldIndices.ciMandatory))
            ' A field in a plain set reports RegularSet, and a field in no set reports None.
            Assert.Equal(PSFBO_Misc_Base.UserfieldSetMembership.RegularSet, misc.UserfieldIsInSet(first))
            Assert.Equal(PSFBO_Misc_Base.UserfieldSetMembership.None, misc.UserfieldIsInSet(second))

            ' Swap the first field for the second and change the description.
            read.SetValue(PSFCI_UserfieldSet.FieldIndices.ciDescription, "Changed")
            ' The old entry is marked deleted and a new one added before a single save, so the set
            ' swaps fields in one update.
            entries.Item(0).MarkDeleted()
            AddEntry(read, second).SetValue(PSFCI_UserfieldSetEntry.FieldIndices.ciVisibility, PSFCI_UserfieldSetEntry.UserfieldVisibility.Hidden)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(read))
            Dim changed = misc.UserfieldSet(setId)
            Assert.Equal("Changed", changed.Value(PSFCI_UserfieldSet.FieldIndices.ciDescription))
            Dim changedEntries = changed.AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY)
            Assert.Equal({CStr(second)}, Values(changedEntries, PSFCI_UserfieldSetEntry.FieldIndices.ciUserFieldId))
            ' Visibility is stored as the enum's integer value, so the expected value is
            ' converted.
            Assert.Equal(CInt(PSFCI_UserfieldSetEntry.UserfieldVisibility.Hidden), changedEntries.Item(0).Value(PSFCI_UserfieldSetEntry.FieldIndices.ciVisibility))

            Dim toDelete = misc.UserfieldSet(setId)
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(toDelete))
            ' After deletion the set is unknown by id, and its entry rows are gone from
            ' D_USERFIELD_SETS as well.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, misc.IsUserfieldSetInUse(setId, False))
            Assert.Equal(0, _fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [D_USERFIELD_SETS] WHERE [SET_ID]=@P1", setId))
        End Using
    End Sub

    <Fact>
    Public Sub AUserfieldSetIsInUseWhenANominalUsesIt()
        Using misc = NewMisc()
            Dim userfieldSet = NewSet(misc, "BM-USED")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(userfieldSet))
            Dim setId = CInt(userfieldSet.Value(PSFCI_UserfieldSet.FieldIndices.ciId))
            ' With the second argument True the use is checked and the new set is NotInUse; with
            ' False an existing set is only reported as PossiblyInUse.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.NotInUse, misc.IsUserfieldSetInUse(setId, True))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.PossiblyInUse, misc.IsUserfieldSetInUse("BM-USED", False))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, misc.IsUserfieldSetInUse("BM-NOSET", True))

            ' A nominal that points at the set makes the full check report DefinitelyInUse, and
            ' deleting the set is then refused.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_NOMINAL] ([NOMINAL],[COMPANYCODE],[USERFIELD_SET_ID]) VALUES ('BMN-USED',@P1,@P2)", LibraryFixture.Company, setId)
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, misc.IsUserfieldSetInUse("BM-USED", True))
            Dim toDelete = misc.UserfieldSet(setId)
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(toDelete))
            Assert.Equal({1071}, ErrorNumbers(misc))
        End Using
    End Sub

    <Fact>
    Public Sub TheGlobalSetsAreKnownAndKeptApartFromOtherSets()
        Using misc = NewMisc()
            ' The accounting and purchasing global sets are looked up by their fixed names and
            ' made if missing, so their ids are known.
            Dim accounting = CInt(BuiltInSet(misc, PSFBO_Misc_Base.GlobalUserfieldSetName).Value(PSFCI_UserfieldSet.FieldIndices.ciId))
            Dim purchasing = CInt(BuiltInSet(misc, PSFBO_Misc_Base.GlobalUserfieldSetNamePurchasing).Value(PSFCI_UserfieldSet.FieldIndices.ciId))
            Dim regular = NewSet(misc, "BM-REGULAR")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(regular))
            Dim regularId = CInt(regular.Value(PSFCI_UserfieldSet.FieldIndices.ciId))

            ' Without arguments UserfieldSet returns the accounting global set.
            Assert.Equal(accounting, misc.UserfieldSet().Value(PSFCI_UserfieldSet.FieldIndices.ciId))
            ' IsTheGlobalUserfieldSet holds for the accounting set only, while
            ' IsAnyGlobalUserfieldSet holds for both global sets and for no plain set.
            Assert.True(misc.IsTheGlobalUserfieldSet(accounting))
            Assert.False(misc.IsTheGlobalUserfieldSet(purchasing))
            Assert.True(misc.IsAnyGlobalUserfieldSet(accounting))
            Assert.True(misc.IsAnyGlobalUserfieldSet(purchasing))
            Assert.False(misc.IsAnyGlobalUserfieldSet(regularId))
            Assert.False(misc.IsTheGlobalUserfieldSet(regularId))

            ' A field of the global set stays out of other sets, and the other way round.
            Dim globalField = UserfieldIdOf(misc, "BM in global")
            Dim accountingSet = misc.UserfieldSet(accounting)
            AddEntry(accountingSet, globalField)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(accountingSet))
            ' Once in the accounting global set, the field reports AccountingGlobalSet as its
            ' membership.
            Assert.Equal(PSFBO_Misc_Base.UserfieldSetMembership.AccountingGlobalSet, misc.UserfieldIsInSet(globalField))
            Dim withGlobalField = misc.UserfieldSet(regularId)
            AddEntry(withGlobalField, globalField)
            ' The same field in a plain set is refused, so a global field stays in the global set
            ' only.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(withGlobalField))
            Assert.Equal({1082}, ErrorNumbers(misc))

            Dim regularField = UserfieldIdOf(misc, "BM in regular")
            Dim withRegularField = misc.UserfieldSet(regularId)
            AddEntry(withRegularField, regularField)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(withRegularField))
            Dim globalWithRegularField = misc.UserfieldSet(accounting)
            AddEntry(globalWithRegularField, regularField)
            ' The reverse is refused too: a field already in a plain set cannot join the global
            ' set.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(globalWithRegularField))
            Assert.Equal({1081}, ErrorNumbers(misc))

            Dim builtIn = misc.UserfieldSet(purchasing)
            builtIn.MarkDeleted()
            ' A built-in global set is refused for deletion even when it is not the accounting
            ' one.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(builtIn))
            Assert.Equal({1079}, ErrorNumbers(misc))
        End Using
    End Sub

    <Fact>
    Public Sub AUserfieldSetIsRefusedWhenItsNameOrAnEntryIsWrong()
        Using misc = NewMisc()
            Dim field = UserfieldIdOf(misc, "BM twice")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(NewSet(misc, "BM-TWICE")))
            ' A second set with a name already taken is refused with one message.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(NewSet(misc, "BM-TWICE")))
            Assert.Equal({1072}, ErrorNumbers(misc))

            ' A name starting with a question mark is refused.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(NewSet(misc, "?BM")))
            Assert.Equal({1066}, ErrorNumbers(misc))

            ' An entry naming a field id with no definition is refused.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(NewSet(misc, "BM-NOFIELD", 999999)))
            Assert.Equal({1074}, ErrorNumbers(misc))

            ' The second entry of the same field fails when it is saved: the set is not kept.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, misc.UpdateData(NewSet(misc, "BM-DOUBLE", field, field)))
            ' The same field twice in one set is refused, and nothing of the set is kept, so its
            ' name does not exist afterwards.
            Assert.Equal({1073}, ErrorNumbers(misc))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, misc.IsUserfieldSetInUse("BM-DOUBLE", False))
        End Using
    End Sub

#End Region

#Region "Comments"

    ''' <summary>
    ''' Builds a comment item on its own, without a list; it needs the session because it reads and
    ''' writes its own row.
    ''' </summary>
    Private Function NewComment(commentId As Integer) As IPSFNetDataItem
        Dim comment As IPSFNetDataItem = New PSFCI_Comment()
        comment.Session = _fixture.Session
        If commentId > 0 Then
            ' An id above zero marks an existing comment: the id is set with InitValue and the
            ' state OK, so reading a value returns the stored text, as the checks below rely on.
            comment.InitValue(PSFCI_Comment.FieldIndices.ciCommId, commentId)
            comment.State = DataStates.PSFDS_OK
        Else
            ' Id 0 gives a new item, so UpdateData inserts it and assigns the id.
            comment.State = DataStates.PSFDS_NEW
        End If
        Return comment
    End Function

    <Fact>
    Public Sub WriteAndReadAComment()
        ' The last comment number is kept in M_PARAMNUMS under this key; it is read before the
        ' save so the new id can be predicted.
        Dim counter = CInt(PSFBO_Params_Base.MELRETIXNumericParams.PK_LASTCOMMENT)
        Dim lastId = CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT [PARAMVALUE] FROM [M_PARAMNUMS] WHERE [PARAMKEY]=@P1", counter))
        Using misc = NewMisc()
            Dim comment = NewComment(0)
            comment.SetValue(PSFCI_Comment.FieldIndices.ciCommText, "A budget comment")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(comment))
            Dim commentId = CInt(comment.Value(PSFCI_Comment.FieldIndices.ciCommId))
            ' The new comment takes the next number; if PARAMVALUE held 7, the comment gets 8.
            Assert.Equal(lastId + 1, commentId)
            Assert.Equal("A budget comment", NewComment(commentId).Value(PSFCI_Comment.FieldIndices.ciCommText))

            Dim changed = NewComment(commentId)
            changed.SetValue(PSFCI_Comment.FieldIndices.ciCommText, "A changed comment")
            ' Saving an item built with the id and state OK updates the same comment instead of
            ' adding one.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(changed))
            Assert.Equal("A changed comment", NewComment(commentId).Value(PSFCI_Comment.FieldIndices.ciCommText))

            ' A blank comment is not stored.
            Dim blank = NewComment(0)
            blank.SetValue(PSFCI_Comment.FieldIndices.ciCommText, " ")
            ' A text of only a blank still returns OK, but nothing is stored, so the id stays 0.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, misc.UpdateData(blank))
            Assert.Equal(0, blank.Value(PSFCI_Comment.FieldIndices.ciCommId))
        End Using
    End Sub

#End Region

End Class

''' <summary>
''' A business object of a caller's own that queues events as the document objects do: they are
''' raised when the outermost queue is ended with commit, and dropped otherwise.
''' </summary>
Public Class EventQueueingObject
    Inherits PSFBO_Misc

    ''' <summary>
    ''' Events are queued between BeginEventQueue and EndEventQueue; commit decides whether they are
    ''' written or dropped when the queue ends.
    ''' </summary>
    Public Sub QueueEvents(commit As Boolean, ParamArray rowIds() As Integer)
        BeginEventQueue()
        For Each rowId In rowIds
            QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.Account, PSFBO_Misc_Base.MELRETIXEventType.Change, rowId, "queued")
        Next
        EndEventQueue(commit)
    End Sub

End Class
