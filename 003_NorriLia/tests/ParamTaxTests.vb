''' <summary>
''' Tests numeric and string parameters, and the tax lookups built on them, against the shared
''' library database. Each test gets its business object from a helper that attaches the fixture's
''' session before any call. Where it matters, the test also checks the value with direct SQL, which
''' shows the value was stored and not only held by the object. The xUnit collection attribute puts
''' these tests with the other Library tests. Those tests share one LibraryFixture instance and do
''' not run in parallel, so rows written here stay visible to later tests unless a test removes
''' them.
''' </summary>
<Collection("Library")>
Public Class ParamTaxTests

    ''' <summary>
    ''' Shared by every test in the collection; it supplies the session and the raw SQL helpers,
    ''' Execute and Scalar.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' The fixture's session is attached before the object is returned, so no test uses a
    ''' parameters object without one.
    ''' </summary>
    Private Function NewParams() As IPSFBO_Params
        Dim params As IPSFBO_Params = New PSFBO_Params()
        params.SetSession(_fixture.Session)
        Return params
    End Function

    Private Function NewTaxes() As IPSFBO_Taxes
        Dim taxes As IPSFBO_Taxes = New PSFBO_Taxes()
        taxes.SetSession(_fixture.Session)
        Return taxes
    End Function

    <Fact>
    Public Sub SetAndIncrementANumericParameter()
        Using params = NewParams()
            params.SetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTBUDAMENDDOC, 40)
            Assert.Equal(40, params.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTBUDAMENDDOC))

            ' Worked example: the value is set to 40, then stepped once with no amount and once by
            ' 5. The asserted 46 shows that the one-argument overload adds 1.
            params.IncrementNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTBUDAMENDDOC)
            params.IncrementNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTBUDAMENDDOC, 5, LibraryFixture.Database)
            Assert.Equal(46, params.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTBUDAMENDDOC, LibraryFixture.Database))
            ' Reading the table directly shows that both increments reached the database, not only
            ' the object's own copy.
            Assert.Equal(46, _fixture.Scalar(LibraryFixture.Database, "SELECT [PARAMVALUE] FROM [M_PARAMNUMS] WHERE [PARAMKEY]=5100"))
        End Using
    End Sub

    <Fact>
    Public Sub ANumericParameterOfAnotherDatabaseIsCachedForThatDatabase()
        ' The fixture database is given 22 by a direct insert, while PARAMS2 is given 11 through
        ' the object. Reading each back shows that values are kept per database and one does not
        ' hide the other.
        _fixture.CreateDatabase("PARAMS2", "Company")
        _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_PARAMNUMS] ([PARAMKEY],[PARAMVALUE],[LOCKING]) VALUES (498,22,0)")
        Using params = NewParams()
            params.SetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_RULE_VERSION, 11, "PARAMS2")
            Assert.Equal(22, params.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_RULE_VERSION))
            Assert.Equal(11, params.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_RULE_VERSION, "PARAMS2"))
        End Using
    End Sub

    <Fact>
    Public Sub AMissingNumericParameterReadsAsItsDefault()
        Using params = NewParams()
            ' No row exists for either key, so the test expects the built-in defaults: 50 for one
            ' key and -1 for the other.
            Assert.Equal(50, params.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_MAXINPUTERRORS))
            Assert.Equal(-1, params.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTSTOCKCOSTINGXREF))
        End Using
    End Sub

    <Fact>
    Public Sub ALockedNumericParameterIsNeitherSetNorIncremented()
        ' The row is inserted with value 7 and LOCKING 2. The test expects neither the set to 99
        ' nor the increment to change it, so the read still returns 7.
        _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_PARAMNUMS] ([PARAMKEY],[PARAMVALUE],[LOCKING]) VALUES (4000,7,2)")
        Using params = NewParams()
            params.SetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTSTOCKCOSTINGID, 99)
            params.IncrementNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTSTOCKCOSTINGID)
            Assert.Equal(7, params.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTSTOCKCOSTINGID))
        End Using
    End Sub

    <Fact>
    Public Sub SetAndChangeAStringParameter()
        Using params = NewParams()
            params.SetStringParam(PSFBO_Params_Base.MELRETIXStringParams.PK_DEFSTK_IMAGE_LOCATION, "/images")
            Assert.Equal("/images", params.GetStringParam(PSFBO_Params_Base.MELRETIXStringParams.PK_DEFSTK_IMAGE_LOCATION))
            ' The first set of a string parameter also creates its row, with a title built from
            ' the key, as the direct read of TITLE shows.
            Assert.Equal("Param 2042", _fixture.Scalar(LibraryFixture.Database, "SELECT [TITLE] FROM [M_PARAMSTRINGS] WHERE [PARAMKEY]=2042"))

            params.SetStringParam(PSFBO_Params_Base.MELRETIXStringParams.PK_DEFSTK_IMAGE_LOCATION, "/pictures", LibraryFixture.Database)
            Assert.Equal("/pictures", params.GetStringParam(PSFBO_Params_Base.MELRETIXStringParams.PK_DEFSTK_IMAGE_LOCATION, LibraryFixture.Database))
        End Using
    End Sub

    <Fact>
    Public Sub TaxCodesRatesNamesAndTheDefaultCodeComeFromTheTaxKeylist()
        ' The tax keylist named by parameter 2036, with two keys, made through the keylists object.
        Using keylists As IPSFBO_Keylists = New PSFBO_Keylists()
            keylists.SetSession(_fixture.Session)
            ' The filter 1=0 matches no row, which gives an empty list to add the new keylist to
            ' without loading existing ones.
            Dim keylist = keylists.KeylistList("1=0").AddNew()
            keylist.SetValue(PSFCI_Keylist.FieldIndices.ciKeyList, "TAXTEST")
            keylist.SetValue(PSFCI_Keylist.FieldIndices.ciTitle, "Test tax rates")
            For Each taxKey In {New With {.Code = "S", .Title = "Standard 20", .Rate = 20D}, New With {.Code = "R", .Title = "Reduced", .Rate = 5D}}
                Dim key = keylist.AssocList(DataTypes.PSFDT_KEYLISTKEY).AddNew()
                key.SetValue(PSFCI_KeylistKey.FieldIndices.ciKeyListKey, taxKey.Code)
                key.SetValue(PSFCI_KeylistKey.FieldIndices.ciTitle, taxKey.Title)
                key.SetValue(PSFCI_KeylistKey.FieldIndices.ciKeylistValue, taxKey.Rate)
            Next
            ' One UpdateData call saves the keylist together with the two keys added to its
            ' associated list.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, keylists.UpdateData(keylist))
        End Using
        Using params = NewParams()
            params.SetStringParam(PSFBO_Params_Base.MELRETIXStringParams.PK_TAXCODE_KEYLIST, "TAXTEST")
            params.SetStringParam(PSFBO_Params_Base.MELRETIXStringParams.PK_DEFAULT_TAXCODE, "R")
        End Using
        Try
            Using taxes = NewTaxes()
                Dim codes = taxes.Codes().Tables("TAXCODES")
                ' The codes are sorted before comparison because the test checks only which codes
                ' come back, not their row order.
                Assert.Equal({"R", "S"}, codes.Rows.Cast(Of DataRow)().Select(Function(row) CStr(row("CODE"))).OrderBy(Function(code) code).ToArray())
                Assert.Equal(20D, taxes.Rate("S"))
                Assert.Equal("Reduced", taxes.Name("R"))
                Assert.Equal("R", taxes.DefaultCode())
                ' An unknown code has a rate of 0 and the name Standard.
                Assert.Equal(0D, taxes.Rate("X"))
                Assert.Equal("Standard", taxes.Name("X"))
            End Using
        Finally
            ' This runs in Finally so the string parameter rows are deleted even when an assertion
            ' above fails; later tests in the collection therefore do not read them.
            _fixture.Execute(LibraryFixture.Database, "DELETE FROM [M_PARAMSTRINGS] WHERE [PARAMKEY] IN (2036,2037)")
        End Try
    End Sub

End Class
