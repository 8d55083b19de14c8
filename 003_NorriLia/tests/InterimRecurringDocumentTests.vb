Imports System.Linq
Imports Interim = NorriLia.PSFCI_InterimDocument.FieldIndices
Imports InterimLine = NorriLia.PSFCI_InterimDetail.FieldIndices
Imports Recurring = NorriLia.PSFCI_RecurringDocument.FieldIndices

''' <summary>
''' Interim documents with their lines, and recurring sales documents (sales mode), through
''' PSFBO_Documents.
''' </summary>
<Collection("Library")>
Public Class InterimRecurringDocumentTests

    ''' <summary>
    ''' The library fixture is injected through the constructor and gives every test its session,
    ''' database name, company, group and SQL helpers.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' Each test gets its own documents object bound to the fixture's session and disposes it with
    ''' Using.
    ''' </summary>
    Private Function NewDocuments() As IPSFBO_Documents
        Dim documents As IPSFBO_Documents = New PSFBO_Documents()
        documents.SetSession(_fixture.Session)
        Return documents
    End Function


    ''' <summary>
    ''' Builds an unsaved interim header with the given type and one line per text, each at quantity
    ''' 2 and item value 12.5. Nothing is written until UpdateData is called. Passing no texts gives
    ''' a header with no lines, which InterimDocumentRefusals uses.
    ''' </summary>
    Private Shared Function NewInterim(documents As IPSFBO_Documents, type As String, ParamArray lines() As String) As IPSFNetDataItem
        Dim document = documents.InterimDocumentList().AddNew()
        document.SetValue(Interim.ciType, type)
        document.SetValue(Interim.ciDocDate, #3/1/2030#)
        document.SetValue(Interim.ciInfo1, "Interim " & type)
        For Each lineText In lines
            AddLine(document, lineText, 2D)
        Next
        Return document
    End Function

    ''' <summary>
    ''' Adds a row to the header's interim-detail list. The item value is always 12.5, which the
    ''' read-back in the first test checks.
    ''' </summary>
    Private Shared Sub AddLine(document As IPSFNetDataItem, text As String, quantity As Decimal)
        Dim line = document.AssocList(DataTypes.PSFDT_INTERIMDET).AddNew()
        line.SetValue(InterimLine.ciInfo1, text)
        line.SetValue(InterimLine.ciQuantity, quantity)
        line.SetValue(InterimLine.ciItemValue, 12.5D)
    End Sub

    ''' <summary>
    ''' Reads the document again by id and collects the first info text of each line in list order.
    ''' Assertions therefore compare line contents by position, after any saved deletions.
    ''' </summary>
    Private Function LineTexts(documents As IPSFBO_Documents, id As Integer) As List(Of String)
        Dim result As New List(Of String)
        Dim lines = documents.InterimDocument(id).AssocList(DataTypes.PSFDT_INTERIMDET)
        For i = 0 To lines.Count - 1
            result.Add(CStr(lines.Item(i).Value(InterimLine.ciInfo1)))
        Next
        Return result
    End Function

    <Fact>
    Public Sub CreateReadChangeAndDeleteAnInterimDocument()
        Using documents = NewDocuments()
            Dim added = NewInterim(documents, "INTA", "first", "second")
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(added))
            ' The id is taken from the added item after UpdateData, so the save writes the new key
            ' back into that same item.
            Dim id = CInt(added.Value(Interim.ciId))
            ' The number is drawn from the interim sequence of the type.
            Assert.True(CInt(added.Value(Interim.ciDocNum)) > 0)

            Dim read = documents.InterimDocument(id)
            Assert.Equal("INTA", read.Value(Interim.ciType))
            Assert.Equal("Interim INTA", read.Value(Interim.ciInfo1))
            Assert.Equal(#3/1/2030#, read.Value(Interim.ciDocDate))
            Assert.Equal(_fixture.Session.LoggedUserId, read.Value(Interim.ciUserId))
            Assert.Equal({"first", "second"}, LineTexts(documents, id))
            Assert.Equal(12.5D, CDec(documents.InterimDocument(id).AssocList(DataTypes.PSFDT_INTERIMDET).Item(0).Value(InterimLine.ciItemValue)))
            ' Checks that the new id is among the ids in the list filtered to type INTA. The
            ' filtered list is fetched once for its count and again for each index.
            Assert.Contains(id, Enumerable.Range(0, documents.InterimDocumentList("[TYPE]='INTA'").Count).Select(Function(i) CInt(documents.InterimDocumentList("[TYPE]='INTA'").Item(i).Value(Interim.ciId))))

            ' Change the header and a line, delete a line and add one.
            read.SetValue(Interim.ciInfo1, "Changed")
            ' Edits go through the read item's own line list, so one UpdateData of the header
            ' saves the changed line, the deleted line and the new line together.
            Dim lines = read.AssocList(DataTypes.PSFDT_INTERIMDET)
            lines.Item(0).SetValue(InterimLine.ciInfo1, "first changed")
            ' MarkDeleted only flags the second line; it disappears when the header is saved,
            ' leaving "first changed" then "third".
            lines.Item(1).MarkDeleted()
            AddLine(read, "third", 1D)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(read))
            Assert.Equal("Changed", documents.InterimDocument(id).Value(Interim.ciInfo1))
            Assert.Equal({"first changed", "third"}, LineTexts(documents, id))

            Dim toDelete = documents.InterimDocument(id)
            toDelete.MarkDeleted()
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(toDelete))
            ' Direct counts on the header table and the line table show that deleting the header
            ' removes its lines as well.
            Assert.Equal(0, CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [M_INTERIMDOC] WHERE [ID]=@P1", id)))
            Assert.Equal(0, CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [D_INTERIMDET] WHERE [DOC_ID]=@P1", id)))
        End Using
    End Sub

    <Fact>
    Public Sub InterimDocumentRefusals()
        ' Each refused save returns FatalError and records an error number on the documents
        ' object, which the following assertion looks for.
        Using documents = NewDocuments()
            ' No lines.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(NewInterim(documents, "INTB")))
            Assert.Contains(1408, ErrorNumbers(documents))

            ' No type.
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(NewInterim(documents, "", "line")))
            Assert.Contains(1437, ErrorNumbers(documents))

            ' A linked accounting document that does not exist.
            Dim linked = NewInterim(documents, "INTB", "line")
            ' Id 987654 is taken to be absent from the accounting documents.
            linked.SetValue(Interim.ciAccDocId, 987654)
            Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(linked))
            Assert.Contains(1438, ErrorNumbers(documents))

            ' None of the refused INTB headers reached the table.
            Assert.Equal(0, CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [M_INTERIMDOC] WHERE [TYPE]='INTB'")))
        End Using
    End Sub

    ''' <summary>
    ''' Recurring documents belong to sales: a quotation to copy and an invoice status the group may
    ''' use.
    ''' </summary>
    Private Sub InSalesMode(test As Action(Of IPSFBO_Documents))
        ' Switches the shared session to APPMODE_DIST for the test. The Finally block sets
        ' APPMODE_ACC again even when an assertion throws, so later tests do not inherit the sales
        ' mode.
        Dim session = _fixture.Session
        session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST
        Try
            Using documents = NewDocuments()
                test(documents)
            End Using
        Finally
            session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC
        End Try
    End Sub

    ''' <summary>
    ''' Builds an unsaved recurring entry from a name and a quotation number, with target status
    ''' RIOPEN, a start date and a title. Source type, target type and interval type are left unset;
    ''' the create test shows they read back as QUOT, SINV and M after saving.
    ''' </summary>
    Private Shared Function NewRecurring(documents As IPSFBO_Documents, name As String, quotation As Integer) As IPSFNetDataItem
        Dim item = documents.RecurringDocumentList(String.Empty).AddNew()
        item.SetValue(Recurring.ciName, name)
        item.SetValue(Recurring.ciDocNum, quotation)
        item.SetValue(Recurring.ciTargetStatus, "RIOPEN")
        item.SetValue(Recurring.ciStartDate, #4/1/2030#)
        item.SetValue(Recurring.ciTitle, "Recurring " & name)
        Return item
    End Function

    ''' <summary>
    ''' Seeds the tables directly: a QUOT document with the given number in the fixture company, and
    ''' a row giving the fixture group the RIOPEN status on SINV, the status NewRecurring names as
    ''' its target.
    ''' </summary>
    Private Sub AddQuotation(number As Integer)
        _fixture.Execute(LibraryFixture.Database, "INSERT INTO [MS_DOCUMENT] ([DOCTYPE],[DOCNUM],[COMPANYCODE]) VALUES ('QUOT',@P1,@P2)", number, LibraryFixture.Company)
        _fixture.Execute(LibraryFixture.Database, "INSERT INTO [DP_DOCUSERSTATUS] ([DOCTYPE],[POPSTATUS],[SQSUSERGROUP]) VALUES ('SINV','RIOPEN',@P1)", LibraryFixture.Group)
    End Sub

    <Fact>
    Public Sub CreateReadChangeAndDeleteARecurringDocument()
        ' Each recurring test seeds its own quotation number (501, 502), and the missing-quotation
        ' case uses 599, which is never seeded.
        AddQuotation(501)
        InSalesMode(
            Sub(documents)
                Dim added = NewRecurring(documents, "RECURA", 501)
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(added))

                ' Recurring entries are read back by name, not by id.
                Dim read = documents.RecurringDocument("RECURA")
                Assert.Equal("Recurring RECURA", read.Value(Recurring.ciTitle))
                Assert.Equal(501, read.Value(Recurring.ciDocNum))
                Assert.Equal("QUOT", read.Value(Recurring.ciSourceType))
                Assert.Equal("SINV", read.Value(Recurring.ciTargetType))
                Assert.Equal("M", read.Value(Recurring.ciIntervalType))
                ' The list filter on the name finds exactly one entry, so the name identifies a
                ' single row.
                Dim list = documents.RecurringDocumentList("[NAME]='RECURA'")
                Assert.Equal(1, list.Count)

                read.SetValue(Recurring.ciTitle, "Changed")
                read.SetValue(Recurring.ciInterval, 3)
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(read))
                Assert.Equal("Changed", documents.RecurringDocument("RECURA").Value(Recurring.ciTitle))
                Assert.Equal(3, documents.RecurringDocument("RECURA").Value(Recurring.ciInterval))

                Dim toDelete = documents.RecurringDocument("RECURA")
                toDelete.MarkDeleted()
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(toDelete))
                Assert.Equal(0, documents.RecurringDocumentList("[NAME]='RECURA'").Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub RecurringDocumentRefusals()
        AddQuotation(502)
        InSalesMode(
            Sub(documents)
                ' The first save must succeed so that the second one, with the same name, meets
                ' the duplicate check.
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.OK, documents.UpdateData(NewRecurring(documents, "RECURB", 502)))

                ' A name already in use.
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(NewRecurring(documents, "RECURB", 502)))
                Assert.Contains(1411, ErrorNumbers(documents))

                ' No name.
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError, documents.UpdateData(NewRecurring(documents, "", 502)))
                Assert.Contains(1405, ErrorNumbers(documents))

                ' No such quotation.
                Assert.Equal(MELRETIXBusinessObjectBase.StatusUpdateResult.RecoverableError, documents.UpdateData(NewRecurring(documents, "RECURC", 599)))
                Assert.Contains(1407, ErrorNumbers(documents))
                Assert.Equal(0, documents.RecurringDocumentList("[NAME]='RECURC'").Count)
            End Sub)
    End Sub

End Class
