''' <summary>
''' Exercises the currency business object against the shared library database. Each test gets a
''' fresh PSFBO_Currencies bound to the fixture's session, saves its own currency through
''' AddCurrency, and then checks reads, dated rate lookups, rounding, conversion and the numbered
''' refusals that UpdateData reports. Each test uses its own codes, XTA to XTH, because the
''' collection fixture and its database outlive every test and stored rows stay behind. Direct SQL
''' through the fixture seeds rows the business object would refuse or does not own, such as
''' document types and zero rates, and inspects tables afterwards. The home-currency test removes
''' its EUR currency and setting in a Finally block, so later sessions choose as before.
''' </summary>
<Collection("Library")>
Public Class CurrencyTests

    ''' <summary>
    ''' Collection fixture injected by xUnit; it supplies the session, the database name and the
    ''' Execute and Scalar helpers used for set-up and checks.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' Each call returns a new business object on the fixture's single session; callers dispose it
    ''' with Using, and every save or lookup in a test goes through that one instance.
    ''' </summary>
    Private Function NewCurrencies() As IPSFBO_Currencies
        Dim currencies As IPSFBO_Currencies = New PSFBO_Currencies()
        currencies.SetSession(_fixture.Session)
        Return currencies
    End Function

    ''' <summary>
    ''' A new currency comes with a starting rate of 1 from 1 Jan 1900; a second rate of 1.25
    ''' starts on 1 Jan 2030.
    ''' </summary>
    Private Sub AddCurrency(currencies As IPSFBO_Currencies, code As String, displayDecimals As Integer)
        ' The filter 1=0 matches no rows, so the list comes back empty and serves only to create
        ' the new item; the starting rate counted later is already attached to that item.
        Dim currency = currencies.CurrencyList("1=0", String.Empty).AddNew()
        currency.SetValue(PSFCI_Currency.FieldIndices.ciCurrency, code)
        currency.SetValue(PSFCI_Currency.FieldIndices.ciTitle, "Currency " & code)
        currency.SetValue(PSFCI_Currency.FieldIndices.ciSymbol, "$")
        currency.SetValue(PSFCI_Currency.FieldIndices.ciDisplayDecimals, displayDecimals)
        ' The added rate follows the starting one, so a read shows two rates with the 2030 rate at
        ' index 1.
        Dim rate = currency.AssocList(DataTypes.PSFDT_CURRENCYRATE).AddNew()
        rate.SetValue(PSFCI_CurrencyRate.FieldIndices.ciStartDate, #1/1/2030#)
        rate.SetValue(PSFCI_CurrencyRate.FieldIndices.ciRate, 1.25D)
        ' The save is asserted here, so a refused currency fails the calling test at once rather
        ' than at a later lookup.
        Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, currencies.UpdateData(currency))
    End Sub


    <Fact>
    Public Sub CreateReadChangeAndDeleteACurrencyWithItsRates()
        Using currencies = NewCurrencies()
            AddCurrency(currencies, "XTA", 3)

            Dim read = currencies.Currency("XTA")
            Assert.Equal("Currency XTA", read.Value(PSFCI_Currency.FieldIndices.ciTitle))
            Assert.Equal(3, read.Value(PSFCI_Currency.FieldIndices.ciDisplayDecimals))
            ' Two rates: the starting rate from 1900 and the 1.25 from 2030.
            Assert.Equal(2, read.AssocList(DataTypes.PSFDT_CURRENCYRATE).Count)
            Dim codes As New List(Of String)
            ' Called without arguments, CurrencyList lists the stored currencies; XTA is only
            ' checked to be among them, since other tests leave their own currencies in the shared
            ' database.
            For Each item As IPSFNetDataItem In currencies.CurrencyList()
                codes.Add(CStr(item.Value(PSFCI_Currency.FieldIndices.ciCurrency)))
            Next
            Assert.Contains("XTA", codes)

            ' Change the title and the 2030 rate, add a rate from 2031.
            read.SetValue(PSFCI_Currency.FieldIndices.ciTitle, "Test dollar")
            Dim rates = read.AssocList(DataTypes.PSFDT_CURRENCYRATE)
            ' Index 1 is the 2030 rate; the starting rate at index 0 stays at 1.
            rates.Item(1).SetValue(PSFCI_CurrencyRate.FieldIndices.ciRate, 1.5D)
            Dim newRate = rates.AddNew()
            newRate.SetValue(PSFCI_CurrencyRate.FieldIndices.ciStartDate, #1/1/2031#)
            newRate.SetValue(PSFCI_CurrencyRate.FieldIndices.ciRate, 2D)
            ' One UpdateData call saves the title change, the changed rate and the new rate
            ' together.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, currencies.UpdateData(read))
            Assert.Equal("Test dollar", currencies.Currency("XTA").Value(PSFCI_Currency.FieldIndices.ciTitle))
            ' Rate returns the rate with the latest start date on or before the given date: June
            ' 2030 falls under 1 Jan 2030 (now 1.5), and June 2031 falls under 1 Jan 2031 (2).
            Assert.Equal(1.5D, CDec(currencies.Rate("XTA", #6/1/2030#).Value(PSFCI_CurrencyRate.FieldIndices.ciRate)))
            Assert.Equal(2D, CDec(currencies.Rate("XTA", #6/1/2031#).Value(PSFCI_CurrencyRate.FieldIndices.ciRate)))

            ' Delete the 2031 rate on its own, then the currency with its other rates.
            Dim rate2031 = currencies.Rate("XTA", #6/1/2031#)
            rate2031.MarkDeleted()
            ' A rate item is saved on its own, without its currency.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, currencies.UpdateData(rate2031))
            ' With the 2031 rate gone, June 2031 falls back to the 2030 rate of 1.5.
            Assert.Equal(1.5D, CDec(currencies.Rate("XTA", #6/1/2031#).Value(PSFCI_CurrencyRate.FieldIndices.ciRate)))

            Dim toDelete = currencies.Currency("XTA")
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, currencies.UpdateData(toDelete))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, currencies.CheckCurrency("XTA"))
            ' D_CURRENCY holds the rate rows keyed by currency code, so a count of 0 shows the
            ' remaining rates went with the currency.
            Assert.Equal(0, _fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [D_CURRENCY] WHERE [CURRENCY]='XTA'"))
        End Using
    End Sub

    <Fact>
    Public Sub DecimalPlacesRatesConversionAndRounding()
        Using currencies = NewCurrencies()
            AddCurrency(currencies, "XTB", 3)

            ' XTB keeps 3 places: CheckDP accepts 1.234 and refuses 1.2345, and 1.23456 rounds to
            ' 1.235.
            Assert.Equal(3, currencies.CurrencyDP("XTB"))
            Assert.True(currencies.CheckDP("XTB", 1.234D))
            Assert.False(currencies.CheckDP("XTB", 1.2345D))
            Assert.Equal(1.235D, currencies.RoundToCurrency(1.23456D, "XTB"))
            ' Home currency: PK_HOMEDECIMAL, 2 when not stored.
            Assert.Equal(2, currencies.CurrencyDP())
            ' Without a code, the home currency's 2 places apply, so 1.23456 becomes 1.23.
            Assert.Equal(1.23D, currencies.RoundToCurrency(1.23456D))

            ' June 2029 precedes the 2030 rate, so the starting rate of 1 applies.
            Assert.Equal(1D, CDec(currencies.Rate("XTB", #6/1/2029#).Value(PSFCI_CurrencyRate.FieldIndices.ciRate)))
            Assert.Equal(1.25D, CDec(currencies.Rate("XTB", #6/1/2030#).Value(PSFCI_CurrencyRate.FieldIndices.ciRate)))

            Dim errorAmount As Decimal
            ' 100.0005 × 1.25 = 125.000625, which rounds to 125.001 at XTB's 3 places. The
            ' reported 0.0003 agrees with that result taken back at the rate: 125.001 / 1.25 =
            ' 100.0008, less 100.0005.
            Assert.Equal(125.001D, currencies.FromBase("XTB", 100.0005D, #6/1/2030#, errorAmount))
            Assert.Equal(0.0003D, errorAmount)
            ' 100 / 1.25 = 80 exactly, so nothing is lost to rounding and errorAmount is 0.
            Assert.Equal(80D, currencies.ToBase("XTB", 100D, #6/1/2030#, errorAmount))
            Assert.Equal(0D, errorAmount)
            ' A code in lower case converts at the same rate, and a stored zero rate is passed over.
            Assert.Equal(80D, currencies.ToBase("xtb", 100D, #6/2/2030#, errorAmount))
            ' Written with SQL because the business object refuses a zero rate (2206 in a later
            ' test); from 2031 on, XTB now has a stored rate of 0.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [D_CURRENCY] ([CURRENCY],[STARTDATE],[RATE]) VALUES ('XTB',@P1,0)", #1/1/2031#)
            ' The result is still 80: the zero rate is passed over and the 1.25 from 2030 is used.
            Assert.Equal(80D, currencies.ToBase("XTB", 100D, #6/1/2031#, errorAmount))
        End Using
    End Sub

    <Fact>
    Public Sub ARateBeforeTheFirstStartDateIsRefused()
        Using currencies = NewCurrencies()
            AddCurrency(currencies, "XTC", 2)
            ' 1 Jan 1899 is before the 1900 starting rate, so no rate covers it and Rate throws
            ' instead of returning an item.
            Assert.Throws(Of MelretixInvalidArgumentException)(Sub() currencies.Rate("XTC", #1/1/1899#))
        End Using
    End Sub

    <Fact>
    Public Sub ACurrencyCodeInUseOrTwiceIsRefused()
        Using currencies = NewCurrencies()
            AddCurrency(currencies, "XTD", 2)

            ' A second currency with the same code.
            Dim again = currencies.CurrencyList("1=0", String.Empty).AddNew()
            again.SetValue(PSFCI_Currency.FieldIndices.ciCurrency, "XTD")
            again.SetValue(PSFCI_Currency.FieldIndices.ciTitle, "Twice")
            ' This item has the same code as the stored XTD, so the save fails as FatalError with
            ' 2208 among the reported numbers.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, currencies.UpdateData(again))
            Assert.Contains(2208, ErrorNumbers(currencies))

            ' A second rate with the same start date.
            Dim rate = currencies.Currency("XTD").AssocList(DataTypes.PSFDT_CURRENCYRATE).AddNew()
            ' The code is set on the rate explicitly; its start date repeats XTD's stored 2030
            ' rate, which gives 2207.
            rate.SetValue(PSFCI_CurrencyRate.FieldIndices.ciCurrency, "XTD")
            rate.SetValue(PSFCI_CurrencyRate.FieldIndices.ciStartDate, #1/1/2030#)
            rate.SetValue(PSFCI_CurrencyRate.FieldIndices.ciRate, 3D)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, currencies.UpdateData(rate))
            Assert.Contains(2207, ErrorNumbers(currencies))

            ' The same code twice in a list, the same start date twice in a currency.
            Dim list = currencies.CurrencyList("1=0", String.Empty)
            For Each code In {"XTF", "XTF"}
                Dim item = list.AddNew()
                item.SetValue(PSFCI_Currency.FieldIndices.ciCurrency, code)
                item.SetValue(PSFCI_Currency.FieldIndices.ciTitle, "Twice")
            Next
            ' Neither XTF is stored, so only the clash inside the list is reported: exactly 2210.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, currencies.UpdateData(list))
            Assert.Equal({2210}, ErrorNumbers(currencies))
            ' The first XTF item is reused; its two new rates share a start date, which gives
            ' exactly 2211 and still stores nothing.
            Dim twoRates = list.Item(0)
            For i = 1 To 2
                Dim sameDate = twoRates.AssocList(DataTypes.PSFDT_CURRENCYRATE).AddNew()
                sameDate.SetValue(PSFCI_CurrencyRate.FieldIndices.ciStartDate, #1/1/2030#)
                sameDate.SetValue(PSFCI_CurrencyRate.FieldIndices.ciRate, 2D)
            Next
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, currencies.UpdateData(twoRates))
            Assert.Equal({2211}, ErrorNumbers(currencies))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, currencies.CheckCurrency("XTF"))

            ' A document type in that currency: it can't be deleted.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.NotInUse, currencies.CheckCurrency("XTD"))
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_DOCTYPE] ([DOCTYPE],[CURRENCY]) VALUES ('QXTD','XTD')")
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, currencies.CheckCurrency("XTD"))
            Dim toDelete = currencies.Currency("XTD")
            toDelete.MarkDeleted()
            ' The refused delete (2209) leaves XTD stored and still in use.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, currencies.UpdateData(toDelete))
            Assert.Contains(2209, ErrorNumbers(currencies))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, currencies.CheckCurrency("XTD"))
        End Using
    End Sub

    <Fact>
    Public Sub AListWithARefusedDeleteSavesNothing()
        Using currencies = NewCurrencies()
            AddCurrency(currencies, "XTG", 2)
            AddCurrency(currencies, "XTH", 2)
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_DOCTYPE] ([DOCTYPE],[CURRENCY]) VALUES ('QXTG','XTG')")

            ' XTH is changed first; the delete of XTG after it is refused, as XTG is in use.
            Dim list = currencies.CurrencyList("[CURRENCY] IN ('XTG','XTH')", "[CURRENCY] DESC")
            list.Item(0).SetValue(PSFCI_Currency.FieldIndices.ciTitle, "Changed")
            list.Item(1).MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, currencies.UpdateData(list))
            Assert.Contains(2209, ErrorNumbers(currencies))
            ' XTH keeps its old title: the list is saved as one unit, so the refusal of XTG also
            ' drops the change to XTH made before it.
            Assert.Equal("Currency XTH", currencies.Currency("XTH").Value(PSFCI_Currency.FieldIndices.ciTitle))
        End Using
    End Sub

    <Fact>
    Public Sub ACurrencyWithoutTitleOrARateBelowZeroIsRefused()
        Using currencies = NewCurrencies()
            Dim currency = currencies.CurrencyList("1=0", String.Empty).AddNew()
            currency.SetValue(PSFCI_Currency.FieldIndices.ciCurrency, "XTE")
            ' A code alone is a recoverable error, with exactly 2203 for the missing title.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, currencies.UpdateData(currency))
            Assert.Equal({2203}, ErrorNumbers(currencies))

            ' A title without a symbol is enough.
            currency.SetValue(PSFCI_Currency.FieldIndices.ciTitle, "Test euro")
            ' Item(0) is the starting rate the unsaved currency already carries; setting it to 0
            ' gives exactly 2206.
            currency.AssocList(DataTypes.PSFDT_CURRENCYRATE).Item(0).SetValue(PSFCI_CurrencyRate.FieldIndices.ciRate, 0D)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, currencies.UpdateData(currency))
            Assert.Equal({2206}, ErrorNumbers(currencies))
            ' Neither refused save stored XTE.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, currencies.CheckCurrency("XTE"))
        End Using
    End Sub

    <Fact>
    Public Sub TheHomeCurrencyIsARate1CurrencyAndIsKeptAsASetting()
        ' Shared tail of the DELETE and SELECT statements on the system settings table.
        Const HomeSetting As String = "FROM [M_SETTINGS] WHERE [CLASS]='CURRENCIES' AND [SETTING]='HOME_CURRENCY'"
        Using currencies = NewCurrencies()
            AddCurrency(currencies, "EUR", 2)
            Try
                ' With no stored setting, the new session has to choose a home currency itself.
                _fixture.Execute("PSFSYSTEM", "DELETE " & HomeSetting)
                ' GBP is expected when the database holds a GBP rate of 1; otherwise EUR, which
                ' AddCurrency gave a rate of 1 from 1900.
                Dim expected = If(CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [D_CURRENCY] WHERE [CURRENCY]='GBP' AND [RATE]=1")) > 0, "GBP", "EUR")
                Using access As New [Shared].PsfDatabaseAccess()
                    ' A fresh session is opened because the fixture's session started before the
                    ' setting was removed.
                    Assert.True(access.InitialiseSession(False, _fixture.Server, LibraryFixture.Database, LibraryFixture.User, LibraryFixture.Company, LibraryFixture.Password))
                    Assert.Equal(expected, access.Session.HomeCurrency)
                End Using
                ' The chosen currency was written back as the HOME_CURRENCY setting.
                Assert.Equal(expected, _fixture.Scalar("PSFSYSTEM", "SELECT [VALUE] " & HomeSetting))
            Finally
                ' Other tests keep the home currency they would have had without this one.
                Dim euro = currencies.Currency("EUR")
                ' EUR is removed first so that later sessions cannot settle on it.
                euro.MarkDeleted()
                currencies.UpdateData(euro)
                ' Removing the setting lets the next session choose again instead of reading EUR.
                _fixture.Execute("PSFSYSTEM", "DELETE " & HomeSetting)
            End Try
        End Using
    End Sub

End Class
