''' <summary>
''' The options that steer how PSFBO_Documents posts a document: where to (books, register,
''' hold, template), reversal, currencies, cross references and which checks to relax.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Class MELRETIXOpts_Documents
    Inherits OptionSet

    ''' <summary>
    ''' Members take implicit values in declaration order: BOOKS=0, REGISTER=1, HOLD=2, TEMPLATE=3.
    ''' PopulateWithDefaults picks BOOKS. Inserting or reordering members changes the number behind
    ''' each name wherever this option is held as a number.
    ''' </summary>
    Public Enum optPostingDestination
        BOOKS
        REGISTER
        HOLD
        TEMPLATE
    End Enum

    ''' <summary>
    ''' The three choices are numbered 0 to 2 in order. OFF is both the default and 0, so a stored
    ''' zero reads back as OFF.
    ''' </summary>
    Public Enum optReversePosting
        OFF
        REVERSEDOCUMENT
        REVERSE_AND_ALLOC
    End Enum

    ''' <summary>
    ''' The default is DOCTYPE (1), not NONE (0), so a fresh option set reads back as DOCTYPE. A
    ''' stored zero would read back as NONE.
    ''' </summary>
    Public Enum optDocCurrencySource
        NONE
        DOCTYPE
        SET_CURRENCY
    End Enum

    ''' <summary>
    ''' None=0, Automatic=1, Explicit=2. The default, None, is also the zero value.
    ''' </summary>
    Public Enum optXRefMode
        None
        Automatic
        Explicit
    End Enum

    ''' <summary>
    ''' ForceToRegister=0 and RaiseError=1, with RaiseError as the default. A stored zero therefore
    ''' reads back as ForceToRegister, not as the default.
    ''' </summary>
    Public Enum optMissingMandatoryUserfield
        ForceToRegister
        RaiseError
    End Enum

    ''' <summary>
    ''' Gives the fixed key DOCUMENTS for this option set. It is the same for every instance and
    ''' does not depend on any option value.
    ''' </summary>
    Public Overrides ReadOnly Property OptionType() As String
        Get
            Return "DOCUMENTS"
        End Get
    End Property

    ''' <summary>
    ''' Writes a value under each of the 30 keys that the properties below read. After this runs,
    ''' every getter's CType finds a value of its own type. A new property needs its own line here,
    ''' under the same key literal and with a value of the getter's type. Every Boolean default is
    ''' False, so each Allow, Ignore, Disable and Relax option starts switched off.
    ''' </summary>
    Public Overrides Sub PopulateWithDefaults()

        OptionValue("AllowAfterPeriodEnd") = False
        OptionValue("AllowAfterToday") = False
        OptionValue("AllowBeforeOldDays") = False
        OptionValue("AllowBeforePeriodStart") = False
        OptionValue("AllowPostToClosedPeriod") = False
        OptionValue("CheckAllDates") = False
        OptionValue("ComputeCurrencies") = False
        ' Stored as the Integer 0, so the DefaultPeriodMethod getter's CType to Integer needs no
        ' conversion.
        OptionValue("DefaultPeriodMethod") = 0
        OptionValue("DirectAllocation") = False
        OptionValue("DisableBudgetCheck") = False
        ' Enum defaults are stored as the enum members themselves, and each getter's CType returns
        ' them unchanged. An Integer stored by a caller goes through the same cast, so 0 here
        ' would read back as NONE.
        OptionValue("DocCurrencySource") = optDocCurrencySource.DOCTYPE
        OptionValue("ForceUserValues") = False
        OptionValue("IgnoreInputAllowed") = False
        OptionValue("IgnorePaymentTerms") = False
        OptionValue("IgnoreTaxDates") = False
        OptionValue("MissingMandatoryUserfield") = optMissingMandatoryUserfield.RaiseError
        OptionValue("NoDeleteHoldComments") = False
        OptionValue("PostingDestination") = optPostingDestination.BOOKS
        OptionValue("PostingFromHold") = False
        OptionValue("PreserveInputDate") = False
        OptionValue("RelaxValidation") = False
        OptionValue("ReversePosting") = optReversePosting.OFF
        ' Date is a value type, so Date.MinValue fills the slot that empty strings fill for the
        ' string options. The getter returns MinValue until a caller sets a date.
        OptionValue("ReversingDocDate") = Date.MinValue
        ' ReversingDocNum reads back as -1 until a caller sets it.
        OptionValue("ReversingDocNum") = -1
        ' Empty-string defaults make the String getters return String.Empty rather than Nothing
        ' until they are set.
        OptionValue("ReversingDocPeriod") = String.Empty
        OptionValue("ReversingDocType") = String.Empty
        OptionValue("ReversingDocYear") = String.Empty
        OptionValue("TestMode") = False
        OptionValue("UseAlternateDocNum") = False
        OptionValue("XRefMode") = optXRefMode.None
    End Sub

    ''' <summary>
    ''' Each property is a typed view of one OptionValue entry. Its getter and setter must use the
    ''' same key literal as PopulateWithDefaults; a typo in one of them makes it read or write a
    ''' different entry. CType in the getter throws InvalidCastException if other code has stored a
    ''' value that cannot convert to the property's type under this key.
    ''' </summary>
    Public Property AllowAfterPeriodEnd() As Boolean
        Get
            Return CType(OptionValue("AllowAfterPeriodEnd"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("AllowAfterPeriodEnd") = value
        End Set
    End Property

    Public Property AllowAfterToday() As Boolean
        Get
            Return CType(OptionValue("AllowAfterToday"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("AllowAfterToday") = value
        End Set
    End Property

    Public Property AllowBeforeOldDays() As Boolean
        Get
            Return CType(OptionValue("AllowBeforeOldDays"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("AllowBeforeOldDays") = value
        End Set
    End Property

    Public Property AllowBeforePeriodStart() As Boolean
        Get
            Return CType(OptionValue("AllowBeforePeriodStart"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("AllowBeforePeriodStart") = value
        End Set
    End Property

    Public Property AllowPostToClosedPeriod() As Boolean
        Get
            Return CType(OptionValue("AllowPostToClosedPeriod"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("AllowPostToClosedPeriod") = value
        End Set
    End Property

    Public Property CheckAllDates() As Boolean
        Get
            Return CType(OptionValue("CheckAllDates"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("CheckAllDates") = value
        End Set
    End Property

    Public Property ComputeCurrencies() As Boolean
        Get
            Return CType(OptionValue("ComputeCurrencies"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("ComputeCurrencies") = value
        End Set
    End Property

    ''' <summary>
    ''' CType to Integer also accepts other numeric types and numeric strings. A stored Double 2.5
    ''' reads back as 2 because the conversion rounds to even.
    ''' </summary>
    Public Property DefaultPeriodMethod() As Integer
        Get
            Return CType(OptionValue("DefaultPeriodMethod"), Integer)
        End Get
        Set(ByVal value As Integer)
            OptionValue("DefaultPeriodMethod") = value
        End Set
    End Property

    Public Property DirectAllocation() As Boolean
        Get
            Return CType(OptionValue("DirectAllocation"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("DirectAllocation") = value
        End Set
    End Property

    Public Property DisableBudgetCheck() As Boolean
        Get
            Return CType(OptionValue("DisableBudgetCheck"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("DisableBudgetCheck") = value
        End Set
    End Property

    ''' <summary>
    ''' CType to an enum does not check that the number is a declared member. A stored 5 reads back
    ''' as optDocCurrencySource 5, which matches no named value.
    ''' </summary>
    Public Property DocCurrencySource() As optDocCurrencySource
        Get
            Return CType(OptionValue("DocCurrencySource"), optDocCurrencySource)
        End Get
        Set(ByVal value As optDocCurrencySource)
            OptionValue("DocCurrencySource") = value
        End Set
    End Property

    Public Property ForceUserValues() As Boolean
        Get
            Return CType(OptionValue("ForceUserValues"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("ForceUserValues") = value
        End Set
    End Property

    Public Property IgnoreInputAllowed() As Boolean
        Get
            Return CType(OptionValue("IgnoreInputAllowed"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("IgnoreInputAllowed") = value
        End Set
    End Property

    Public Property IgnorePaymentTerms() As Boolean
        Get
            Return CType(OptionValue("IgnorePaymentTerms"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("IgnorePaymentTerms") = value
        End Set
    End Property

    Public Property IgnoreTaxDates() As Boolean
        Get
            Return CType(OptionValue("IgnoreTaxDates"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("IgnoreTaxDates") = value
        End Set
    End Property

    Public Property MissingMandatoryUserfield() As optMissingMandatoryUserfield
        Get
            Return CType(OptionValue("MissingMandatoryUserfield"), optMissingMandatoryUserfield)
        End Get
        Set(ByVal value As optMissingMandatoryUserfield)
            OptionValue("MissingMandatoryUserfield") = value
        End Set
    End Property

    Public Property NoDeleteHoldComments() As Boolean
        Get
            Return CType(OptionValue("NoDeleteHoldComments"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("NoDeleteHoldComments") = value
        End Set
    End Property

    ''' <summary>
    ''' Reads back whatever number was stored, cast to optPostingDestination. The default BOOKS
    ''' comes back as 0 when compared numerically.
    ''' </summary>
    Public Property PostingDestination() As optPostingDestination
        Get
            Return CType(OptionValue("PostingDestination"), optPostingDestination)
        End Get
        Set(ByVal value As optPostingDestination)
            OptionValue("PostingDestination") = value
        End Set
    End Property

    Public Property PostingFromHold() As Boolean
        Get
            Return CType(OptionValue("PostingFromHold"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("PostingFromHold") = value
        End Set
    End Property

    Public Property PreserveInputDate() As Boolean
        Get
            Return CType(OptionValue("PreserveInputDate"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("PreserveInputDate") = value
        End Set
    End Property

    Public Property RelaxValidation() As Boolean
        Get
            Return CType(OptionValue("RelaxValidation"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("RelaxValidation") = value
        End Set
    End Property

    Public Property ReversePosting() As optReversePosting
        Get
            Return CType(OptionValue("ReversePosting"), optReversePosting)
        End Get
        Set(ByVal value As optReversePosting)
            OptionValue("ReversePosting") = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Date.MinValue until set, as PopulateWithDefaults stores it.
    ''' </summary>
    Public Property ReversingDocDate() As Date
        Get
            Return CType(OptionValue("ReversingDocDate"), Date)
        End Get
        Set(ByVal value As Date)
            OptionValue("ReversingDocDate") = value
        End Set
    End Property

    Public Property ReversingDocNum() As Integer
        Get
            Return CType(OptionValue("ReversingDocNum"), Integer)
        End Get
        Set(ByVal value As Integer)
            OptionValue("ReversingDocNum") = value
        End Set
    End Property

    ''' <summary>
    ''' CType(Nothing, String) gives Nothing. Assigning Nothing through this setter therefore makes
    ''' the getter return Nothing instead of the String.Empty default; the same holds for
    ''' ReversingDocType and ReversingDocYear.
    ''' </summary>
    Public Property ReversingDocPeriod() As String
        Get
            Return CType(OptionValue("ReversingDocPeriod"), String)
        End Get
        Set(ByVal value As String)
            OptionValue("ReversingDocPeriod") = value
        End Set
    End Property

    Public Property ReversingDocType() As String
        Get
            Return CType(OptionValue("ReversingDocType"), String)
        End Get
        Set(ByVal value As String)
            OptionValue("ReversingDocType") = value
        End Set
    End Property

    Public Property ReversingDocYear() As String
        Get
            Return CType(OptionValue("ReversingDocYear"), String)
        End Get
        Set(ByVal value As String)
            OptionValue("ReversingDocYear") = value
        End Set
    End Property

    Public Property TestMode() As Boolean
        Get
            Return CType(OptionValue("TestMode"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("TestMode") = value
        End Set
    End Property

    Public Property UseAlternateDocNum() As Boolean
        Get
            Return CType(OptionValue("UseAlternateDocNum"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            OptionValue("UseAlternateDocNum") = value
        End Set
    End Property

    ''' <summary>
    ''' XRefMode has the same cast behaviour as the other enum properties: a stored 2 reads back as
    ''' Explicit.
    ''' </summary>
    Public Property XRefMode() As optXRefMode
        Get
            Return CType(OptionValue("XRefMode"), optXRefMode)
        End Get
        Set(ByVal value As optXRefMode)
            OptionValue("XRefMode") = value
        End Set
    End Property

End Class
