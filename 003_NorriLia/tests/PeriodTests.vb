''' <summary>
''' Drives the period business object through create, read, change and delete, and through filtered
''' and ordered lists and the date and register checks. It also covers a refused list save, a
''' missing end date, XML round trips, and data binding with DataTable copies. A helper adds each
''' period through a list obtained from the object and asserts that the save succeeded, so each test
''' starts from rows it wrote itself. Each test uses its own year codes (2031 to 2038). This keeps
''' the tests apart even though they share the Library collection's database, where rows persist
''' between tests.
''' </summary>
<Collection("Library")>
Public Class PeriodTests

    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    Private Function NewPeriods() As IPSFBO_Periods
        Dim periods As IPSFBO_Periods = New PSFBO_Periods()
        periods.SetSession(_fixture.Session)
        Return periods
    End Function

    ''' <summary>
    ''' Each added period gets the title "Period " plus its code, for example "Period 01" for code
    ''' 01, and later assertions depend on that title.
    ''' </summary>
    Private Function AddPeriod(periods As IPSFBO_Periods, yearCode As String, periodCode As String, periodEnd As Date) As IPSFNetDataItem
        Dim list = periods.PeriodList()
        Dim item = list.AddNew()
        item.SetValue(PSFCI_Period.FieldIndices.ciYearCode, yearCode)
        item.SetValue(PSFCI_Period.FieldIndices.ciPeriod, periodCode)
        item.SetValue(PSFCI_Period.FieldIndices.ciTitle, "Period " & periodCode)
        item.SetValue(PSFCI_Period.FieldIndices.ciPeriodEnd, periodEnd)
        ' The calling test fails here if the save is refused, instead of failing later on a read
        ' with a less clear cause.
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, periods.UpdateData(item))
        Return item
    End Function

    <Fact>
    Public Sub CreateReadChangeAndDeleteAPeriod()
        Using periods = NewPeriods()
            Dim added = AddPeriod(periods, "2031", "01", #1/31/2031#)
            ' After a successful save the item reports the OK state rather than a new or changed
            ' one.
            Assert.Equal(DataStates.PSFDS_OK, added.State)

            Dim read = periods.Period("2031", "01")
            Assert.Equal("Period 01", read.Value(PSFCI_Period.FieldIndices.ciTitle))
            Assert.Equal(#1/31/2031#, read.Value(PSFCI_Period.FieldIndices.ciPeriodEnd))

            read.SetValue(PSFCI_Period.FieldIndices.ciTitle, "January")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, periods.UpdateData(read))
            ' Reading again by key shows that the new title was stored and was not only set on the
            ' item in memory.
            Assert.Equal("January", periods.Period("2031", "01").Value(PSFCI_Period.FieldIndices.ciTitle))

            Dim toDelete = periods.Period("2031", "01")
            ' MarkDeleted only flags the item; the row is removed by the UpdateData that follows
            ' it.
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, periods.UpdateData(toDelete))
            Assert.Equal(PSFBO_Periods_Base.PeriodTypes.DoesNotExist, periods.CheckPeriod("2031", "01"))
        End Using
    End Sub

    <Fact>
    Public Sub AListReadsWithAFilterAndAnOrder()
        Using periods = NewPeriods()
            AddPeriod(periods, "2032", "01", #1/31/2032#)
            AddPeriod(periods, "2032", "02", #2/29/2032#)
            AddPeriod(periods, "2033", "01", #1/31/2033#)
            ' The filter and the order are passed as SQL fragments. Two of the three added periods
            ' are in 2032, and descending order puts period 02 before 01.
            Dim list = periods.PeriodList("[YEARCODE]='2032'", "[PERIOD] DESC")
            Assert.Equal(2, list.Count)
            Assert.Equal("02", list.Item(0).Value(PSFCI_Period.FieldIndices.ciPeriod))
            Assert.Equal(#1/31/2032#, list.Item(1).Value(PSFCI_Period.FieldIndices.ciPeriodEnd))
        End Using
    End Sub

    <Fact>
    Public Sub PeriodChecksFindDatesAndTheRegister()
        Using periods = NewPeriods()
            AddPeriod(periods, "2034", "01", #1/31/2034#)
            AddPeriod(periods, "2034", "02", #2/28/2034#)
            ' The test expects CheckPeriod to report this period, whose end is Date.MinValue, as
            ' the register period.
            AddPeriod(periods, "2034", "R", Date.MinValue)
            Assert.Equal(PSFBO_Periods_Base.PeriodTypes.Normal, periods.CheckPeriod("2034", "02"))
            Assert.Equal(PSFBO_Periods_Base.PeriodTypes.Register, periods.CheckPeriod("2034", "R"))
            ' Period 02 runs from after the 31 January end of period 01 to 28 February, so 10
            ' February falls inside it and 10 January does not.
            Assert.True(periods.DateInPeriod("2034", "02", #2/10/2034#))
            Assert.False(periods.DateInPeriod("2034", "02", #1/10/2034#))
            ' With the last two arguments False and True, the test expects 10 March, a date after
            ' the end of period 02, to count as in that period.
            Assert.True(periods.DateInPeriod("2034", "02", #3/10/2034#, False, True))
            ' For 3 February the test expects period 02, the period whose span contains that date.
            Assert.Equal("02", periods.LatestPeriod(#2/3/2034#).Value(PSFCI_Period.FieldIndices.ciPeriod))
            Assert.Equal("R", periods.RegisterPeriod().Value(PSFCI_Period.FieldIndices.ciPeriod))
            ' Only the end date is checked, because which period covers today depends on rows that
            ' other tests in the shared database added.
            Assert.True(CDate(periods.TodaysPeriod().Value(PSFCI_Period.FieldIndices.ciPeriodEnd)) >= Date.Today)
        End Using
    End Sub

    <Fact>
    Public Sub AListThatFailsPartWaySavesNothing()
        Using periods = NewPeriods()
            Dim list = periods.PeriodList("1=0")
            ' Both items carry year 2035 and period 01, so the second duplicates the key of the
            ' first.
            For Each title In {"first", "second"}
                Dim item = list.AddNew()
                item.SetValue(PSFCI_Period.FieldIndices.ciYearCode, "2035")
                item.SetValue(PSFCI_Period.FieldIndices.ciPeriod, "01")
                item.SetValue(PSFCI_Period.FieldIndices.ciTitle, title)
                item.SetValue(PSFCI_Period.FieldIndices.ciPeriodEnd, #1/31/2035#)
            Next
            ' The whole list is refused as fatal. The later check that 2035/01 does not exist
            ' shows that the first item was not kept either.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, periods.UpdateData(list))
            Assert.Equal(2405, periods.Errors.Number(0))
            ' The expected message is the resource format for the same error number, filled in
            ' with the year and the period of the duplicate.
            Assert.Equal(String.Format(MelretixResources.GetErrorFormat(2405), "2035", "01"), periods.Errors(0))
            Assert.Equal(PSFBO_Periods_Base.PeriodTypes.DoesNotExist, periods.CheckPeriod("2035", "01"))
        End Using
    End Sub

    <Fact>
    Public Sub APeriodWithoutAnEndDateIsRefused()
        Using periods = NewPeriods()
            Dim item = periods.PeriodList("1=0").AddNew()
            item.SetValue(PSFCI_Period.FieldIndices.ciYearCode, "2036")
            item.SetValue(PSFCI_Period.FieldIndices.ciPeriod, "01")
            ' A missing end date is a recoverable error, unlike the duplicate key above, which is
            ' fatal.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, periods.UpdateData(item))
            Assert.Equal(2407, periods.Errors.Number(0))
        End Using
    End Sub

    <Fact>
    Public Sub ItemsAndListsGoToXmlAndBack()
        Using periods = NewPeriods()
            AddPeriod(periods, "2037", "01", #1/31/2037#)
            Dim item = periods.Period("2037", "01")
            Dim copy As IPSFNetDataItem = New PSFCI_Period()
            ' The stored item's XmlData is read into a fresh PSFCI_Period; the title and the OK
            ' state survive the round trip.
            DirectCast(copy, IPSFSerialiseXml).Deserialise(DirectCast(item, IPSFSerialiseXml).XmlData())
            Assert.Equal("Period 01", copy.Value(PSFCI_Period.FieldIndices.ciTitle))
            Assert.Equal(DataStates.PSFDS_OK, copy.State)

            Dim list = periods.PeriodList("[YEARCODE]='2037'")
            Dim listCopy As IPSFNetDataList = New PSFCL_Periods()
            ' The copy list is given the fixture's session before Deserialise is called, matching
            ' the list it copies.
            listCopy.Session = _fixture.Session
            DirectCast(listCopy, IPSFSerialiseXml).Deserialise(DirectCast(list, IPSFSerialiseXml).XmlData())
            Assert.Equal(1, listCopy.Count)
            Assert.Equal(#1/31/2037#, listCopy.Item(0).Value(PSFCI_Period.FieldIndices.ciPeriodEnd))
        End Using
    End Sub

    <Fact>
    Public Sub AListBindsAndCopiesToADataTable()
        Using periods = NewPeriods()
            AddPeriod(periods, "2038", "01", #1/31/2038#)
            Dim list = periods.PeriodList("[YEARCODE]='2038'")
            ' GetItemProperties(Nothing) returns descriptors for the list's own items, which can
            ' be indexed by column name such as TITLE.
            Dim properties = DirectCast(list, ComponentModel.ITypedList).GetItemProperties(Nothing)
            Dim binding = DirectCast(list, ComponentModel.IBindingList)
            Assert.Equal(1, binding.Count)
            Assert.Equal("Period 01", properties("TITLE").GetValue(binding(0)))
            ' Setting the value through the descriptor changes the underlying item, which is then
            ' flagged as modified.
            properties("TITLE").SetValue(binding(0), "Bound")
            Assert.True(list.Item(0).Modified)

            ' Only three columns are requested; the first row carries the stored period code and
            ' end date.
            Dim table = list.CopyToDataTable({"YEARCODE", "PERIOD", "PERIODEND"})
            Assert.Equal("01", table.Rows(0)("PERIOD"))
            Assert.Equal(#1/31/2038#, table.Rows(0)("PERIODEND"))

            ' Resynch is called while the item holds an unsaved change, and the list still has
            ' exactly one item afterwards.
            list.Resynch()
            Assert.Equal(1, list.Count)
        End Using
    End Sub

End Class
