Imports DocType = NorriLia.PSFCI_DocumentType.FieldIndices
Imports RangeField = NorriLia.PSFCI_DocumentTypeRange.FieldIndices

''' <summary>
''' Document types and their number ranges, document numbering and the document-type lookups of
''' PSFBO_Documents (accounting mode).
''' </summary>
<Collection("Library")>
Public Class DocumentTypeTests

    ''' <summary>
    ''' The collection fixture that every test here uses. It supplies the session, the database and
    ''' company names, and the Scalar and Execute helpers that let tests read or write tables
    ''' directly, without the business object.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture

    ''' <summary>
    ''' xUnit passes the fixture in because of the Collection attribute. Every class in the
    ''' "Library" collection shares that one instance, so its session and database are common to all
    ''' of them.
    ''' </summary>
    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' Each test gets a fresh PSFBO_Documents. The session is set before the object is returned, so
    ''' callers never hold one without a session.
    ''' </summary>
    Private Function NewDocuments() As IPSFBO_Documents
        Dim documents As IPSFBO_Documents = New PSFBO_Documents()
        documents.SetSession(_fixture.Session)
        Return documents
    End Function

    ''' <summary>
    ''' Builds a document type that is not yet saved. Nothing reaches the database until UpdateData
    ''' is called. The title is made from the code, so "DTA" gets "Type DTA", which the first test
    ''' reads back. The tests use rangeType "A" for automatic numbering, "C" for controlled
    ''' numbering and "N" for no numbering.
    ''' </summary>
    Private Shared Function NewDocType(documents As IPSFBO_Documents, code As String, rangeType As String) As IPSFNetDataItem
        Dim item = documents.DocTypeList().AddNew()
        item.SetValue(DocType.ciDocType, code)
        item.SetValue(DocType.ciTitle, "Type " & code)
        item.SetValue(DocType.ciRangeType, rangeType)
        Return item
    End Function

    ''' <summary>
    ''' Adds a range as a child item of the type, so it is saved together with its parent. The next
    ''' number starts at the first number, so a new range 10–12 hands out 10 first.
    ''' </summary>
    Private Shared Sub AddRange(docType As IPSFNetDataItem, first As Integer, last As Integer)
        Dim range = docType.AssocList(DataTypes.PSFDT_DOCTYPERANGE).AddNew()
        range.SetValue(RangeField.ciFirstNumber, first)
        range.SetValue(RangeField.ciNextNumber, first)
        range.SetValue(RangeField.ciLastNumber, last)
    End Sub

    ''' <summary>
    ''' Reads NEXTNUMBER straight from D_DOCTYPERANGE. This lets a test see whether GetDocNum really
    ''' moved the counter, rather than trusting the business object. MIN gives one value even when
    ''' the type has several ranges.
    ''' </summary>
    Private Function NextNumber(code As String) As Integer
        Return CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT MIN([NEXTNUMBER]) FROM [D_DOCTYPERANGE] WHERE [DOCTYPE]=@P1", code))
    End Function

    ''' <summary>
    ''' Collects one field from every item of a list as text. Assert.Contains can then look for a
    ''' code without depending on the list's order.
    ''' </summary>
    Private Shared Function Codes(list As IPSFNetDataList, field As Integer) As List(Of String)
        Dim result As New List(Of String)
        For i = 0 To list.Count - 1
            result.Add(CStr(list.Item(i).Value(field)))
        Next
        Return result
    End Function


    ''' <summary>
    ''' Covers the full life of an automatic type: save it, read it back with its default range,
    ''' retitle it, then delete it. It then checks in the database that deleting the type also
    ''' removed its range rows.
    ''' </summary>
    <Fact>
    Public Sub CreateReadChangeAndDeleteADocumentType()
        Using documents = NewDocuments()
            Dim added = NewDocType(documents, "DTA", "A")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(added))

            Dim read = documents.DocType("DTA")
            Assert.Equal("Type DTA", read.Value(DocType.ciTitle))
            Assert.Equal("A", read.Value(DocType.ciRangeType))
            ' An automatic type gets one default range, 1 to 9999999.
            Dim ranges = read.AssocList(DataTypes.PSFDT_DOCTYPERANGE)
            Assert.Equal(1, ranges.Count)
            Assert.Equal(9999999, ranges.Item(0).Value(RangeField.ciLastNumber))
            ' The type was just saved and has no documents yet. It therefore reports NotInUse, not
            ' DoesNotExist or DefinitelyInUse.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.NotInUse, documents.CheckDocType("DTA"))
            Assert.Equal(PSFBO_Documents_Base.SeqControlTypes.Automatic, documents.SeqControl("DTA"))

            read.SetValue(DocType.ciTitle, "Changed")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(read))
            Assert.Equal("Changed", documents.DocType("DTA").Value(DocType.ciTitle))
            Assert.Contains("DTA", Codes(documents.DocTypeList(), DocType.ciDocType))

            ' The type is read again for the delete, rather than reusing the item that was just
            ' saved.
            Dim toDelete = documents.DocType("DTA")
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(toDelete))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, documents.CheckDocType("DTA"))
            ' Checks the database directly, since the business object cannot show rows that belong
            ' to a type it no longer has.
            Assert.Equal(0, CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [D_DOCTYPERANGE] WHERE [DOCTYPE]='DTA'")))
        End Using
    End Sub

    ''' <summary>
    ''' A controlled type ("C") takes its ranges from the caller. One range is edited and another is
    ''' deleted, both in a single save of the parent.
    ''' </summary>
    <Fact>
    Public Sub RangesOfAControlledTypeAreAddedChangedAndDeleted()
        Using documents = NewDocuments()
            Dim added = NewDocType(documents, "DTR", "C")
            AddRange(added, 1, 99)
            AddRange(added, 100, 199)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(added))

            Dim read = documents.DocType("DTR")
            Dim ranges = read.AssocList(DataTypes.PSFDT_DOCTYPERANGE)
            Assert.Equal(2, ranges.Count)
            ' Item 1 is the 100–199 range, so the later edit and delete below target known ranges.
            Assert.Equal(100, ranges.Item(1).Value(RangeField.ciFirstNumber))

            ' Both range changes are carried by the parent item. One UpdateData on `read` writes
            ' the new last number and removes range 1–99 together.
            ranges.Item(1).SetValue(RangeField.ciLastNumber, 150)
            ranges.Item(0).MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(read))

            ranges = documents.DocType("DTR").AssocList(DataTypes.PSFDT_DOCTYPERANGE)
            Assert.Equal(1, ranges.Count)
            Assert.Equal(150, ranges.Item(0).Value(RangeField.ciLastNumber))

            ' Changing the type to "no numbering" removes its ranges.
            read = documents.DocType("DTR")
            read.SetValue(DocType.ciRangeType, "N")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(read))
            Assert.Equal(0, documents.DocType("DTR").AssocList(DataTypes.PSFDT_DOCTYPERANGE).Count)
            ' SeqControl follows the range type. "N" gives None here, while "A" gave Automatic in
            ' the first test.
            Assert.Equal(PSFBO_Documents_Base.SeqControlTypes.None, documents.SeqControl("DTR"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentTypeRefusals()
        Using documents = NewDocuments()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(NewDocType(documents, "DTD", "A")))

            ' A code already in use.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(NewDocType(documents, "DTD", "A")))
            ' A repeated code is FatalError with error 1412. Contains only asks that 1412 be among
            ' the reported numbers.
            Assert.Contains(1412, ErrorNumbers(documents))

            ' A missing code.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(NewDocType(documents, "", "A")))
            Assert.Contains(1404, ErrorNumbers(documents))

            ' An automatic type with two ranges.
            Dim twoRanges = NewDocType(documents, "DTE", "A")
            ' An automatic type may not be given ranges of its own. Two ranges, 1–10 and 11–20,
            ' make the save fail with 1431.
            AddRange(twoRanges, 1, 10)
            AddRange(twoRanges, 11, 20)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(twoRanges))
            Assert.Contains(1431, ErrorNumbers(documents))

            ' An unknown currency.
            Dim badCurrency = NewDocType(documents, "DTF", "A")
            badCurrency.SetValue(DocType.ciCurrency, "QQQ")
            ' An unknown currency is a RecoverableError (2201), not a fatal one. The type is still
            ' not stored, as the DoesNotExist check for DTF below shows.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, documents.UpdateData(badCurrency))
            Assert.Contains(2201, ErrorNumbers(documents))

            ' Neither refused type was stored, whether the result was fatal or recoverable.
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, documents.CheckDocType("DTE"))
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DoesNotExist, documents.CheckDocType("DTF"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentTypeLookups()
        Using documents = NewDocuments()
            Dim added = NewDocType(documents, "DTL", "A")
            ' Reversal "F" is the setting that SignReversal reports below as FirstLine.
            added.SetValue(DocType.ciReversal, "F")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(added))

            ' Input is allowed by default; in accounting mode no initial status is given.
            Dim status As String = "unchanged"
            ' `status` starts with a marker value so the test can see that CanCreate overwrites it
            ' through its argument, here with "".
            Assert.True(documents.CanCreate("DTL", status))
            Assert.Equal("", status)
            ' An unknown type such as DTX cannot be used to create documents.
            Assert.False(documents.CanCreate("DTX", status))

            ' A type with documents is in use.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_DOCUMENT] ([DOCTYPE],[DOCNUM],[COMPANYCODE]) VALUES ('DTL',1,@P1)", LibraryFixture.Company)
            Assert.Equal(MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse, documents.CheckDocType("DTL"))

            Assert.Equal(PSFBO_Documents_Base.SignReversalType.FirstLine, documents.SignReversal("DTL"))
            ' This test stores no reversal setting for DTA, and SignReversal gives None for it.
            Assert.Equal(PSFBO_Documents_Base.SignReversalType.None, documents.SignReversal("DTA"))
            Assert.False(documents.HasTemplate("DTL"))
        End Using
    End Sub

    ''' <summary>
    ''' In automatic numbering, a call with the third argument False only reads the next number. A
    ''' call with True reserves the number, moves NEXTNUMBER on and raises the type's document
    ''' count.
    ''' </summary>
    <Fact>
    Public Sub AutomaticNumbersComeFromTheRangeAndAreReserved()
        Using documents = NewDocuments()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(NewDocType(documents, "DNA", "A")))

            Dim number As Integer
            ' Trace: a read returns 1 and leaves NEXTNUMBER at 1. Reserving returns 1 and moves it
            ' to 2, with ciDocCount at 1. The next read then returns 2.
            Assert.Equal(PSFBO_Documents.DNERR.DNERR_OK, documents.GetDocNum("DNA", number, False, False))
            Assert.Equal(1, number)
            Assert.Equal(1, NextNumber("DNA"))

            Assert.Equal(PSFBO_Documents.DNERR.DNERR_OK, documents.GetDocNum("DNA", number, True, False))
            Assert.Equal(1, number)
            Assert.Equal(2, NextNumber("DNA"))
            Assert.Equal(1, documents.DocType("DNA").Value(DocType.ciDocCount))

            Assert.Equal(PSFBO_Documents.DNERR.DNERR_OK, documents.GetDocNum("DNA", number, False, False))
            Assert.Equal(2, number)
        End Using
    End Sub

    <Fact>
    Public Sub ControlledNumbersMustBeNextInRangeAndFree()
        Using documents = NewDocuments()
            Dim added = NewDocType(documents, "DNC", "C")
            AddRange(added, 10, 12)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(added))

            ' Out of sequence: the caller gets the number it should have used.
            Dim number As Integer = 11
            ' The range is 10–12 and its next number is 10. Offering 11 gives DNERR_OUTOFSEQ and
            ' rewrites `number` to 10, the number the caller should have used.
            Assert.Equal(PSFBO_Documents.DNERR.DNERR_OUTOFSEQ, documents.GetDocNum("DNC", number, False, False))
            Assert.Equal(10, number)

            number = 50
            ' 50 lies outside 10–12, so the result is DNERR_OUTOFRANGE.
            Assert.Equal(PSFBO_Documents.DNERR.DNERR_OUTOFRANGE, documents.GetDocNum("DNC", number, False, False))

            number = 10
            ' Reserving 10 moves NEXTNUMBER from 10 to 11.
            Assert.Equal(PSFBO_Documents.DNERR.DNERR_OK, documents.GetDocNum("DNC", number, True, False))
            Assert.Equal(11, NextNumber("DNC"))

            ' The next number is taken by a stored document: the first free one after it is given.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_DOCUMENT] ([DOCTYPE],[DOCNUM],[COMPANYCODE]) VALUES ('DNC',11,@P1)", LibraryFixture.Company)
            number = 11
            ' A fourth argument of True lets GetDocNum give another number. 11 is held by a stored
            ' document, so the next free number, 12, comes back.
            Assert.Equal(PSFBO_Documents.DNERR.DNERR_OK, documents.GetDocNum("DNC", number, False, True))
            Assert.Equal(12, number)

            ' Without leave to use another number, a number in use is refused.
            number = 11
            Assert.NotEqual(PSFBO_Documents.DNERR.DNERR_OK, documents.GetDocNum("DNC", number, False, False))

            ' When every later number is used, none is free.
            _fixture.Execute(LibraryFixture.Database, "INSERT INTO [M_DOCUMENT] ([DOCTYPE],[DOCNUM],[COMPANYCODE]) VALUES ('DNC',12,@P1)", LibraryFixture.Company)
            number = 11
            ' 11 and 12 are both stored and 12 is the last number of the range. Nothing is free,
            ' so the result is DNERR_INUSE.
            Assert.Equal(PSFBO_Documents.DNERR.DNERR_INUSE, documents.GetDocNum("DNC", number, False, True))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentStatusesAreReadInPurchasingMode()
        ' The two statuses are written directly, because this test only exercises reading them.
        _fixture.Execute(LibraryFixture.Database, "INSERT INTO [MP_DOCSTATUS] ([POPSTATUS],[TITLE],[SETDETAILS],[COMMITAMOUNT],[DISPUTE]) VALUES ('DSOPEN','Open','N','Y','Never'),('DSSHUT','Closed','Y','N','Always')")
        Dim session = _fixture.Session
        ' The session is shared through the fixture. AppMode is switched to purchasing only for
        ' this test and put back in Finally, so the other tests still run in accounting mode even
        ' if an assertion fails.
        session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH
        Try
            Using documents = NewDocuments()
                Dim status = documents.DocumentStatus("DSSHUT")
                ' A State of PSFDS_OK shows that the status code was found.
                Assert.Equal(DataStates.PSFDS_OK, status.State)
                Assert.Equal("Closed", status.Value(PSFCI_DocumentStatus.FieldIndices.ciTitle))
                Assert.Equal("Always", status.Value(PSFCI_DocumentStatus.FieldIndices.ciDispute))

                Dim list = documents.DocumentStatusList()
                Assert.Contains("DSOPEN", Codes(list, PSFCI_DocumentStatus.FieldIndices.ciStatus))
                Assert.Contains("DSSHUT", Codes(list, PSFCI_DocumentStatus.FieldIndices.ciStatus))
            End Using
        Finally
            session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC
        End Try
    End Sub

End Class
