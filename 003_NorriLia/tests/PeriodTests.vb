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

    Private Function AddPeriod(periods As IPSFBO_Periods, yearCode As String, periodCode As String, periodEnd As Date) As IPSFNetDataItem
        Dim list = periods.PeriodList()
        Dim item = list.AddNew()
        item.SetValue(PSFCI_Period.FieldIndices.ciYearCode, yearCode)
        item.SetValue(PSFCI_Period.FieldIndices.ciPeriod, periodCode)
        item.SetValue(PSFCI_Period.FieldIndices.ciTitle, "Period " & periodCode)
        item.SetValue(PSFCI_Period.FieldIndices.ciPeriodEnd, periodEnd)
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, periods.UpdateData(item))
        Return item
    End Function

    <Fact>
    Public Sub CreateReadChangeAndDeleteAPeriod()
        DebugTrace.Enable()
        Using periods = NewPeriods()
            Dim added = AddPeriod(periods, "2031", "01", #1/31/2031#)
            Assert.Equal(DataStates.PSFDS_OK, added.State)

            Dim read = periods.Period("2031", "01")
            Assert.Equal("Period 01", read.Value(PSFCI_Period.FieldIndices.ciTitle))
            Assert.Equal(#1/31/2031#, read.Value(PSFCI_Period.FieldIndices.ciPeriodEnd))

            read.SetValue(PSFCI_Period.FieldIndices.ciTitle, "January")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, periods.UpdateData(read))
            Assert.Equal("January", periods.Period("2031", "01").Value(PSFCI_Period.FieldIndices.ciTitle))

            Dim toDelete = periods.Period("2031", "01")
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, periods.UpdateData(toDelete))
            Assert.Equal(PSFBO_Periods_Base.PeriodTypes.DoesNotExist, periods.CheckPeriod("2031", "01"))
        End Using
    End Sub

End Class
