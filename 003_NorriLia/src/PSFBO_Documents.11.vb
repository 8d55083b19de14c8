' Allocates a set of open document detail lines against each other in accounts mode, and posts
' whatever extra documents are needed so that the allocated lines balance. Allocate2 parses the
' "id=amount" list into a scratch XML document and fills its DTL elements from D_DETAILS. It then
' adds an AWO element for any net allocation difference, SPT elements for lines allocated only in
' part, and a CWO element for any net home-currency difference. Each SPT is posted as a pair of
' details on its source document, and AWO and CWO become new documents built from their type's
' template. Every element's detail is then stamped with a new allocation number. Options, the
' session locking flag, the event queue and the error scope are changed while the method runs and
' are handed back in the Finally block.
#Region "Imports"

Imports System
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports System.EnterpriseServices.CompensatingResourceManager

#End Region

Partial Public Class PSFBO_Documents
  Inherits PSFBO_Documents_Base

#Region "Other BOs"
''' <summary>
''' Returns True when the allocation is written. Returns False without throwing when references
''' cannot be reserved or when a posting or validation call reports failure. Throws on bad input or
''' on inconsistent details. AutoComplete lets the COM+ context vote to commit on a normal return
''' and to abort when an exception escapes, and CompleteTransaction(success) in the Finally block
''' passes on the same outcome. Both write-off document types are optional, but each becomes
''' required once its kind of difference arises.
''' </summary>
<AutoComplete(True)>
Public Function Allocate2(ByVal detailIds As String, _
                          ByVal currencyWriteoffDocumentType As String, _
                          ByVal allocationWriteoffDocumentType As String) As Boolean Implements IPSFBO_Documents.Allocate2
  'Allocate document details into one allocation.

  Dim success As Boolean = True
  ' Number of DTL elements built from the input; at least two are needed to form an allocation.
  Dim countDtl As Integer = 0
  ' Number of SPT elements created for part-allocated lines; reference reservation and split
  ' posting run only when this is above zero.
  Dim countSpt As Integer = 0
  ' Set when detailIds starts with "!": the whole allocation runs, then a final exception forces
  ' the outcome to failure.
  Dim goneBang As Boolean = False
  ' Running NID counter shared by the DTL, AWO, SPT and CWO elements, starting at 1 so each
  ' scratch element gets a distinct number; an SPT points back to its DTL through PID.
  Dim nextid As Integer = 1

  ' Scratch document with root PSFALLOC holding one child element per line; numbers are written as
  ' invariant-culture strings so they parse back the same way in later passes.
  Dim xml As New XmlDocument
  Dim saveReduceLocking As Boolean
  Dim saveOptions As MELRETIXOpts_Documents

  ' The current locking flag is saved here, forced on for the duration of the call, and restored
  ' in Finally.
  saveReduceLocking = ContextUtilities.Session.ReduceLocking()
  ' Options are snapshotted because the split and write-off postings overwrite many of them;
  ' Finally copies this snapshot back.
  saveOptions = New MELRETIXOpts_Documents
  saveOptions.CopyFrom(MyBase.Options)

  Try
    ' Begins the event queue and error scope; both are closed in Finally, the queue with the final
    ' success value.
    MELRETIXBusinessObjectBase.BeginEventQueue()
    MyBase.Errors.BeginUse()
    ContextUtilities.Session.ReduceLocking() = True

    ' Only accounts mode is supported; other modes fail with 1006.
    If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
      success = False
      Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(1006, "Accounting"))
    End If

    ' A null, empty or blank list fails with 1418 before any database work.
    If String.IsNullOrWhiteSpace(detailIds) Then
      success = False
      Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1418, detailIds), "detailIds")
    End If

    ' Write-off types are optional, but when one is given a template for it must exist, so a bad
    ' type is rejected before anything is posted.
    If Not String.IsNullOrWhiteSpace(currencyWriteoffDocumentType) Then
      If Not HasTemplate(currencyWriteoffDocumentType) Then
        success = False
        Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1418, currencyWriteoffDocumentType), "CurrencyWriteoffDocumentType")
      End If
    End If

    If Not String.IsNullOrWhiteSpace(allocationWriteoffDocumentType) Then

      If Not HasTemplate(allocationWriteoffDocumentType) Then
        success = False
        Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1418, allocationWriteoffDocumentType), "AllocationWriteoffDocumentType")
      End If
    End If

    ' Empty root; each pass below appends children or rewrites their attributes.
    xml.LoadXml("<PSFALLOC />")

    'detailIds is in this format 
    'nn=1.50, nn=1.80 etc, comma seperated

    If detailIds.StartsWith("!", StringComparison.OrdinalIgnoreCase) Then
      goneBang = True
      detailIds = detailIds.Substring(1)
    End If

    'Get the ids into here
    For Each detailData() As String In From detailId As String In detailIds.Split(",".ToCharArray()) Select detailId.Split("=".ToCharArray())

      ' Example: "!12=1.50,15" yields DTL NID 1 ID 12 AL 1.50 and DTL NID 2 ID 15 AL 0. An entry
      ' without an "=" part gets 0, which later means "allocate the line's full value". Duplicate
      ' ids are not merged and produce two DTL elements.
      Dim allocationAmount As Decimal
      If detailData.GetLength(0) < 2 Then
        allocationAmount = 0
      Else
        allocationAmount = CUtils.StrAsDec(detailData(1), 0)
      End If


      Dim xmlDtl As System.Xml.XmlElement

      ' Value attributes start at "0" and DI starts blank as placeholders; the database loop below
      ' overwrites them for each detail it finds.
      xmlDtl = xml.DocumentElement.AppendChild(xml.CreateElement("DTL"))
      xmlDtl.SetAttribute("NID", nextid.ToString(Globalization.CultureInfo.InvariantCulture))
      nextid += 1
      xmlDtl.SetAttribute("ID", CUtils.StrAsInt(detailData(0)).ToString(Globalization.CultureInfo.InvariantCulture))
      xmlDtl.SetAttribute("AL", allocationAmount.ToString(Globalization.CultureInfo.InvariantCulture))
      xmlDtl.SetAttribute("HV", "0")
      xmlDtl.SetAttribute("AV", "0")
      xmlDtl.SetAttribute("NV", "0")
      xmlDtl.SetAttribute("DV", "0")
      xmlDtl.SetAttribute("DI", String.Empty)

      countDtl += 1
    Next

    ' Fewer than two entries fail with 1800, because a single line cannot form an allocation.
    If countDtl < 2 Then
      success = False
      Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1800))
    End If
    'ok now we have an xml document with the details to be partpayed
    'We need to get the values.

    Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

      With sql

        Dim xmlDets As Xml.XmlNodeList
        Dim xmlDtl As Xml.XmlElement

        xmlDets = xml.DocumentElement.SelectNodes("DTL")

        Dim nominalNumber As String = String.Empty
        Dim accountNumber As String = String.Empty
        Dim ledgerType As String = String.Empty

        Dim allocationInvolvesLedgerTypes As Boolean
        ' Each DTL is looked up on its own. The query matches only details with status O or R and
        ' transaction type 0, so an unknown or already allocated id returns no row and fails with
        ' 1809, naming the id.
        For Each xmlDtl In xmlDets

          .Reset()
          .NoTableLocks = True
          .SetLimit(1)
          .AddTable("[D_DETAILS]", "[DT]")
          ' DC is the document's currency or, when that is null, the document type's currency.
          .AddField("[DT].[DOCTYPE],[DT].[DOCNUM],[DT].[VALUE],[DT].[ACCCURRENCY],[DT].[NOMCURRENCY]," &
                   "[DT].[DOCCURRENCY],[DT].[NOMINAL],[DT].[LEDGER],[DT].[ACCOUNT],ISNULL([D].[CURRENCY],[T].[CURRENCY]) [DC]," &
                   "[DT].[DOC_ID],[DT].[DOCTYPE],[DT].[DOCNUM],[D].[YEARCODE],[D].[PERIOD]," &
                   "[DT].[DOCDATE],[DT].[USERFIELD1],[DT].[USERFIELD2],[DT].[USERFIELD3]," &
                   "[DT].[TAXTYPE],[DT].[AUTHUSER],[DT].[DETAILSTATUS],[DT].[DUEDATE],[DT].[XLEDGER],[DT].[XACCOUNT],[DT].[DISCOUNT]")

          .AddStatementPredicate(String.Format("[DT].[ID]={0} AND [DT].[DETAILSTATUS] IN ({1},{2}) AND [DT].[TRANSACTIONTYPE]={3}",
                                     .AddParameter(CUtils.StrAsInt(xmlDtl.GetAttribute("ID"))),
                                     .AddParameter("O"),
                                     .AddParameter("R"),
                                     .AddParameter(0)))

          .AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_DOCUMENT]", "[D]")
          .AddJoinPredicate("[DT].[DOC_ID]=[D].[ID]")
          .AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_DOCTYPE]", "[T]")
          .AddJoinPredicate("[D].[DOCTYPE]=[T].[DOCTYPE]")

          Using ds As DataSet = MELRETIXBusinessObjectBase.QueryDataSet(sql)
            If ds.Tables(0).Rows.Count = 1 Then

              ' The first detail fixes the nominal, ledger and account for the whole allocation.
              ' Each later detail must match both nominal and account or the call fails with 1802;
              ' the ledger is not compared.
              If String.IsNullOrWhiteSpace(nominalNumber) Then
                nominalNumber = CUtils.DsFieldString(ds, "NOMINAL")
                ledgerType = CUtils.DsFieldString(ds, "LEDGER")
                accountNumber = CUtils.DsFieldString(ds, "ACCOUNT")
              Else
                If Not (CUtils.DsFieldString(ds, "NOMINAL") = nominalNumber AndAlso CUtils.DsFieldString(ds, "ACCOUNT") = accountNumber) Then
                  success = False
                  Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1802))
                End If
              End If

              ' HV, AV, NV and DV take the detail's VALUE, ACCCURRENCY, NOMCURRENCY and
              ' DOCCURRENCY columns. DI, DT, DN, YR and PD identify the source document for any
              ' split posting.
              xmlDtl.SetAttribute("HV", CUtils.DsFieldDecimal(ds, "VALUE").ToString(Globalization.CultureInfo.InvariantCulture))
              xmlDtl.SetAttribute("AV", CUtils.DsFieldDecimal(ds, "ACCCURRENCY").ToString(Globalization.CultureInfo.InvariantCulture))
              xmlDtl.SetAttribute("NV", CUtils.DsFieldDecimal(ds, "NOMCURRENCY").ToString(Globalization.CultureInfo.InvariantCulture))
              xmlDtl.SetAttribute("DV", CUtils.DsFieldDecimal(ds, "DOCCURRENCY").ToString(Globalization.CultureInfo.InvariantCulture))
              xmlDtl.SetAttribute("DC", CUtils.DsFieldString(ds, "DC"))
              xmlDtl.SetAttribute("DI", CUtils.DsFieldInteger(ds, "DOC_ID").ToString(Globalization.CultureInfo.InvariantCulture))
              xmlDtl.SetAttribute("DT", CUtils.DsFieldString(ds, "DOCTYPE"))
              ' Dates are written in the current culture, unlike the numeric attributes, and
              ' StrAsDate turns them back into dates when the split and write-off documents are
              ' built.
              xmlDtl.SetAttribute("DD", CUtils.DsFieldDate(ds, "DOCDATE").ToString(Globalization.CultureInfo.CurrentCulture))
              xmlDtl.SetAttribute("DN", CUtils.DsFieldInteger(ds, "DOCNUM").ToString(Globalization.CultureInfo.InvariantCulture))
              xmlDtl.SetAttribute("YR", CUtils.DsFieldString(ds, "YEARCODE"))
              xmlDtl.SetAttribute("PD", CUtils.DsFieldString(ds, "PERIOD"))
              xmlDtl.SetAttribute("U1", CUtils.DsFieldString(ds, "USERFIELD1"))
              xmlDtl.SetAttribute("U2", CUtils.DsFieldString(ds, "USERFIELD2"))
              xmlDtl.SetAttribute("U3", CUtils.DsFieldString(ds, "USERFIELD3"))
              xmlDtl.SetAttribute("TX", CUtils.DsFieldString(ds, "TAXTYPE"))
              xmlDtl.SetAttribute("AU", CUtils.DsFieldString(ds, "AUTHUSER"))
              xmlDtl.SetAttribute("ST", CUtils.DsFieldString(ds, "DETAILSTATUS"))
              ' DUE is left out when the due date holds the default value, so split details built
              ' from this line leave their due date unset.
              Dim dd As Date = CUtils.DsFieldDate(ds, "DUEDATE")
              If dd <> Nothing Then
                xmlDtl.SetAttribute("DUE", dd.ToString(Globalization.CultureInfo.CurrentCulture))
              End If
              xmlDtl.SetAttribute("XL", CUtils.DsFieldString(ds, "XLEDGER"))
              xmlDtl.SetAttribute("XA", CUtils.DsFieldString(ds, "XACCOUNT"))
              xmlDtl.SetAttribute("DX", CUtils.DsFieldDecimal(ds, "DISCOUNT").ToString(Globalization.CultureInfo.InvariantCulture))


              ' partPayTot is the line value in the allocating currency: the account currency when
              ' the detail has an account, the nominal currency otherwise. It falls back to the
              ' home VALUE when that is zero, and it is used only for the check below.
              Dim partPayTot As Decimal
              If String.IsNullOrWhiteSpace(accountNumber) Then
                partPayTot = CUtils.DsFieldDecimal(ds, "NOMCURRENCY")
              Else
                partPayTot = CUtils.DsFieldDecimal(ds, "ACCCURRENCY")
              End If
              If partPayTot = 0 Then
                partPayTot = CUtils.DsFieldDecimal(ds, "VALUE")
              End If

              ' A line with no value at all cannot take a non-zero requested amount. For example,
              ' ID 15 with every value 0 and AL 5 fails with 1808.
              If partPayTot = 0 AndAlso CUtils.StrAsDec(xmlDtl.GetAttribute("AL"), 0) <> 0 Then
                success = False
                Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1808))
              End If
            Else
              success = False
              Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1809, xmlDtl.GetAttribute("ID")))
            End If
          End Using
        Next

        ' A non-blank account means the allocation is made in account terms (AV); otherwise it is
        ' made in nominal terms (NV). This flag steers each later choice between the two.
        allocationInvolvesLedgerTypes = Not String.IsNullOrWhiteSpace(accountNumber)
        Dim currencyCode As String = String.Empty
        Dim accPldCurrencyCode As String = String.Empty

        ' A blank code returned here is treated throughout as "no separate currency", so the
        ' matching AV or NV is replaced by the home value HV.
        Using nombo As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
          currencyCode = nombo.CurrencyCode(nominalNumber)
          If allocationInvolvesLedgerTypes Then
            accPldCurrencyCode = nombo.CurrencyCode(nominalNumber, accountNumber)
          End If
        End Using

        Dim currencyWriteoffCurrency As String = String.Empty
        Dim allocationWriteoffCurrency As String = String.Empty

        ' Each write-off type's currency comes from its DOCNUM 0 template row in HM_DOCUMENT for
        ' the active company, again falling back to the document type's currency.
        If Not String.IsNullOrWhiteSpace(currencyWriteoffDocumentType) Then
          .Reset()
          .DefaultDatabase = ContextUtilities.Session.ActiveDatabase
          .NoTableLocks = True
          .SetLimit(1)
          .AddTable("[HM_DOCUMENT]", "[D]")
          .AddField("ISNULL([D].[CURRENCY],[T].[CURRENCY]) 'DC'")
          .AddStatementPredicate(String.Format("[D].[DOCTYPE]={0} AND [D].[DOCNUM]={1}", .AddParameter(currencyWriteoffDocumentType), .AddParameter(0)))
          .AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[D]")
          .AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_DOCTYPE]", "[T]")
          .AddJoinPredicate("[D].[DOCTYPE]=[T].[DOCTYPE]")

          currencyWriteoffCurrency = QueryDataItemString(sql)
        End If

        If Not String.IsNullOrWhiteSpace(allocationWriteoffDocumentType) Then
          .Reset()
          .DefaultDatabase = ContextUtilities.Session.ActiveDatabase
          .NoTableLocks = True
          .SetLimit(1)
          .AddTable("[HM_DOCUMENT]", "[D]")
          .AddField("ISNULL([D].[CURRENCY],[T].[CURRENCY]) 'DC'")
          .AddStatementPredicate(String.Format("[D].[DOCTYPE]={0} AND [D].[DOCNUM]={1}", .AddParameter(allocationWriteoffDocumentType), .AddParameter(0)))
          .AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[D]")
          .AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_DOCTYPE]", "[T]")
          .AddJoinPredicate("[D].[DOCTYPE]=[T].[DOCTYPE]")

          allocationWriteoffCurrency = QueryDataItemString(sql)
        End If

        Dim allocationWriteoffAmount As Decimal = 0
        ' Starts as Nothing, so the first document date found later replaces it; currentYear and
        ' currentPeriod stay Nothing unless today's period is found.
        Dim allocationWriteoffDate As Date = Nothing
        Dim currentYear As String = Nothing
        Dim currentPeriod As String = Nothing

        Dim currencyWriteoffAmount As Decimal = 0


        ' Second pass: defaults zero amounts and sums the allocation. A zero AL becomes the line's
        ' full value in the allocating currency: AV for ledger allocations, or HV when the account
        ' has no currency; NV otherwise, or HV when the nominal has no currency.
        xmlDets = xml.DocumentElement.SelectNodes("DTL")
        For Each xmlDtl In xmlDets
          If CUtils.StrAsDec(xmlDtl.GetAttribute("AL"), 0) = 0 Then
            If allocationInvolvesLedgerTypes Then
              If Not String.IsNullOrWhiteSpace(accPldCurrencyCode) Then
                xmlDtl.SetAttribute("AL", xmlDtl.GetAttribute("AV"))
              Else
                xmlDtl.SetAttribute("AL", xmlDtl.GetAttribute("HV"))
              End If
            Else
              If Not String.IsNullOrWhiteSpace(currencyCode) Then
                xmlDtl.SetAttribute("AL", xmlDtl.GetAttribute("NV"))
              Else
                xmlDtl.SetAttribute("AL", xmlDtl.GetAttribute("HV"))
              End If
            End If
          End If

          ' Example: invoice AL 100 and payment AL -98 sum to 2, so a 2.00 difference must be
          ' written off below. 100 and -100 sum to zero and need no AWO.
          allocationWriteoffAmount = allocationWriteoffAmount + CUtils.StrAsDec(xmlDtl.GetAttribute("AL"), 0)

          ' Where the line, account or nominal has no currency of its own, the matching slot takes
          ' the home value, so later sums and scaling use consistent figures.
          If String.IsNullOrWhiteSpace(xmlDtl.GetAttribute("DC")) Then
            xmlDtl.SetAttribute("DV", xmlDtl.GetAttribute("HV"))
          End If

          If String.IsNullOrWhiteSpace(accPldCurrencyCode) Then
            xmlDtl.SetAttribute("AV", xmlDtl.GetAttribute("HV"))
          End If

          If String.IsNullOrWhiteSpace(currencyCode) Then
            xmlDtl.SetAttribute("NV", xmlDtl.GetAttribute("HV"))
          End If

        Next

        ' A non-zero net requires the allocation write-off type; without it the call fails with
        ' 1810.
        If allocationWriteoffAmount <> 0 Then

          If Not String.IsNullOrWhiteSpace(allocationWriteoffDocumentType) Then


            ' Negated so the DTL amounts plus the AWO amount net to zero; with the sum of 2 above,
            ' the AWO AL is -2.
            allocationWriteoffAmount = -allocationWriteoffAmount

            Dim xmlAwoDtl As System.Xml.XmlElement

            ' The AWO element is built in the allocating currency and converted at today's rate
            ' into the other currencies.
            xmlAwoDtl = xml.DocumentElement.AppendChild(xml.CreateElement("AWO"))
            xmlAwoDtl.SetAttribute("NID", nextid.ToString(Globalization.CultureInfo.InvariantCulture))
            nextid += 1
            xmlAwoDtl.SetAttribute("ID", String.Empty)
            xmlAwoDtl.SetAttribute("AL", allocationWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
            xmlAwoDtl.SetAttribute("DC", allocationWriteoffCurrency)
            Dim tempDec As Decimal
            Dim tempDec2 As Decimal
            Dim conversionRate As Decimal

            ' Ledger case: AL is the account-currency amount, converted to base for HV, then from
            ' base to the nominal currency for NV. The nominal case mirrors this with NV as the
            ' source. When the source currency is blank, the amount is already a home value and is
            ' copied as is.
            If allocationInvolvesLedgerTypes Then
              'totals inc accp
              If Not String.IsNullOrWhiteSpace(accPldCurrencyCode) Then

                'write off = base curr
                tempDec = ConvertCurrency(allocationWriteoffAmount, accPldCurrencyCode, Date.Now, CurrencyConversionDirection.FromCurrencyToBase, conversionRate)

                xmlAwoDtl.SetAttribute("AV", allocationWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
                xmlAwoDtl.SetAttribute("HV", tempDec.ToString(Globalization.CultureInfo.InvariantCulture))
                If Not String.IsNullOrWhiteSpace(currencyCode) Then
                  tempDec2 = ConvertCurrency(tempDec, currencyCode, Date.Now, CurrencyConversionDirection.FromBaseToCurrency, conversionRate)
                  xmlAwoDtl.SetAttribute("NV", tempDec2.ToString(Globalization.CultureInfo.InvariantCulture))
                Else
                  xmlAwoDtl.SetAttribute("NV", tempDec.ToString(Globalization.CultureInfo.InvariantCulture))
                End If
              Else
                xmlAwoDtl.SetAttribute("AV", allocationWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
                xmlAwoDtl.SetAttribute("HV", allocationWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
                If Not String.IsNullOrWhiteSpace(currencyCode) Then
                  tempDec2 = ConvertCurrency(allocationWriteoffAmount, currencyCode, Date.Now, CurrencyConversionDirection.FromBaseToCurrency, conversionRate)
                  xmlAwoDtl.SetAttribute("NV", tempDec2.ToString(Globalization.CultureInfo.InvariantCulture))
                Else
                  xmlAwoDtl.SetAttribute("NV", allocationWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
                End If
              End If
            Else
              'total is nom currency
              If Not String.IsNullOrWhiteSpace(currencyCode) Then
                tempDec = ConvertCurrency(allocationWriteoffAmount, currencyCode, Date.Now, CurrencyConversionDirection.FromCurrencyToBase, conversionRate)
                xmlAwoDtl.SetAttribute("NV", allocationWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
                xmlAwoDtl.SetAttribute("HV", tempDec.ToString(Globalization.CultureInfo.InvariantCulture))
                If Not String.IsNullOrWhiteSpace(accPldCurrencyCode) Then
                  tempDec2 = ConvertCurrency(tempDec, accPldCurrencyCode, Date.Now, CurrencyConversionDirection.FromBaseToCurrency, conversionRate)
                  xmlAwoDtl.SetAttribute("AV", tempDec2.ToString(Globalization.CultureInfo.InvariantCulture))
                Else
                  xmlAwoDtl.SetAttribute("AV", tempDec.ToString(Globalization.CultureInfo.InvariantCulture))
                End If
              Else
                xmlAwoDtl.SetAttribute("NV", allocationWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
                xmlAwoDtl.SetAttribute("HV", allocationWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
                If Not String.IsNullOrWhiteSpace(accPldCurrencyCode) Then
                  tempDec2 = ConvertCurrency(allocationWriteoffAmount, accPldCurrencyCode, Date.Now, CurrencyConversionDirection.FromBaseToCurrency, conversionRate)
                  xmlAwoDtl.SetAttribute("AV", tempDec2.ToString(Globalization.CultureInfo.InvariantCulture))
                Else
                  xmlAwoDtl.SetAttribute("AV", allocationWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
                End If
              End If
            End If
            ' A blank nominal or account currency again means that value equals HV, overriding any
            ' converted figure set above.
            If String.IsNullOrWhiteSpace(currencyCode) Then
              xmlAwoDtl.SetAttribute("NV", xmlAwoDtl.GetAttribute("HV"))
            End If
            If String.IsNullOrWhiteSpace(accPldCurrencyCode) Then
              xmlAwoDtl.SetAttribute("AV", xmlAwoDtl.GetAttribute("HV"))
            End If
            ' DV is the home value converted into the write-off type's currency, or equals HV when
            ' that type has no currency.
            If String.IsNullOrWhiteSpace(allocationWriteoffCurrency) Then
              xmlAwoDtl.SetAttribute("DV", xmlAwoDtl.GetAttribute("HV"))
            Else
              tempDec2 = ConvertCurrency(CUtils.StrAsDec(xmlAwoDtl.GetAttribute("HV"), 0), allocationWriteoffCurrency, Date.Now, CurrencyConversionDirection.FromBaseToCurrency, conversionRate)
              xmlAwoDtl.SetAttribute("DV", tempDec2.ToString(Globalization.CultureInfo.InvariantCulture))
            End If

          Else
            success = False
            Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1810))
          End If
        End If

        ' Third pass: any line whose requested amount differs from its full value in the
        ' allocating currency is split. The DTL is set to allocate its full value, and an SPT
        ' element carries the difference, so DTL plus SPT equal the requested amount.
        xmlDets = xml.DocumentElement.SelectNodes("DTL")
        For Each xmlDtl In xmlDets

          Dim alloc As Decimal
          Dim partPay As Decimal
          Dim remInv As Decimal

          alloc = CUtils.StrAsDec(xmlDtl.GetAttribute("AL"), 0)
          If allocationInvolvesLedgerTypes Then
            partPay = CUtils.StrAsDec(xmlDtl.GetAttribute("AV"), 0)
          Else
            partPay = CUtils.StrAsDec(xmlDtl.GetAttribute("NV"), 0)
          End If

          If alloc <> partPay Then

            ' A line with no value in the allocating currency can only be allocated for zero.
            If partPay = 0 Then
              success = False
              Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1808))
            End If
            ' Example: full value 100 and requested 60 give a DTL AL of 100 and a remInv of -40,
            ' so the SPT's AL of -40 brings the allocated total back to 60.
            xmlDtl.SetAttribute("AL", partPay.ToString(Globalization.CultureInfo.InvariantCulture))
            remInv = alloc - partPay

            Dim xmlRem As System.Xml.XmlElement
            Dim scale As Decimal

            ' FL records the line's full value and PID the parent DTL's NID; ID stays blank until
            ' the split is posted.
            xmlRem = xml.DocumentElement.AppendChild(xml.CreateElement("SPT"))
            xmlRem.SetAttribute("NID", nextid.ToString(Globalization.CultureInfo.InvariantCulture))
            nextid += 1
            xmlRem.SetAttribute("PID", xmlDtl.GetAttribute("NID"))
            xmlRem.SetAttribute("ID", String.Empty)
            xmlRem.SetAttribute("FL", partPay.ToString(Globalization.CultureInfo.InvariantCulture))
            xmlRem.SetAttribute("AL", remInv.ToString(Globalization.CultureInfo.InvariantCulture))

            ' Each value is scaled by the same share of the line and rounded to two places. With
            ' HV 80, partPay 100 and remInv -40, the SPT HV is 80/100*-40 = -32. partPay cannot be
            ' zero here because of the check above.
            scale = (CUtils.StrAsDec(xmlDtl.GetAttribute("HV"), 0) / partPay) * remInv
            scale = CUtils.Round(scale, 2)
            xmlRem.SetAttribute("HV", scale.ToString(Globalization.CultureInfo.InvariantCulture))
            scale = (CUtils.StrAsDec(xmlDtl.GetAttribute("AV"), 0) / partPay) * remInv
            scale = CUtils.Round(scale, 2)
            xmlRem.SetAttribute("AV", scale.ToString(Globalization.CultureInfo.InvariantCulture))
            scale = (CUtils.StrAsDec(xmlDtl.GetAttribute("NV"), 0) / partPay) * remInv
            scale = CUtils.Round(scale, 2)
            xmlRem.SetAttribute("NV", scale.ToString(Globalization.CultureInfo.InvariantCulture))
            scale = (CUtils.StrAsDec(xmlDtl.GetAttribute("DV"), 0) / partPay) * remInv
            scale = CUtils.Round(scale, 2)
            xmlRem.SetAttribute("DV", scale.ToString(Globalization.CultureInfo.InvariantCulture))
            xmlRem.SetAttribute("DC", xmlDtl.GetAttribute("DC"))
            xmlRem.SetAttribute("DI", xmlDtl.GetAttribute("DI"))
            xmlRem.SetAttribute("DT", xmlDtl.GetAttribute("DT"))
            xmlRem.SetAttribute("DD", xmlDtl.GetAttribute("DD"))
            xmlRem.SetAttribute("DN", xmlDtl.GetAttribute("DN"))
            xmlRem.SetAttribute("YR", xmlDtl.GetAttribute("YR"))
            xmlRem.SetAttribute("PD", xmlDtl.GetAttribute("PD"))
            xmlRem.SetAttribute("U1", xmlDtl.GetAttribute("U1"))
            xmlRem.SetAttribute("U2", xmlDtl.GetAttribute("U2"))
            xmlRem.SetAttribute("U3", xmlDtl.GetAttribute("U3"))
            xmlRem.SetAttribute("TX", xmlDtl.GetAttribute("TX"))
            xmlRem.SetAttribute("AU", xmlDtl.GetAttribute("AU"))
            xmlRem.SetAttribute("ST", xmlDtl.GetAttribute("ST"))

            xmlRem.SetAttribute("DUE", xmlDtl.GetAttribute("DUE"))
            xmlRem.SetAttribute("XL", xmlDtl.GetAttribute("XL"))
            'Delibarately don't copy discounts
            xmlRem.SetAttribute("XA", xmlDtl.GetAttribute("XA"))

            ' The allocating-currency value is set to AL exactly, so rounding does not change it.
            ' HV follows AL when that currency is blank, and the other blank currencies then copy
            ' HV.
            If allocationInvolvesLedgerTypes Then
              xmlRem.SetAttribute("AV", xmlRem.GetAttribute("AL"))
              If String.IsNullOrWhiteSpace(accPldCurrencyCode) Then
                xmlRem.SetAttribute("HV", xmlRem.GetAttribute("AL"))
              End If
            Else
              xmlRem.SetAttribute("NV", xmlRem.GetAttribute("AL"))
              If String.IsNullOrWhiteSpace(currencyCode) Then
                xmlRem.SetAttribute("HV", xmlRem.GetAttribute("AL"))
              End If
            End If
            If String.IsNullOrWhiteSpace(currencyCode) Then
              xmlRem.SetAttribute("NV", xmlRem.GetAttribute("HV"))
            End If
            If String.IsNullOrWhiteSpace(accPldCurrencyCode) Then
              xmlRem.SetAttribute("AV", xmlRem.GetAttribute("HV"))
            End If


            If String.IsNullOrWhiteSpace(xmlRem.GetAttribute("DC")) Then
              xmlRem.SetAttribute("DV", xmlRem.GetAttribute("HV"))
            End If

            countSpt += 1

          End If
        Next
        ' Fourth pass over every element so far (DTL, AWO and SPT). Once the allocating amounts
        ' balance, the home values should also net to zero, so any remainder is an exchange
        ' difference. For ledger allocations the nominal values are summed too.
        Dim currencyWriteoffTotalForeignBase As Decimal = 0

        xmlDets = xml.DocumentElement.SelectNodes("*")
        For Each xmlDtl In xmlDets

          currencyWriteoffAmount = currencyWriteoffAmount + CUtils.StrAsDec(xmlDtl.GetAttribute("HV"), 0)

          If allocationInvolvesLedgerTypes Then
            currencyWriteoffTotalForeignBase = currencyWriteoffTotalForeignBase + CUtils.StrAsDec(xmlDtl.GetAttribute("NV"), 0)
          End If

        Next

        ' Example: invoice HV 100 and payment HV -105, with equal and opposite account amounts,
        ' give a home total of -5, so the CWO HV is 5. Any such difference requires the currency
        ' write-off type; without it the call fails with 1807.
        If (currencyWriteoffAmount <> 0 OrElse
            currencyWriteoffTotalForeignBase <> 0) Then

          If String.IsNullOrWhiteSpace(currencyWriteoffDocumentType) Then
            success = False
            Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1807))
          End If

          currencyWriteoffAmount = -currencyWriteoffAmount

          Dim xmlCwoDtl As System.Xml.XmlElement

          xmlCwoDtl = xml.DocumentElement.AppendChild(xml.CreateElement("CWO"))
          xmlCwoDtl.SetAttribute("NID", nextid.ToString(Globalization.CultureInfo.InvariantCulture))
          nextid += 1
          xmlCwoDtl.SetAttribute("ID", String.Empty)
          ' The CWO carries no allocating amount, so AL and AV are 0. NV is the negated nominal
          ' total, which stays 0 unless the allocation is in account terms.
          xmlCwoDtl.SetAttribute("AL", "0")
          xmlCwoDtl.SetAttribute("DC", currencyWriteoffCurrency)
          xmlCwoDtl.SetAttribute("HV", currencyWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
          ' DV copies HV when the write-off type has no currency or when there is nothing to
          ' convert.
          If String.IsNullOrWhiteSpace(currencyWriteoffCurrency) OrElse currencyWriteoffAmount = 0 Then
            xmlCwoDtl.SetAttribute("DV", currencyWriteoffAmount.ToString(Globalization.CultureInfo.InvariantCulture))
          Else
            Dim tempDec As Decimal
            Dim conversionRate As Decimal

            tempDec = ConvertCurrency(currencyWriteoffAmount, currencyWriteoffCurrency, Date.Now(), CurrencyConversionDirection.FromBaseToCurrency, conversionRate)
            xmlCwoDtl.SetAttribute("DV", tempDec.ToString(Globalization.CultureInfo.InvariantCulture))
          End If
          xmlCwoDtl.SetAttribute("AV", "0")
          xmlCwoDtl.SetAttribute("NV", (-currencyWriteoffTotalForeignBase).ToString(Globalization.CultureInfo.InvariantCulture))
        End If

        'The Add_Document routines allow you to pass a reference into them.
        'If this reference is not zero, they WILL try to buff up the table DataRefs
        'in order to allocate enough references to allow this document to be added.

        'great idea - but a bit difficult to implement for docs which add 2 things
        'eg parents and children, docline and docalloc. So we'll allocate
        'a block of references here OURSELVES, the DId in the allocation doc
        'will be 1 ppps out, but ho hum.

        Dim uniqueReference As Integer = -1

        ' Each SPT posts two details, so two references are reserved per split; for 3 splits,
        ' GetUniqueReference is asked for 6. A negative result logs 1811 and turns success off
        ' without throwing, which skips every later posting and the final update.
        If success AndAlso countSpt > 0 Then
          'We need one each for SPT and SUC
          'We can get the initial reference value here

          xmlDets = xml.DocumentElement.SelectNodes("SPT")

          Dim duikRequired As Integer = xmlDets.Count * 2

          If duikRequired > 0 Then
            uniqueReference = GetUniqueReference(duikRequired, True)
          End If

          If uniqueReference < 0 Then
            'Not allowed to alloc refs.
            MyBase.Errors.LogError(1811)
            success = False
          End If

        End If

        If success AndAlso countSpt > 0 Then
          ' One new document item is reused for every split. Its detail list is cleared each time,
          ' and its header carries the source document's id, type, number, currency and period so
          ' the two details join that document.
          Using partDoc As IPSFNetDataItem = MELRETIXBusinessObjectBase.CreateNewDataItem(GetType(PSFCI_Document), False)
            With partDoc
              .State = DataStates.PSFDS_NEW

              xmlDets = xml.DocumentElement.SelectNodes("SPT")
              For Each xmlDtl In xmlDets

                .AssocList(DataTypes.PSFDT_DOCDETAIL).ClearAll()

                .ISV(PSFCI_Document.FieldIndices.ciId, CUtils.StrAsInt(xmlDtl.GetAttribute("DI")))
                .ISV(PSFCI_Document.FieldIndices.ciDocType, xmlDtl.GetAttribute("DT"))
                .ISV(PSFCI_Document.FieldIndices.ciDocNum, CUtils.StrAsInt(xmlDtl.GetAttribute("DN")))
                .ISV(PSFCI_Document.FieldIndices.ciCurrency, xmlDtl.GetAttribute("DC"))
                .ISV(PSFCI_Document.FieldIndices.ciDocYear, xmlDtl.GetAttribute("YR"))
                .ISV(PSFCI_Document.FieldIndices.ciDocPeriod, xmlDtl.GetAttribute("PD"))
                .ISV(PSFCI_Document.FieldIndices.ciAuthUser, ContextUtilities.Session.LoggedUserId())
                .ISV(PSFCI_Document.FieldIndices.ciDocDate, CUtils.StrAsDate(xmlDtl.GetAttribute("DD")))

                ' Detail 0 carries the SPT values as computed and detail 1 carries their negation,
                ' so the pair nets to zero on the document. Only detail 1 takes the discount.
                For i As Integer = 0 To 1

                  Dim detl As IPSFNetDataItem
                  Dim docVal As Decimal

                  detl = .AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew()

                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDocId, CUtils.StrAsInt(xmlDtl.GetAttribute("DI")))
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDocType, xmlDtl.GetAttribute("DT"))
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDocNum, CUtils.StrAsInt(xmlDtl.GetAttribute("DN")))

                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciUF1, xmlDtl.GetAttribute("U1"))
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciUF2, xmlDtl.GetAttribute("U2"))
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciUF3, xmlDtl.GetAttribute("U3"))

                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciTax, xmlDtl.GetAttribute("TX"))
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciAuthUser, xmlDtl.GetAttribute("AU"))

                  If Not String.IsNullOrWhiteSpace(xmlDtl.GetAttribute("DUE")) Then
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDueDate, CUtils.StrAsDate(xmlDtl.GetAttribute("DUE")))
                  End If
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciXLedger, xmlDtl.GetAttribute("XL"))
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciXAccount, xmlDtl.GetAttribute("XA"))

                  If i = 1 Then
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDiscountAmount, CUtils.StrAsDec(xmlDtl.GetAttribute("DX"), 0))
                  End If

                  'When we build the SUB, we need to pass the -ive value
                  docVal = CUtils.StrAsDec(xmlDtl.GetAttribute("HV"), 0)
                  If i = 1 Then docVal = -docVal

                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Home, docVal)

                  ' Doc, account and nominal values are written only where a currency applies;
                  ' otherwise they are 0.
                  If Not String.IsNullOrWhiteSpace(xmlDtl.GetAttribute("DC")) Then
                    docVal = CUtils.StrAsDec(xmlDtl.GetAttribute("DV"), 0)
                    If i = 1 Then docVal = -docVal
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, docVal)
                  Else
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, 0D)
                  End If

                  If Not String.IsNullOrWhiteSpace(accPldCurrencyCode) Then
                    docVal = CUtils.StrAsDec(xmlDtl.GetAttribute("AV"), 0)
                    If i = 1 Then docVal = -docVal
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Acc, docVal)
                  Else
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Acc, 0D)
                  End If

                  If Not String.IsNullOrWhiteSpace(currencyCode) Then
                    docVal = CUtils.StrAsDec(xmlDtl.GetAttribute("NV"), 0)
                    If i = 1 Then docVal = -docVal
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, docVal)
                  Else
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, 0D)
                  End If

                  ' The description quotes the line's full value FL to two places, followed by the
                  ' logged-in user.
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDescription, String.Format("Part pay {0} {1}", CUtils.FormatCurrency(CUtils.StrAsDec(xmlDtl.GetAttribute("FL"), 0), 2), ContextUtilities.Session.LoggedUserId()))

                  ' The user value reverses the sign pattern of the other values: detail 0 gets
                  ' -FL and detail 1 gets +FL.
                  docVal = CUtils.StrAsDec(xmlDtl.GetAttribute("FL"), 0)
                  If i = 0 Then docVal = -docVal

                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_User, docVal)
                  ' Both details post to the allocation's nominal and account and keep the source
                  ' line's status.
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciNominal, nominalNumber)
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciAccount, accountNumber)
                  detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciStatus, xmlDtl.GetAttribute("ST"))
                Next

                'Need these for the SUC
                'Does not use MLC, does tag
                Options.PostingDestination() = MELRETIXOpts_Documents.optPostingDestination.BOOKS
                ' These settings go into the shared Options on each iteration and last until the
                ' Finally block restores the snapshot.
                Options.ReversePosting() = MELRETIXOpts_Documents.optReversePosting.OFF
                Options.ForceUserValues() = True
                Options.TestMode() = False
                Options.CheckAllDates() = False
                Options.IgnoreTaxDates = True
                Options.IgnoreInputAllowed() = True
                Options.RelaxValidation() = True

                ' The ID of detail 0 is written back to the SPT only when the insert succeeds,
                ' which brings that new detail into the allocation update at the end.
                success = InsertMELRETIXDetails(partDoc, uniqueReference, CUtils.DataValueAsInt(partDoc, PSFCI_Document.FieldIndices.ciDocNum), False, TriState.False, Nothing, Integer.MinValue)

                If success Then
                  xmlDtl.SetAttribute("ID", CUtils.DataValueAsInt(.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0), PSFCI_DocumentDetail.FieldIndices.ciId).ToString(Globalization.CultureInfo.InvariantCulture))
                End If

              Next

            End With
          End Using

        End If
        ' Write-off documents post to the books using the currencies set on them rather than
        ' recomputing them, so the converted AWO and CWO values go through unchanged.
        If success Then
          Options.RelaxValidation() = True
          Options.PostingDestination() = MELRETIXOpts_Documents.optPostingDestination.BOOKS
          Options.CheckAllDates() = False
          Options.AllowPostToClosedPeriod() = True
          Options.UseAlternateDocNum() = True
          Options.ComputeCurrencies() = False
          Options.DocCurrencySource() = MELRETIXOpts_Documents.optDocCurrencySource.SET_CURRENCY
          Options.IgnoreInputAllowed() = True
          Options.IgnoreTaxDates() = True
          Options.ReversePosting() = MELRETIXOpts_Documents.optReversePosting.OFF
          Options.TestMode() = False
          Options.ForceUserValues() = True
        End If


        ' When the write-off date parameter is 0, the write-off documents take the latest DTL
        ' document date and today's period. Otherwise both stay unset and the documents keep their
        ' defaults.
        If ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_WRITEOFFDATE) = 0 Then
          ' Because allocationWriteoffDate starts as Nothing, the first DD replaces it, and each
          ' later DD that is greater replaces it again.
          For Each dte2 As Date In From xmlDtl2 In xml.DocumentElement.SelectNodes("DTL").Cast(Of XmlElement)() Select docDate = CUtils.StrAsDate(xmlDtl2.GetAttribute("DD")) Where docDate > allocationWriteoffDate
            allocationWriteoffDate = dte2
          Next

          ' If today's period cannot be found, the period is cleared, so the document headers keep
          ' their own year and period.
          If Not GetTodaysPeriod(currentYear, currentPeriod, False) Then
            currentPeriod = Nothing
          End If
        End If


        If success Then
          Dim xmlAWO As XmlElement

          ' An AWO element exists only when an allocation difference arose above.
          xmlAWO = CType(xml.DocumentElement.SelectSingleNode("AWO"), Xml.XmlElement)
          If xmlAWO IsNot Nothing Then
            Using awoDoc As IPSFNetDataItem = MELRETIXBusinessObjectBase.CreateNewDataItem(GetType(PSFCI_Document), False)
              awoDoc.State = DataStates.PSFDS_NEW

              ' The write-off type's DOCNUM 0 template must load with at least one detail,
              ' otherwise the call fails with 1418. Its first detail supplies the balancing line.
              Using docWOTemplate As IPSFNetDataItem = Document(allocationWriteoffDocumentType, 0, True)
                If docWOTemplate.State = DataStates.PSFDS_OK AndAlso docWOTemplate.AssocList(DataTypes.PSFDT_DOCDETAIL).Count > 0 Then

                  Dim dtlTemplate As IPSFNetDataItem
                  Dim nomDtlTemplate As IPSFNetDataItem
                  Dim accDtlTemplate As IPSFNetDataItem

                  Dim nominalNumber_Template As String
                  Dim accountNumber_Template As String

                  dtlTemplate = docWOTemplate.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0)
                  nomDtlTemplate = dtlTemplate.AssocItem(DataTypes.PSFDT_NOMINAL)
                  accDtlTemplate = dtlTemplate.AssocItem(DataTypes.PSFDT_ACCOUNT)

                  nominalNumber_Template = CUtils.DataValueAsStr(nomDtlTemplate, PSFCI_Nominal.FieldIndices.ciNominal)
                  accountNumber_Template = CUtils.DataValueAsStr(accDtlTemplate, PSFCI_Account.FieldIndices.ciAccount)

                  With awoDoc
                    .ISV(PSFCI_Document.FieldIndices.ciDocType, allocationWriteoffDocumentType)
                    .ISV(PSFCI_Document.FieldIndices.ciCurrency, allocationWriteoffCurrency)
                    .ISV(PSFCI_Document.FieldIndices.ciAuthUser, ContextUtilities.Session.LoggedUserId())

                    ' Date, year and period are set only when the write-off date step above filled
                    ' them.
                    If allocationWriteoffDate <> Nothing Then
                      .ISV(PSFCI_Document.FieldIndices.ciDocDate, allocationWriteoffDate)
                    End If

                    If Not String.IsNullOrEmpty(currentPeriod) Then
                      .ISV(PSFCI_Document.FieldIndices.ciDocYear, currentYear)
                      .ISV(PSFCI_Document.FieldIndices.ciDocPeriod, currentPeriod)
                    End If

                    Dim label As String

                    ' The template line's description labels both lines, defaulting to "Allocation
                    ' write-off".
                    label = CUtils.DataValueAsStr(dtlTemplate, PSFCI_DocumentDetail.FieldIndices.ciDescription, "Allocation write-off")
                    Dim detl As IPSFNetDataItem

                    ' The first line posts the AWO values to the allocation's own nominal and
                    ' account with status O; its ID is the one stamped back onto the AWO element.
                    detl = .AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew

                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDescription, label)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciNominal, nominalNumber)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciAccount, accountNumber)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciStatus, "O")

                    Dim docvalue As Decimal
                    Dim conversionRate As Decimal

                    docvalue = CUtils.StrAsDec(xmlAWO.GetAttribute("HV"), 0)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Home, docvalue)

                    If Not String.IsNullOrWhiteSpace(allocationWriteoffCurrency) Then
                      docvalue = CUtils.StrAsDec(xmlAWO.GetAttribute("DV"), 0)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, docvalue)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, 0D)
                    End If

                    If Not String.IsNullOrWhiteSpace(accPldCurrencyCode) Then
                      docvalue = CUtils.StrAsDec(xmlAWO.GetAttribute("AV"), 0)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Acc, docvalue)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Acc, 0D)
                    End If

                    If Not String.IsNullOrWhiteSpace(currencyCode) Then
                      docvalue = CUtils.StrAsDec(xmlAWO.GetAttribute("NV"), 0)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, docvalue)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, 0D)
                    End If

                    ' The second line starts as a copy of the template detail and takes the
                    ' negated home and doc values, so the document balances.
                    detl = .AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew

                    detl.CopyData(dtlTemplate)

                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDescription, label)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciStatus, "O")

                    docvalue = -CUtils.StrAsDec(xmlAWO.GetAttribute("HV"), 0)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Home, docvalue)

                    If Not String.IsNullOrWhiteSpace(allocationWriteoffCurrency) Then
                      docvalue = -CUtils.StrAsDec(xmlAWO.GetAttribute("DV"), 0)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, docvalue)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, 0D)
                    End If

                    ' Account and nominal values on the balancing line are computed from the
                    ' negated home value only when the template names an account or a nominal
                    ' respectively; otherwise they are 0.
                    If Not String.IsNullOrWhiteSpace(accountNumber_Template) Then
                      docvalue = -CUtils.StrAsDec(xmlAWO.GetAttribute("HV"), 0)
                      Dim tempDec2 As Decimal
                      tempDec2 = ConvertCurrency(docvalue, accountNumber_Template, Date.Now, CurrencyConversionDirection.FromBaseToCurrency, conversionRate)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Acc, tempDec2)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Acc, 0D)
                    End If

                    If Not String.IsNullOrWhiteSpace(nominalNumber_Template) Then
                      docvalue = -CUtils.StrAsDec(xmlAWO.GetAttribute("HV"), 0)
                      Dim tempDec2 As Decimal
                      tempDec2 = ConvertCurrency(docvalue, nominalNumber_Template, Date.Now, CurrencyConversionDirection.FromBaseToCurrency, conversionRate)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, tempDec2)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, 0D)
                    End If

                    ' The document is validated before it is added. A failure at either step
                    ' leaves success False, which skips the CWO and the final update.
                    success = (ValidateData_MELRETIXDoc_Accounting(awoDoc) = MELRETIXBusinessObjectBase.StatusUpdateResult.OK)

                    If success Then
                      success = (Add_PSFDoc_Accounting(awoDoc) = MELRETIXBusinessObjectBase.StatusUpdateResult.OK)
                    End If

                    If success Then
                      'Must initialise these AFTER the Add or it blanks the values.
                      xmlAWO.SetAttribute("ID", CUtils.DataValueAsInt(.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0), PSFCI_DocumentDetail.FieldIndices.ciId).ToString(Globalization.CultureInfo.InvariantCulture))
                    End If
                  End With
                Else
                  success = False
                  Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1418, allocationWriteoffDocumentType))
                End If
              End Using
            End Using
          End If
        End If

        If success Then
          Dim xmlCWO As XmlElement

          ' A CWO element exists only when a home-currency difference was found in the fourth
          ' pass.
          xmlCWO = CType(xml.DocumentElement.SelectSingleNode("CWO"), XmlElement)
          If xmlCWO IsNot Nothing Then
            Using cwoDoc As IPSFNetDataItem = MELRETIXBusinessObjectBase.CreateNewDataItem(GetType(PSFCI_Document), False)
              cwoDoc.State = DataStates.PSFDS_NEW

              Using docCWOTemplate As IPSFNetDataItem = Document(currencyWriteoffDocumentType, 0, True)
                ' The currency write-off type's DOCNUM 0 template must load with at least one
                ' detail, otherwise the call fails with 1418.
                If docCWOTemplate.State = DataStates.PSFDS_OK AndAlso docCWOTemplate.AssocList(DataTypes.PSFDT_DOCDETAIL).Count > 0 Then

                  Dim dtlTemplate As IPSFNetDataItem

                  dtlTemplate = docCWOTemplate.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0)

                  With cwoDoc
                    .ISV(PSFCI_Document.FieldIndices.ciDocType, currencyWriteoffDocumentType)
                    .ISV(PSFCI_Document.FieldIndices.ciCurrency, currencyWriteoffCurrency)
                    .ISV(PSFCI_Document.FieldIndices.ciAuthUser, ContextUtilities.Session.LoggedUserId())

                    If allocationWriteoffDate <> Nothing Then
                      .ISV(PSFCI_Document.FieldIndices.ciDocDate, allocationWriteoffDate)
                    End If

                    If Not String.IsNullOrEmpty(currentPeriod) Then
                      .ISV(PSFCI_Document.FieldIndices.ciDocYear, currentYear)
                      .ISV(PSFCI_Document.FieldIndices.ciDocPeriod, currentPeriod)
                    End If

                    Dim label As String

                    label = CUtils.DataValueAsStr(dtlTemplate, PSFCI_DocumentDetail.FieldIndices.ciDescription, "Currency write-off")
                    Dim detl As IPSFNetDataItem

                    detl = .AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew

                    ' The first line posts the home and doc difference to the allocation's nominal
                    ' and account. Its account value is 0 because the CWO moves no allocating
                    ' amount.
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDescription, label)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciNominal, nominalNumber)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciAccount, accountNumber)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciStatus, "O")

                    Dim docvalue As Decimal

                    docvalue = CUtils.StrAsDec(xmlCWO.GetAttribute("HV"), 0)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Home, docvalue)

                    If Not String.IsNullOrWhiteSpace(currencyWriteoffCurrency) Then
                      docvalue = CUtils.StrAsDec(xmlCWO.GetAttribute("DV"), 0)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, docvalue)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, 0D)
                    End If

                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Acc, 0D)

                    If Not String.IsNullOrWhiteSpace(currencyCode) Then
                      docvalue = CUtils.StrAsDec(xmlCWO.GetAttribute("NV"), 0)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, docvalue)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, 0D)
                    End If

                    Dim templateAccount As String
                    Dim templateLedger As String

                    ' The template's account is kept only together with a ledger; when the ledger
                    ' is blank, the account is cleared.
                    With dtlTemplate
                      templateAccount = CUtils.DataValueAsStr(dtlTemplate, PSFCI_DocumentDetail.FieldIndices.ciAccount)
                      templateLedger = CUtils.DataValueAsStr(dtlTemplate, PSFCI_DocumentDetail.FieldIndices.ciLedger)
                      If String.IsNullOrWhiteSpace(templateLedger) Then
                        templateAccount = String.Empty
                      End If
                    End With

                    ' A ledger without an account gets one picked from that ledger using the
                    ' bracketed list of DTL ids, for example "(12,15)".
                    If Not String.IsNullOrWhiteSpace(templateLedger) AndAlso String.IsNullOrWhiteSpace(templateAccount) Then
                      'Pick any old number, even if it's not active
                      Dim ids As New System.Text.StringBuilder(detailIds.Length)

                      ids.Length = 0

                      For Each dtl As XmlElement In xml.DocumentElement.SelectNodes("DTL")
                        If ids.Length = 0 Then
                          ids.Append("(")
                        Else
                          ids.Append(",")
                        End If
                        ids.Append(dtl.GetAttribute("ID"))
                      Next
                      ids.Append(")")
                      templateAccount = PickAllocationWriteoffAccount(templateLedger, ids)

                    End If

                    ' The balancing line copies the template, takes the chosen account and carries
                    ' the negated values.
                    detl = .AssocList(DataTypes.PSFDT_DOCDETAIL).AddNew

                    detl.CopyData(dtlTemplate)

                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciDescription, label)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciAccount, templateAccount)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciStatus, "O")

                    docvalue = -CUtils.StrAsDec(xmlCWO.GetAttribute("HV"), 0)
                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Home, docvalue)

                    If Not String.IsNullOrWhiteSpace(currencyWriteoffCurrency) Then
                      docvalue = -CUtils.StrAsDec(xmlCWO.GetAttribute("DV"), 0)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, docvalue)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Doc, 0D)
                    End If

                    detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Acc, 0D)

                    If Not String.IsNullOrWhiteSpace(currencyCode) Then
                      docvalue = -CUtils.StrAsDec(xmlCWO.GetAttribute("NV"), 0)
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, docvalue)
                    Else
                      detl.ISV(PSFCI_DocumentDetail.FieldIndices.ciValue_Nom, 0D)
                    End If


                    ' Validation and add follow the same order as for the AWO, and the first
                    ' line's ID is stamped onto the CWO element on success.
                    success = (ValidateData_MELRETIXDoc_Accounting(cwoDoc) = MELRETIXBusinessObjectBase.StatusUpdateResult.OK)

                    If success Then
                      success = (Add_PSFDoc_Accounting(cwoDoc) = MELRETIXBusinessObjectBase.StatusUpdateResult.OK)
                    End If

                    If success Then
                      'Must initialise these AFTER the Add or it blanks the values.
                      xmlCWO.SetAttribute("ID", CUtils.DataValueAsInt(.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0), PSFCI_DocumentDetail.FieldIndices.ciId).ToString(Globalization.CultureInfo.InvariantCulture))
                    End If
                  End With
                Else
                  success = False
                  Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1418, currencyWriteoffDocumentType))
                End If
              End Using
            End Using
          End If
        End If

        ' The allocation number is drawn per ledger and account for ledger allocations, or per
        ' nominal otherwise, and only when everything above succeeded.
        Dim allocationNumber As Integer = Integer.MinValue

        If success Then
          If allocationInvolvesLedgerTypes Then
            allocationNumber = GetNextAllocationNumber(String.Empty, ledgerType, accountNumber)
          Else
            allocationNumber = GetNextAllocationNumber(nominalNumber, String.Empty, String.Empty)
          End If
        End If

        If success Then
          'Now we trawl back through the details to get the latest period 
          xmlDets = xml.DocumentElement.SelectNodes("*")

          ' hYear, hPeriod and hDate track the latest period end seen across batches; hDdate
          ' tracks the latest document date.
          Dim hYear As String = String.Empty
          Dim hPeriod As String = String.Empty
          Dim hDate As Date = Date.MinValue
          Dim hDdate As Date = Date.MinValue
          Dim sb As New System.Text.StringBuilder(8192)
          Dim dateTemp As Date

          ' Ids go out in IN lists of up to 500. For 1203 elements the batches start at 0, 500 and
          ' 1000, and the last one holds 203.
          For idx As Integer = 0 To xmlDets.Count - 1 Step 500

            sb.Length = 0
            sb.Append("[D].[ID] IN (")
            For m As Integer = 0 To 499
              If idx + m >= xmlDets.Count Then Exit For
              If m > 0 Then sb.Append(",")
              sb.Append(CType(xmlDets.Item(idx + m), XmlElement).GetAttribute("ID"))
            Next
            sb.Append(")")

            .Reset()
            .NoTableLocks = True
            .DefaultDatabase = ContextUtilities.Session.ActiveDatabase
            'We can only get the highest period from the database
            .AddStatement()
            .SetLimit(1)
            .AddTable("[D_DETAILS]", "[D]")
            .AddStatementPredicate(sb.ToString)
            ' An outer join keeps details whose period row is missing. With ordering on period end
            ' and a limit of 1, the batch's row replaces the running high when no high is held yet
            ' or when its period end is later.
            .AddJoin(MelretixSqlHelper.JoinType.Outer, "[M_PERIOD]", "[P]")
            .AddJoinPredicate("[P].[YEARCODE]=[D].[YEARCODE] AND [P].[PERIOD]=[D].[PERIOD]")
            If ContextUtilities.Session.PeriodsByCompany() Then
              .AddJoinPredicate("[P].[COMPANYCODE]=[D].[COMPANYCODE]")
            End If
            .AddOrder("[P].[PERIODEND]", True)
            .AddField("[D].[YEARCODE],[D].[PERIOD],[P].[PERIODEND]")

            Using ds As Data.DataSet = QueryDataSet(sql)
              If hDate = Nothing OrElse CUtils.DsFieldDate(ds, "PERIODEND") > hDate Then
                hYear = CUtils.DsFieldString(ds, "YEARCODE")
                hPeriod = CUtils.DsFieldString(ds, "PERIOD")
                hDate = CUtils.DsFieldDate(ds, "PERIODEND")
              End If
            End Using

            .Reset()
            .NoTableLocks = True
            .DefaultDatabase = ContextUtilities.Session.ActiveDatabase
            .AddStatement()
            .AddTable("[D_DETAILS]", "[D]")
            .AddStatementPredicate(sb.ToString)
            ' Latest document date in the batch; the running high date keeps it when it is larger.
            .AddField("MAX([DOCDATE])")
            dateTemp = QueryDataItemDate(sql)

            If dateTemp = Nothing OrElse dateTemp > hDdate Then
              hDdate = dateTemp
            End If
          Next

          ' The same batches are marked with status P, the allocation number and the high date,
          ' year and period. This covers the split and write-off details posted above as well as
          ' the DTL lines.
          For idx As Integer = 0 To xmlDets.Count - 1 Step 500

            sb.Length = 0
            sb.Append("[ID] IN (")
            For m As Integer = 0 To 499
              If idx + m >= xmlDets.Count Then Exit For
              If m > 0 Then sb.Append(",")
              sb.Append(CType(xmlDets.Item(idx + m), XmlElement).GetAttribute("ID"))
            Next
            sb.Append(")")

            .Reset()
            .DefaultDatabase = ContextUtilities.Session.ActiveDatabase
            .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
            .AddTable("[D_DETAILS]")
            .AddStatementPredicate(sb.ToString)
            .AddValue("[DETAILSTATUS]", .AddParameter("P"))
            .AddValue("[ALLOCATION]", .AddParameter(allocationNumber))
            .AddValue("[HIGHDATE]", .AddParameter(hDdate))
            .AddValue("[HIGHYEAR]", .AddParameter(hYear))
            .AddValue("[HIGHPERIOD]", .AddParameter(hPeriod))
            ExecQuery(sql)
          Next
        End If
      End With
    End Using


    ' For "!" calls, failure is forced after all the work by throwing 1046, so a false outcome
    ' reaches the event queue and the transaction completion.
    If success AndAlso goneBang Then
      success = False
      Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1046))
    End If

  Catch melretixEx As Exception
    ' Any exception turns success off and is traced, then rethrown unchanged, so the Finally block
    ' completes with failure.
    success = False
    CUtils.TraceException(melretixEx)
    Throw

  Finally

    ' Restore order: the options snapshot, the event queue closed with the outcome, the error
    ' scope, the locking flag, then transaction completion with the same success value.
    MyBase.Options.CopyFrom(saveOptions)
    MELRETIXBusinessObjectBase.EndEventQueue(success)
    MyBase.Errors.EndUse()
    ContextUtilities.Session.ReduceLocking() = saveReduceLocking
    MELRETIXBusinessObjectBase.CompleteTransaction(success)

  End Try

  ' Reached only without an exception; it is False when reference reservation, a split insert or a
  ' write-off validation or add reported failure.
  Return success

End Function
#End Region

End Class
