Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.IO
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports MELRETIXNetSystem

''' <summary>
''' Module members are shared and callable unqualified, and ComVisible(False) keeps them out of COM.
''' Most converters here return a default rather than throw on null or unparsable input.
''' </summary>
<ComVisible(False)> _
Public Module CUtils
    ' === Global variables... ===

    ''' <summary>
    ''' This is a cache. Please do not use it directly; 
    ''' use the AssemblyVersion quasi-property instead.
    ''' </summary>
    ''' <remarks></remarks>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Private _assemblyVersion As String = String.Empty

    ' === General routines... ===

    Public Sub TraceException(ByVal ex As Exception)
        ' this replaces a lot of common code, and involves quite a bit of reflection to get at what would normally be
        ' available in the source code... but using a StackTrace to find the calling method as reported by the JIT
        ' seems to cope with situations where MSIL optimisations have been performed. To high-light this at build time,
        ' I've made the use of a stack trace mandatory here - there's no way of supplying the necessary info other than
        ' through a stack trace. This destroys the elegance of including TraceException(ex) and using Err.Source in VB6,
        ' and in fact doesn't stand up to good scrutiny... whatever - if you make use of the assumption that the name of
        ' a method in a stack trace that reports that method as the source of an exception will always be that 
        ' method, not one that has been changed, and stick to throwing out standard .NET exceptions, the automatic
        ' information here seems to be greater than what the straight code can lift in VB.NET. Plus, this handles
        ' nested exceptions in balanced fashion. And will now carry our full stack trace at the end, which may help
        ' with problem locating in complex layered code.

        Dim currentMethod As MethodBase = CUtils.CallingMethod()

        ' I tried to eliminate possible errors resulting from mangled method names or class names, and I've eliminated enough for the moment
        Dim currentClass As Type = currentMethod.DeclaringType
        ' A Nothing exception still produces one line naming the method that called
        ' TraceException, found through CallingMethod.
        If ex Is Nothing Then
            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Unknown exception caught in {0}.{1} (no further information)", currentClass.Name, currentMethod.Name))
        Else
            Dim innerException As Exception = ex.InnerException
            Trace.WriteLine("=--------------------------------------=")
            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "** Exception caught in {0}.{1} **", currentClass.Name, currentMethod.Name))
            Trace.WriteLine(ex.Message)
            Trace.WriteLine(ex.StackTrace)

            ' Inner exceptions are written outermost first, each with its own message and stack,
            ' until the chain ends.
            While Not (innerException Is Nothing)
                Trace.WriteLine("Inner exception is...")
                Trace.WriteLine(innerException.Message)
                Trace.WriteLine(innerException.StackTrace)
                innerException = innerException.InnerException
            End While

            Trace.WriteLine(String.Empty)
            Trace.WriteLine("Local stack trace:")
            ' ex.StackTrace covers only the frames from the throw to the catch;
            ' Environment.StackTrace adds the path leading to the catching method, including these
            ' trace calls.
            Trace.WriteLine(Environment.StackTrace)

            Trace.WriteLine("=--------------------------------------=")
        End If

    End Sub

    Public Function CallingMethod() As MethodBase
        Const analysisDepth As Integer = 8
        ' this is an efficient way to achieve this task. We obviously know what function called
        ' this function, so we can assume that the stack looks like so...
        ' CallingMethod()         - for depth 0. up to one level has to be chopped off
        ' <desired function>      - for depth 1
        ' <upper level function>  - for depth 2. At the point of "writing" this, unasked-for LINQ subsystems
        '                           appeared to add more layers - deeper stacks, thanks to anonymous 
        '                           functions. I've therefore added a safety layer here, below ... 
        ' ... up to a few levels up the stack, or until the originating function 
        '     name changes. (Should normally be up to one level.)
        Dim stack As StackTrace = New StackTrace(1)
        ' New StackTrace(1) drops this method's own frame, so frame 0 here is whatever called
        ' CallingMethod, and myName is that caller's name (for example "TraceException"), not
        ' "CallingMethod".
        Dim myName As String = stack.GetFrame(0).GetMethod().Name   ' e.g. "CallingMethod"
        Dim result As MethodBase
        Dim depth As Integer = 1

        result = Nothing

        ' Walks up from the frame above that caller and stops at the first method with a different
        ' name, so repeated or recursive frames of the same name are skipped; after analysisDepth
        ' frames sharing the name, the frame at depth 8 is returned anyway.
        Do       ' <-- loop added for safety, avoiding deep stacks
            result = stack.GetFrame(depth).GetMethod
            If (result.Name <> myName) Then Exit Do
            depth += 1
        Loop While (depth <= analysisDepth)

        Return result

    End Function

    ' (there is a core overload for "VarAsXXX" functions following this block)
    Public Function VarIsNull(ByVal value As Object) As Boolean
        ' this function is used below to ensure consistent behaviour of the core conversion
        ' functions always returning a default value rather than throwing a tantrum.
        ' The choice of counting blank strings, purely white-space strings and empty
        ' date variables is by design (as at 2008-07-23). If it later transpires that
        ' i'm deliberately trying to put blank dates in a DB column, I'll add an
        ' optional parameter here with empty dates as an optional Value to Test For...
        If (value Is Nothing) Then Return True
        If (value Is DBNull.Value) Then Return True

        ' Only Nothing and DBNull count as null here; empty or blank strings and Date.MinValue do
        ' not, which is why the converters add their own String.IsNullOrWhiteSpace checks.
        Return False

    End Function
    Public Function VarIsNullOrBlank(ByVal value As Object) As Boolean
        ' should check for both empty and blank strings
        If VarIsNull(value) Then Return True
        If TypeOf value Is String Then
            ' Only an empty string counts as blank here; a string of spaces returns False.
            If String.IsNullOrEmpty(value.ToString) Then Return True
        End If

        Return False

    End Function
    Public Function VarIsOneOf(ByVal value As Object, ByVal matchList As String, ByVal defaultCharacter As String) As String
        ' returns the value as a single character if it is one of the characters in the
        ' supplied list; otherwise the supplied default character
        If String.IsNullOrWhiteSpace(matchList) Then Return defaultCharacter

        ' VarAsStr turns Nothing, DBNull and whitespace into String.Empty, which then fails the
        ' length test.
        Dim character As String = VarAsStr(value)
        If character.Length <> 1 Then Return defaultCharacter
        ' A case-sensitive membership test: with matchList "ABC", "B" returns "B", while "b", "AB"
        ' or Nothing return defaultCharacter.
        If matchList.IndexOfAny(character.ToCharArray) < 0 Then Return defaultCharacter

        Return character

    End Function

    ' === Conversion functions... ===

    Public Function VarAsStr(ByVal value As Object, ByVal defaultValue As String) As String
        ' attempt to convert a value to a string. Might eventually be worth returning the supplied default
        ' rather than throwing a tantrum, as VarAsXXX() and StrAsXXX() routines do.
        Dim stringValue As String

        If VarIsNull(value) Then Return defaultValue
        ' Invariant culture gives "1.5" rather than a locale's "1,5".
        stringValue = Convert.ToString(value, CultureInfo.InvariantCulture)
        ' Whitespace-only strings return defaultValue, so " " is never returned as is.
        If String.IsNullOrWhiteSpace(stringValue) Then Return defaultValue

        ' special case - try to ensure a very high level of precision for decimal values
        If TypeOf (value) Is Decimal Then
            ' Decimals are reformatted to drop trailing zeros and keep at most eight places:
            ' 12.50D gives "12.5", 3.000D gives "3", 0.123456789D gives "0.12345679".
            stringValue = Convert.ToDecimal(value).ToString("0.########", CultureInfo.InvariantCulture)
        End If

        Return stringValue

    End Function
    ''' <summary>
    ''' Adding new default parameter overload to only handle conversion case 
    ''' in VarAsxxx functions
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VarAsStr(ByVal value As Object) As String
        Return VarAsStr(value, String.Empty)
    End Function
    Public Function VarAsDecimal(ByVal value As Object, ByVal defaultValue As Decimal) As Decimal
        ' Don't hard-convert to a double, to preserve as much precision as possible.
        ' Obviously risks overflow in scientific situations, so don't use this for storing exponents... 
        If VarIsNull(value) Then Return defaultValue
        ' Decimal values return untouched, before the string and general paths.
        If TypeOf (value) Is Decimal Then Return Convert.ToDecimal(value)
        ' Strings go to StrAsDec, which returns defaultValue silently on bad text; only failing
        ' non-string conversions are traced.
        If TypeOf (value) Is String Then Return StrAsDec(CStr(value), defaultValue)
        Try
            ' Other types convert invariantly: True gives 1, and a Double beyond Decimal range
            ' throws, is traced and falls through to defaultValue.
            Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' could be somewhat verbose here, but as most use seems to default, not fail, this is the best choice
            TraceException(ex)
        End Try

        Return defaultValue

    End Function
    ''' <summary>
    ''' Adding new default parameter overload to only handle conversion case 
    ''' in VarAsxxx functions
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VarAsDecimal(ByVal value As Object) As Decimal
        Return VarAsDecimal(value, 0D)
    End Function
    Public Function VarAsInt(ByVal value As Object, ByVal defaultValue As Integer) As Integer
        If VarIsNull(value) Then Return defaultValue
        If TypeOf (value) Is Integer Then Return Convert.ToInt32(value)
        ' On the string path "1,234" gives 1234 and "12.00" gives 12, but "12.5" cannot be an
        ' Integer and returns defaultValue.
        If TypeOf (value) Is String Then Return StrAsInt(CStr(value), defaultValue)
        Try
            ' Convert.ToInt32 rounds non-integral numbers to the nearest even integer, so 2.5
            ' gives 2 and 3.5 gives 4; values outside Int32 range are traced and defaultValue
            ' returned.
            Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' could be somewhat verbose here, but as most use seems to default, not fail, this is the best choice
            TraceException(ex)
        End Try

        Return defaultValue

    End Function
    ''' <summary>
    ''' Adding new overload to only handle conversion case of converting value 
    ''' in VarAsxxx functions
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VarAsInt(ByVal value As Object) As Integer
        Return VarAsInt(value, 0)
    End Function
    Public Function VarAsBool(ByVal value As Object, _
                              ByVal defaultValue As Boolean) As Boolean
        If VarIsNull(value) Then Return defaultValue
        If TypeOf (value) Is Boolean Then Return Convert.ToBoolean(value)
        If TypeOf (value) Is String Then Return StrAsBoolean(CStr(value), defaultValue)
        Try
            ' Any non-zero number gives True and zero gives False; types without a Boolean
            ' conversion are traced and give defaultValue.
            Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' could be somewhat verbose here, but as most use seems to default, not fail, this is the best choice
            TraceException(ex)
        End Try

        Return defaultValue

    End Function
    Public Function VarAsBool(ByVal value As Object) As Boolean
        Return VarAsBool(value, False)
    End Function
    Public Function VarAsDate(ByVal value As Object, ByVal defaultToToday As Boolean) As Date
        If VarIsNull(value) Then
            ' Now carries the current time of day, not midnight.
            If defaultToToday Then Return Now
            Return Date.MinValue
        End If
        If TypeOf (value) Is Date Then Return Convert.ToDateTime(value)
        ' Only Integer and Double are read as OLE Automation dates: 0 is 30 Dec 1899 and 1.5 is
        ' noon on 31 Dec 1899. Decimal, Long and other numbers go to Convert.ToDateTime below,
        ' which rejects them, so they end at the default.
        If TypeOf (value) Is Integer OrElse TypeOf (value) Is Double Then
            ' data can be stored in DataSets as OA Date format: the number of days
            ' since 30th Dec, 1899, if time is encoded as a decimal part of the value.
            Return Date.FromOADate(Convert.ToDouble(value, CultureInfo.InvariantCulture))
        End If
        Try
            ' Strings parse with the current culture, so day/month order follows the machine's
            ' regional settings, unlike the invariant culture used for numbers.
            Return Convert.ToDateTime(value, CultureInfo.CurrentCulture)
        Catch ex As Exception
            TraceException(ex)
        End Try

        If defaultToToday Then Return Now
        Return Date.MinValue
    End Function
    Public Function VarAsDate(ByVal value As Object) As Date
        Return VarAsDate(value, False)
    End Function
    Public Function StrAsDate(ByVal value As String) As Date
        If String.IsNullOrWhiteSpace(value) Then Return Date.MinValue
        Try
            Return Date.Parse(value, CultureInfo.CurrentCulture)
        Catch ex As Exception
            ' Failures are only logged with the offending text; no exception reaches the caller.
            Trace.WriteLine(String.Format(CultureInfo.CurrentCulture, "Error parsing date from string: [{0}]", value))
        End Try

        Return Date.MinValue
    End Function
    Public Function StrAsTime(ByVal value As String) As Date
        ' we're just going to lift off the time from the supplied string and return it
        ' as a date/time value... meanwhile trying to be really careful to handle things
        ' like supplied string values with a valid date included. As such, it would 
        ' be good to eventually return a time span value here, but we shall persevere
        ' for now...
        If String.IsNullOrWhiteSpace(value) Then Return Date.MinValue
        Try
            ' The date part is discarded; a string holding only a time parses against today's
            ' date, which TimeOnly then drops along with milliseconds.
            Return TimeOnly(Date.Parse(value, CultureInfo.CurrentCulture))
        Catch ex As Exception
            Trace.WriteLine(String.Format(CultureInfo.CurrentCulture, "Error parsing time from string: [{0}]", value))
        End Try

        ' A failed parse returns Date.MinValue, the same value a parsed "00:00:00" gives, so
        ' midnight cannot be told apart from failure.
        Return Date.MinValue
    End Function
    Public Function StrAsInt(ByVal value As String, ByVal defaultValue As Integer) As Integer
        If String.IsNullOrWhiteSpace(value) Then Return defaultValue

        Try
            ' NumberStyles.Any accepts thousands separators, surrounding whitespace, a leading or
            ' trailing sign and parentheses, so "(5)" gives -5.
            Return Integer.Parse(value, NumberStyles.Any, CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' Failures return defaultValue without a trace, unlike the VarAs converters.
            Return defaultValue
        End Try

    End Function
    Public Function StrAsInt(ByVal value As String) As Integer
        ' This overload defaults to Integer.MinValue, not 0 as VarAsInt(value) does, so callers
        ' can tell a missing value from a real zero.
        Return StrAsInt(value, Integer.MinValue)
    End Function
    Public Function StrAsDec(ByVal value As String, _
                             Optional ByVal defaultValue As Decimal = 0D) As Decimal
        If String.IsNullOrWhiteSpace(value) Then Return defaultValue

        Try
            If value.IndexOf("."c) >= 0 Then
                ' the regional settings in windows control nasty things like these extra, unexpected,
                ' zeros that are appended to the value... as I found it (while debugging reports in
                ' some UK locations) becoming an issue. It's why I've gone with the InvariantCulture
                ' status as standard in this library...
                Return Decimal.Parse(value.TrimEnd("0"c), NumberStyles.Any, CultureInfo.InvariantCulture)
            End If
            ' else
            Return Decimal.Parse(value, NumberStyles.Any, CultureInfo.InvariantCulture)

        Catch ex As Exception
            Return defaultValue
        End Try

    End Function
    Public Function StrAsBoolean(ByVal value As String, _
                                 ByVal defaultValue As Boolean) As Boolean

        If String.IsNullOrWhiteSpace(value) Then Return defaultValue
        ' An exact, case-sensitive match on "True" or "False"; other casings fall to the prefix
        ' tests, which give the same answer.
        If (value = Boolean.TrueString) Then Return True
        If (value = Boolean.FalseString) Then Return False
        ' Prefix tests run in this order: anything starting Y or T in any case, or 1, is True, so
        ' "Yes", "t" and "10" are True; "-1" is caught next; N, F or 0 prefixes give False, so
        ' "01" is False; anything else, such as "2" or "-5", returns defaultValue.
        If (value.StartsWith("Y", StringComparison.OrdinalIgnoreCase) OrElse _
            value.StartsWith("T", StringComparison.OrdinalIgnoreCase) OrElse _
            value.StartsWith("1", StringComparison.Ordinal)) _
        Then Return True
        If (value = "-1") Then Return True
        If (value.StartsWith("N", StringComparison.OrdinalIgnoreCase) OrElse _
            value.StartsWith("F", StringComparison.OrdinalIgnoreCase) OrElse _
            value.StartsWith("0", StringComparison.Ordinal)) _
        Then Return False

        ' else
        Return defaultValue

    End Function
    Public Function StrAsBoolean(ByVal value As String) As Boolean
        Return StrAsBoolean(value, False)
    End Function

    ' === "SQL" functions... ===
    Public Function SQLDate(ByVal value As Date, ByVal includeTime As Boolean) As String
        ' SQL Server reads the unseparated yyyyMMdd form the same way under any language or
        ' DATEFORMAT setting. The year is padded to four digits and month and day to two;
        ' milliseconds are never included.
        If Not includeTime Then Return String.Format(CultureInfo.InvariantCulture, "'{0:D4}{1:D2}{2:D2}'", value.Year, value.Month, value.Day)
        Return String.Format(CultureInfo.InvariantCulture, "'{0:D4}{1:D2}{2:D2} {3:D2}:{4:D2}:{5:D2}'", value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second)
    End Function
    Public Function SQLDate(ByVal value As Date) As String
        Return SQLDate(value, False)
    End Function
    Public Function SQLDateRaw(ByVal value As Date, ByVal includeTime As Boolean) As String
        ' The same digits as SQLDate, but dashed and unquoted; the caller supplies any quoting.
        If Not includeTime Then Return String.Format(CultureInfo.InvariantCulture, "{0:D4}-{1:D2}-{2:D2}", value.Year, value.Month, value.Day)
        Return String.Format(CultureInfo.InvariantCulture, "{0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second)
    End Function
    Public Function SQLTime(ByVal value As Date) As String
        ' 24-hour clock, quoted, to whole seconds.
        Return String.Format(CultureInfo.InvariantCulture, "'{0:D2}:{1:D2}:{2:D2}'", value.Hour, value.Minute, value.Second)
    End Function
    Public Function SQLTimeRaw(ByVal value As Date) As String
        Return String.Format(CultureInfo.InvariantCulture, "{0:D2}:{1:D2}:{2:D2}", value.Hour, value.Minute, value.Second)
    End Function
    Public Function QuoteForSQL(ByVal value As String) As String
        ' Blank or whitespace-only input becomes an empty literal, so a value made of spaces loses
        ' its spaces.
        If String.IsNullOrWhiteSpace(value) Then Return If(MELRETIXNetDal.SuppressNVarCharUsage, "''", "N''")

        ' to make the most of SQL 7 features, use Nvarchar rather than varchar...
        Return If(MELRETIXNetDal.SuppressNVarCharUsage, "'", "N'") & value.Replace("'", "''") & "'"

    End Function
    ''' <summary>
    ''' Equivalent routine to QuoteForSQL that modifies the supplied StringBuilder 
    ''' to minimize unnecessary buffer re-allocations
    ''' </summary>
    ''' <param name="buffer">StringBuilder to which the quoted SQl string is appended</param>
    ''' <param name="forceNVarchar">if true, a Unicode compatible string is returned 
    ''' whether or not enabled globally</param>
    ''' <remarks>This must be called with the intent to modify the buffer. To get a immutable
    ''' result use string.Format() or the QuoteForSQL(String value) variant.</remarks>
    Public Sub QuoteForSQL(ByVal buffer As StringBuilder, Optional ByVal forceNVarchar As Boolean = False)
        ' forceNVarchar overrides the global SuppressNVarCharUsage; the String overload has no
        ' such override.
        Dim nVarcharString = forceNVarchar OrElse Not MELRETIXNetDal.SuppressNVarCharUsage
        ' Only a zero-length buffer becomes an empty literal; unlike the String overload, a buffer
        ' of spaces is quoted as is.
        If buffer.Length = 0 Then
            buffer.Append(If(nVarcharString, "N''", "''"))
        Else
            ' Quotes are doubled before the opening quote is inserted, otherwise that quote would
            ' be doubled too. The buffer is changed in place, so calling this twice quotes the
            ' content twice.
            buffer.Replace("'", "''")
            buffer.Insert(0, If(nVarcharString, "N'", "'"))
            buffer.Append("'"c)
        End If
    End Sub
    Public Function UnquoteForSQL(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        ' Plain quotes are tested first; "N'x'" starts with N, fails here and reaches the next
        ' test.
        If (value.Length >= 2 AndAlso value.StartsWith("'", StringComparison.OrdinalIgnoreCase) AndAlso value.EndsWith("'", StringComparison.OrdinalIgnoreCase)) Then
            Return value.Substring(1, value.Length - 2).Replace("''", "'")
        End If
        ' OrdinalIgnoreCase also accepts a lowercase n, so N'it''s' and n'it''s' both give it's.
        ' Text without matching quotes comes back unchanged, with doubled quotes left doubled.
        If (value.Length >= 3 AndAlso value.StartsWith("N'", StringComparison.OrdinalIgnoreCase) AndAlso value.EndsWith("'", StringComparison.OrdinalIgnoreCase)) Then
            ' this is treated as a variant form of SQL 7's string requests - an improvised, undocumented, feature at this point
            Return value.Substring(2, value.Length - 3).Replace("''", "'")
        End If

        ' else - can't spot a clear quote block, so return the unadorned content instead...
        Return value

    End Function

    ' Data Set functions...
    Public Function DsFieldString(ByRef ds As DataSet, ByVal fieldName As String, _
                                   ByVal rowNumber As Integer, _
                                   ByVal defaultValue As String) As String
        ' Only the first table is read. A missing dataset, no tables or a row index past the end
        ' give defaultValue, but an unknown fieldName throws from DataRow. ds is never reassigned
        ' despite ByRef.
        If (ds Is Nothing) OrElse (ds.Tables.Count < 1) OrElse (ds.Tables(0).Rows.Count <= rowNumber) Then Return defaultValue
        If (ds.Tables(0).Rows(rowNumber)(fieldName) Is DBNull.Value) Then Return defaultValue

        ' Invariant culture, with none of VarAsStr's decimal reformatting, so a decimal column
        ' holding 12.50 gives "12.50".
        Return Convert.ToString(ds.Tables(0).Rows(rowNumber)(fieldName), CultureInfo.InvariantCulture)

    End Function
    Public Function DsFieldString(ByRef ds As DataSet, ByVal fieldName As String, _
                                  ByVal rowNumber As Integer) As String
        Return DsFieldString(ds, fieldName, rowNumber, String.Empty)
    End Function
    Public Function DsFieldString(ByRef ds As DataSet, ByVal fieldName As String) As String
        Return DsFieldString(ds, fieldName, 0, String.Empty)
    End Function
    Public Function DsFieldInteger(ByRef ds As DataSet, ByVal fieldName As String, _
                                   ByVal rowNumber As Integer, _
                                   ByVal defaultValue As Integer) As Integer
        If (ds Is Nothing) OrElse (ds.Tables.Count < 1) OrElse (ds.Tables(0).Rows.Count <= rowNumber) Then Return defaultValue
        If (ds.Tables(0).Rows(rowNumber)(fieldName) Is DBNull.Value) Then Return defaultValue

        ' Conversion errors are not caught here: a non-numeric string column throws, and
        ' non-integral numbers round to the nearest even integer.
        Return Convert.ToInt32(ds.Tables(0).Rows(rowNumber)(fieldName), CultureInfo.InvariantCulture)

    End Function
    Public Function DsFieldInteger(ByRef ds As DataSet, ByVal fieldName As String, _
                                  ByVal rowNumber As Integer) As Integer
        ' Missing rows and nulls give Integer.MinValue in the shorter overloads, not 0.
        Return DsFieldInteger(ds, fieldName, rowNumber, Integer.MinValue)
    End Function
    Public Function DsFieldInteger(ByRef ds As DataSet, ByVal fieldName As String) As Integer
        Return DsFieldInteger(ds, fieldName, 0, Integer.MinValue)
    End Function
    Public Function DsFieldDecimal(ByRef ds As DataSet, ByVal fieldName As String, _
                                   ByVal rowNumber As Integer, _
                                   ByVal defaultValue As Decimal) As Decimal
        If (ds Is Nothing) OrElse (ds.Tables.Count < 1) OrElse (ds.Tables(0).Rows.Count <= rowNumber) Then Return defaultValue
        If (ds.Tables(0).Rows(rowNumber)(fieldName) Is DBNull.Value) Then Return defaultValue

        Return Convert.ToDecimal(ds.Tables(0).Rows(rowNumber)(fieldName), CultureInfo.InvariantCulture)

    End Function
    Public Function DsFieldDecimal(ByRef ds As DataSet, ByVal fieldName As String, _
                                  ByVal rowNumber As Integer) As Decimal
        Return DsFieldDecimal(ds, fieldName, rowNumber, Decimal.Zero)
    End Function
    Public Function DsFieldDecimal(ByRef ds As DataSet, ByVal fieldName As String) As Decimal
        Return DsFieldDecimal(ds, fieldName, 0, Decimal.Zero)
    End Function
    Public Function DsFieldDate(ByRef ds As DataSet, ByVal fieldName As String, _
                                   ByVal rowNumber As Integer, _
                                   ByVal defaultValue As Date) As Date
        If (ds Is Nothing) OrElse (ds.Tables.Count < 1) OrElse (ds.Tables(0).Rows.Count <= rowNumber) Then Return defaultValue
        If (ds.Tables(0).Rows(rowNumber)(fieldName) Is DBNull.Value) Then Return defaultValue

        ' String columns parse with the invariant culture, month before day, unlike VarAsDate,
        ' which uses the current culture.
        Return Convert.ToDateTime(ds.Tables(0).Rows(rowNumber)(fieldName), CultureInfo.InvariantCulture)

    End Function
    Public Function DsFieldDate(ByRef ds As DataSet, ByVal fieldName As String, _
                                ByVal rowNumber As Integer) As Date
        Return DsFieldDate(ds, fieldName, rowNumber, Date.MinValue)
    End Function
    Public Function DsFieldDate(ByRef ds As DataSet, ByVal fieldName As String) As Date
        Return DsFieldDate(ds, fieldName, 0, Date.MinValue)
    End Function
    Public Function DsFieldBoolean(ByRef ds As DataSet, ByVal fieldName As String, _
                                   ByVal rowNumber As Integer, _
                                   ByVal defaultValue As Boolean) As Boolean
        If (ds Is Nothing) OrElse (ds.Tables.Count < 1) OrElse (ds.Tables(0).Rows.Count <= rowNumber) Then Return defaultValue
        If (ds.Tables(0).Rows(rowNumber)(fieldName) Is DBNull.Value) Then Return defaultValue

        Dim value = Convert.ToString(ds.Tables(0).Rows(rowNumber)(fieldName), CultureInfo.InvariantCulture)

        ' Text starting T/Y or F/N in any case is decided here, so "Yes" and "No" work.
        If value.StartsWith("T", StringComparison.OrdinalIgnoreCase) OrElse value.StartsWith("Y", StringComparison.OrdinalIgnoreCase) Then Return True
        If value.StartsWith("F", StringComparison.OrdinalIgnoreCase) OrElse value.StartsWith("N", StringComparison.OrdinalIgnoreCase) Then Return False

        ' Everything else goes to Convert.ToBoolean: numeric and bit columns give True for
        ' non-zero, but text is only accepted as "True" or "False", and other text such as "1"
        ' throws.
        Return Convert.ToBoolean(ds.Tables(0).Rows(rowNumber)(fieldName), CultureInfo.InvariantCulture)

    End Function
    Public Function DsFieldBoolean(ByRef ds As DataSet, ByVal fieldName As String, _
                                  ByVal rowNumber As Integer) As Boolean
        ' CBool(Nothing) is False.
        Return DsFieldBoolean(ds, fieldName, rowNumber, CBool(Nothing))
    End Function
    Public Function DsFieldBoolean(ByRef ds As DataSet, ByVal fieldName As String) As Boolean
        Return DsFieldBoolean(ds, fieldName, 0, CBool(Nothing))
    End Function

    ' ADO.NET structure based functions...
    Public Function DataItemCompany(ByVal dataItem As IPSFNetDataItem) As String
        If (dataItem Is Nothing) Then Return String.Empty
        Return VarAsStr(dataItem.Value("?COMP"))
    End Function
    Public Function DataItemDatabase(ByVal dataItem As IPSFNetDataItem) As String
        If (dataItem Is Nothing) Then Return String.Empty
        Return VarAsStr(dataItem.Value("?DB"))
    End Function
    Public Function DataItemMode(ByVal dataItem As IPSFNetDataItem) As AppModes
        ' returns the mode the supplied data item relates to, or its "parent"
        ' o/s mode if there is no mode allocated to this record
        If (dataItem Is Nothing) Then Return AppModes.APPMODE_UNK
        ' The ?MODE value is cast directly with no VarIsNull check; only a Nothing data item
        ' yields APPMODE_UNK.
        Return CType(dataItem.Value("?MODE"), AppModes)

    End Function
    Public Function DataValueAsInt(ByVal dataItem As IPSFNetDataItem, _
                                   ByVal field As Integer, _
                                   ByVal defaultValue As Integer) As Integer
        If dataItem Is Nothing Then Return defaultValue
        Return VarAsInt(dataItem.Value(field), defaultValue)
    End Function
    Public Function DataValueAsInt(ByVal dataItem As IPSFNetDataItem, _
                                   ByVal field As Integer) As Integer
        ' CInt(Nothing) is 0, matching VarAsInt(value).
        Return DataValueAsInt(dataItem, field, CInt(Nothing))
    End Function
    Public Function DataOriginalValueAsInt(ByVal dataItem As IPSFNetDataItem, _
                                           ByVal field As Integer, _
                                           ByVal defaultValue As Integer) As Integer
        If dataItem Is Nothing Then Return defaultValue
        Return VarAsInt(dataItem.OriginalValue(field), defaultValue)
    End Function
    Public Function DataOriginalValueAsInt(ByVal dataItem As IPSFNetDataItem, _
                                           ByVal field As Integer) As Integer
        Return DataOriginalValueAsInt(dataItem, field, CInt(Nothing))
    End Function
    Public Function DataValueAsStr(ByVal dataItem As IPSFNetDataItem, _
                                   ByVal field As Integer, _
                                   ByVal defaultValue As String) As String
        If dataItem Is Nothing Then Return defaultValue
        Return VarAsStr(dataItem.Value(field), defaultValue)
    End Function
    Public Function DataValueAsStr(ByVal dataItem As IPSFNetDataItem, _
                                   ByVal field As Integer) As String
        Return DataValueAsStr(dataItem, field, String.Empty)
    End Function
    Public Function DataOriginalValueAsStr(ByVal dataItem As IPSFNetDataItem, _
                                           ByVal field As Integer, _
                                           ByVal defaultValue As String) As String
        If dataItem Is Nothing Then Return defaultValue
        Return VarAsStr(dataItem.OriginalValue(field), defaultValue)
    End Function
    Public Function DataOriginalValueAsStr(ByVal dataItem As IPSFNetDataItem, _
                                           ByVal field As Integer) As String
        Return DataOriginalValueAsStr(dataItem, field, String.Empty)
    End Function
    Public Function DataValueAsDecimal(ByVal dataItem As IPSFNetDataItem, _
                                   ByVal field As Integer, _
                                   ByVal defaultValue As Decimal) As Decimal
        If dataItem Is Nothing Then Return defaultValue
        Return VarAsDecimal(dataItem.Value(field), defaultValue)
    End Function
    Public Function DataValueAsDecimal(ByVal dataItem As IPSFNetDataItem, _
                                       ByVal field As Integer) As Decimal
        Return DataValueAsDecimal(dataItem, field, Decimal.Zero)
    End Function
    Public Function DataOriginalValueAsDecimal(ByVal dataItem As IPSFNetDataItem, _
                                           ByVal field As Integer, _
                                           ByVal defaultValue As Decimal) As Decimal
        If dataItem Is Nothing Then Return defaultValue
        Return VarAsDecimal(dataItem.OriginalValue(field), defaultValue)
    End Function
    Public Function DataOriginalValueAsDecimal(ByVal dataItem As IPSFNetDataItem, _
                                               ByVal field As Integer) As Decimal
        Return DataOriginalValueAsDecimal(dataItem, field, Decimal.Zero)
    End Function
    Public Function DataValueAsBoolean(ByVal dataItem As IPSFNetDataItem, _
                                   ByVal field As Integer, _
                                   ByVal defaultValue As Boolean) As Boolean
        If dataItem Is Nothing Then Return defaultValue
        Return VarAsBool(dataItem.Value(field), defaultValue)
    End Function
    Public Function DataValueAsBoolean(ByVal dataItem As IPSFNetDataItem, _
                                       ByVal field As Integer) As Boolean
        Return DataValueAsBoolean(dataItem, field, False)
    End Function
    Public Function DataOriginalValueAsBoolean(ByVal dataItem As IPSFNetDataItem, _
                                               ByVal field As Integer, _
                                               ByVal defaultValue As Boolean) As Boolean
        If dataItem Is Nothing Then Return defaultValue
        Return VarAsBool(dataItem.OriginalValue(field), defaultValue)
    End Function
    Public Function DataOriginalValueAsBoolean(ByVal dataItem As IPSFNetDataItem, _
                                               ByVal field As Integer) As Boolean
        Return DataOriginalValueAsBoolean(dataItem, field, False)
    End Function
    Public Function DataValueAsDate(ByVal dataItem As IPSFNetDataItem, _
                                    ByVal field As Integer, _
                                    ByVal defaultToToday As Boolean) As Date
        If dataItem Is Nothing Then
            ' A Nothing data item follows the same default rule as a null value in VarAsDate.
            If defaultToToday Then Return Now
            Return Date.MinValue
        End If
        Return VarAsDate(dataItem.Value(field), defaultToToday)
    End Function
    Public Function DataValueAsDate(ByVal dataItem As IPSFNetDataItem, _
                                    ByVal field As Integer) As Date
        Return DataValueAsDate(dataItem, field, False)
    End Function
    Public Function DataOriginalValueAsDate(ByVal dataItem As IPSFNetDataItem, _
                                            ByVal field As Integer, _
                                            ByVal defaultToToday As Boolean) As Date
        If dataItem Is Nothing Then
            If defaultToToday Then Return Now
            Return Date.MinValue
        End If
        Return VarAsDate(dataItem.OriginalValue(field), defaultToToday)
    End Function
    Public Function DataOriginalValueAsDate(ByVal dataItem As IPSFNetDataItem, _
                                            ByVal field As Integer) As Date
        Return DataOriginalValueAsDate(dataItem, field, False)
    End Function

    ' === General string / utility Functions... ===

    Public Function StripDomain(ByVal userId As String, ByRef domain As String) As String
        ' extract the userId part of a string consisting of a domain and an user ID
        Dim domainStart As Integer

        domainStart = -1
        If (Not userId Is Nothing) Then domainStart = userId.IndexOfAny("\/".ToCharArray)
        If (domainStart < 0) Then
            domain = String.Empty
            ' A Nothing userId comes back as Nothing with an empty domain; the single-argument
            ' overload returns String.Empty for blank input instead.
            Return userId
        End If
        If (domainStart > 0) Then
            domain = userId.Substring(0, domainStart)
        Else
            domain = String.Empty
        End If
        If (domainStart = (userId.Length - 1)) Then Return String.Empty

        Return userId.Substring(domainStart + 1)

    End Function
    Public Function StripDomain(ByVal userId As String) As String
        Dim domainStart As Integer

        If String.IsNullOrWhiteSpace(userId) Then Return String.Empty
        domainStart = userId.IndexOfAny("\/".ToCharArray)
        If domainStart < 0 Then Return userId
        If domainStart = (userId.Length - 1) Then Return String.Empty

        Return userId.Substring(domainStart + 1)

    End Function
    ''' <summary>
    ''' Split a period/year yyyy.pp formatted string into its component parts
    ''' </summary>
    ''' <param name="code">yyyy.pp (or variant) string to be decomposed</param>
    ''' <param name="yearCode">generated string - if supplied code is invalid, 
    ''' an empty string is returned</param>
    ''' <param name="period">generated string</param>
    Public Sub SplitPeriod(ByVal code As String, _
                           ByRef yearCode As String, _
                           ByRef period As String)
        Dim charLocation As Integer

        charLocation = -1
        ' Blank code keeps charLocation at -1, so the invalid branch runs before code.Length is
        ' read.
        If Not String.IsNullOrWhiteSpace(code) Then
            charLocation = code.IndexOf("."c)
        End If

        ' No dot, a dot at position 0 or a dot at the end gives an empty year and period.
        If (charLocation < 1) OrElse (charLocation = (code.Length - 1)) Then
            ' I decided that invalid "period" formats should lead to empty year and period strings
            yearCode = String.Empty
            period = String.Empty
            Return
        End If

        yearCode = code.Substring(0, charLocation)
        ' Only the first dot splits: "12.7" gives "12" and "7", and "1.2.3" gives "1" and "2.3".
        ' Neither part is checked to be numeric.
        period = code.Substring(charLocation + 1)

        ' I've removed the effort I was putting into enforcing the text to be positive integers
        ' - this is a generic routine to extract the parts of a (text) variable that contains
        ' values separated by a period ("."). Other checks may be applied before the code values
        ' are used in "live" situations

    End Sub

    ''' <summary>
    ''' Adjust a valud so as it fits a range of high to low numbers
    ''' </summary>
    ''' <param name="value">value to examine</param>
    ''' <param name="minimum">lowest possible value</param>
    ''' <param name="maximum">highest possible value</param>
    ''' <returns>value if it is within the min to max bounds; etherwise the 
    ''' extreme of the range that is exceeded</returns>
    ''' <remarks>I could've alternatively named this function "EnforceRange".</remarks>
    Public Function AdjustValueRange(ByVal value As Integer, _
                                      ByVal minimum As Integer, ByVal maximum As Integer) As Integer

        ' Assumes minimum <= maximum; otherwise values below minimum return minimum and all others
        ' return maximum.
        If value < minimum Then Return minimum
        If value > maximum Then Return maximum

        Return value

    End Function
    Public Function AdjustDecimalRange(ByVal value As Decimal, _
                                      ByVal minimum As Decimal, ByVal maximum As Decimal) As Decimal

        If (value < minimum) Then Return minimum
        If (value > maximum) Then Return maximum

        Return value

    End Function
    ''' <summary>
    ''' Function to make proper case of an alphanumeric string value
    ''' </summary>
    ''' <param name="text">supplied text string</param>
    ''' <returns>string with initial letter of each word capitalized</returns>
    ''' <remarks></remarks>
    Public Function TitleCase(ByVal text As String) As String
        ' turn the supplied string into what's terms Title Case: i.e. words start
        ' with capitals.
        If String.IsNullOrWhiteSpace(text) Then Return String.Empty
        ' ToTitleCase leaves words that are wholly upper case unchanged, so "HELLO world" becomes
        ' "HELLO World"; casing rules follow the current culture.
        Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(text)
    End Function
    ''' <summary>
    ''' Use this function to avoid the risk of Ga Ga Goo Goo - "bankers' rounding" 
    ''' in relevant .NET functions in financial calculations.
    ''' </summary>
    ''' <param name="value">value to round</param>
    ''' <param name="dp">number of decimal places to round to</param>
    ''' <returns>rounded value</returns>
    ''' <remarks>
    ''' For more information on the topic of rounding, including bankers rounding,
    ''' see: http://blogs.msdn.com/smallbasic/archive/2005/09/26/474004.aspx . A straight
    ''' replacement of Math.Round(value, dp) with CUtils.RoundValueUp(value, dp) is then 
    ''' all that's required to stick to the "law". I can be bothered to attempt to write
    ''' deep-seated adjustments, which would affect brackets and other functions, before
    ''' *every* numerical function call, so at least this enables the DRM to be faithful 
    ''' to which decimal place is used in the, say, VAT calculations, so getting some of 
    ''' the precision that matters.
    ''' </remarks>
    Public Function Round(ByVal value As Decimal, ByVal dp As Integer) As Decimal

        ' AwayFromZero turns 2.5 into 3 and -2.5 into -3, where Decimal.Round's default would give
        ' 2 and -2; 1.005 to 2 places gives 1.01. dp outside 0 to 28 throws.
        Return Decimal.Round(value, dp, MidpointRounding.AwayFromZero)

    End Function
    ''' <summary>
    ''' Decimal equality ignores scale, so 12.300 fits 2 places and 12.345 does not.
    ''' </summary>
    Public Function AmountFitsDecimals(ByVal amount As Decimal, ByVal decimalPlaces As Integer) As Boolean
        ' this handy routine also helps you to see which attempted equalities in the library
        ' should be replaced, and which should not be replaced... just rename the function
        ' "equalsToDpLimit" and scan the libraries for use...
        Return (Round(amount, decimalPlaces) = amount)
    End Function
    Public Function XmlMatchValue(ByVal value As String) As String
        ' Blank input gives a pair of double quotes.
        If String.IsNullOrWhiteSpace(value) Then Return """"""

        If value.Contains("""") Then
            ' need to escape and quotes, using a backslash, " --> \"
            value = value.Replace("""", "\""")
        End If

        ' Double quotes are escaped with a backslash, not an XML entity, so ab"c becomes "ab\"c".
        Return String.Format(CultureInfo.InvariantCulture, """{0}""", value)
    End Function
    Public Function FormatCurrency(ByVal value As Decimal, ByVal decimalPlaces As Integer) As String
        ' A fresh NumberFormatInfo uses invariant separators whatever the user's culture:
        ' 1234567.891 with 2 places gives "1,234,567.89" and -5 gives "-5.00". decimalPlaces
        ' outside 0 to 99 throws.
        Dim numberFormat As NumberFormatInfo = New NumberFormatInfo

        ' start with an "N" format (thousands separators, no currency symbol), but adapt it 
        ' to the user's requirement in the case of decimals displayed... I've known users for
        ' whom two decimal place displays gave them anguish...
        numberFormat.NumberDecimalDigits = decimalPlaces
        Return value.ToString("N", numberFormat)

    End Function
    ''' <summary>
    ''' Function to determine whether or the calling code is being called from
    ''' an instance of a given Type of object
    ''' </summary>
    ''' <param name="typeToCheck">Type of object we're checking for</param>
    ''' <returns>True if caller has an ancestor of the given type</returns>
    ''' <remarks></remarks>
    Public Function IsCalledFromObjectOfType(ByVal typeToCheck As Type) As Boolean
        Const maxDepth As Integer = 4

        ' So as to make use easier as a "safety net", include ancestor linkage checking up four levels...
        ' Now start at level 2 of the backtrace sequence, i.e. our immediate caller's depth
        Dim stackTrace = New StackTrace(2)
        ' StackTrace(2) drops this method and its direct caller, so frame 0 is the caller's
        ' caller; at most five frames, depth 0 to maxDepth, are tested.
        For depth = 0 To stackTrace.FrameCount - 1
            ' Get the declared class of each portion of the stack trace
            ' starting at the immediate caller's level
            Dim classType = stackTrace.GetFrame(depth).GetMethod().DeclaringType
            ' Work up the hierarchy of the declared class, looking for a match
            While classType IsNot GetType(Object)
                ' Only the class chain is walked via BaseType, so a frame in a class derived from
                ' typeToCheck matches, a base class of it does not, and an interface never
                ' matches.
                If (classType Is typeToCheck) Then Return True
                classType = classType.BaseType
            End While
            If (depth >= maxDepth) Then Return False
        Next

        ' - Not found at this point 
        Return False

    End Function
    ''' <summary>
    ''' Gets a string describing the calling method in the form:
    ''' $$PSFDBG <current_class>.<current_method>(all_params) [<-- <caller_method>[ <-- <caller_method>]] 
    ''' </summary>
    ''' <returns>string containing caller and called details in our standard format</returns>
    ''' <remarks></remarks>
    Public Function ThisMethodsDescription() As String
        Dim descStringB As StringBuilder = New StringBuilder(128)
        Dim newStackTrace As StackTrace
        Dim currentFrame As MethodBase
        Dim declaringClass As Type
        Dim delimiter As Char

        ' first we note the current method...

        descStringB.Append("$$PSFDBG ")

        ' Frame 0 is the method that called ThisMethodsDescription, the one being described; its
        ' class is shown by short Name, while the callers below use FullName.
        newStackTrace = New StackTrace(1)
        currentFrame = newStackTrace.GetFrame(0).GetMethod
        declaringClass = currentFrame.DeclaringType
        descStringB.Append(declaringClass.Name)
        descStringB.Append("."c)
        descStringB.Append(currentFrame.Name)

        delimiter = "("c
        ' Only parameter names are listed, never their values.
        For Each currentParameter As ParameterInfo In currentFrame.GetParameters

            descStringB.Append(delimiter)
            descStringB.Append(currentParameter.Name)

            delimiter = ","c
        Next

        ' A method with parameters a and b gives "Cls.M(a,b)"; one with no parameters gets no
        ' parentheses at all.
        If delimiter = ","c Then descStringB.Append(")"c)

        ' and then up to two immediately prior callers, so we have the potential to construct
        ' something like forest and trees in queries and can prune out the forest of
        ' trivial requests made in a web environment...
        For depth As Integer = 1 To 2
            ' Up to two callers are appended; a shorter stack ends the loop early.
            If depth >= newStackTrace.FrameCount Then Exit For

            ' grab the caller's frame, and note who made the command that got us to this point...
            descStringB.Append(" <-- ")

            currentFrame = newStackTrace.GetFrame(depth).GetMethod()
            ' on some occasions I've seen large jumps in the call chain, and situations when nothing
            ' shows up (as at 2012-02-14, technical root of this may need addressing post go-live)
            If currentFrame IsNot Nothing Then

                declaringClass = currentFrame.DeclaringType
                If declaringClass IsNot Nothing Then
                    ' We include the full name of the class if it's available, to resolve situations
                    ' where the same method name is used in two different MELRETIX classes
                    descStringB.Append(declaringClass.FullName)
                    descStringB.Append("."c)
                End If
                descStringB.Append(currentFrame.Name)

            Else
                descStringB.Append("(unknown method)")
            End If

        Next

        Return descStringB.ToString

    End Function
    ''' <summary>
    ''' To make MT4 code more reliable (client and server side), the calling 
    ''' routine and any intervening routine(s) must be called from another 
    ''' assembly in the set... I'm ignoring discrepancies in time measured on 
    ''' client and server for now - just tidying this function up for server
    ''' code only... to lower the occurrence of "blanket" true return values 
    ''' from elsewhere in this library.
    ''' </summary>
    ''' <returns>True if the calling method comes from within 
    ''' the wider MELRETIX system - just NorriLia for now</returns>
    ''' <remarks></remarks>
    Public Function IsLocalCall() As Boolean
        Dim newStackTrace As StackTrace
        Dim callDescription As String
        Dim currentMethodsType As Type


        ' StackTrace(2) drops this method and its direct caller, so frame 0 is the caller's caller
        ' and frame 1 the method above that; frame 1's assembly becomes the reference name.
        newStackTrace = New StackTrace(2)           ' 1 more level than a simple return of 1...

        ' With fewer than two frames left, or a frame whose method has no declaring type, the call
        ' is treated as local.
        If newStackTrace.FrameCount < 2 Then Return True
        ' Mono's remoting wrappers (System.Object.__icall_wrapper_*) sit between the calls of a
        ' context-bound object without being callers, so they are passed over.
        Dim callerFrame As Integer = 1
        Do While callerFrame < newStackTrace.FrameCount - 1 AndAlso newStackTrace.GetFrame(callerFrame).GetMethod.Name.StartsWith("__icall_wrapper", StringComparison.Ordinal)
            callerFrame += 1
        Loop
        currentMethodsType = newStackTrace.GetFrame(callerFrame).GetMethod.DeclaringType
        If currentMethodsType Is Nothing Then Return True
        Dim calledAssemblyName As String = currentMethodsType.Assembly.GetName.Name

        ' track back down the chain of calls up to the originally identified caller within the
        ' current or named assembly (the object "pips" a Marketing Generator pip as it runs,
        ' but is not called itself. This is only observe-able during debug operations. In such
        ' situations, I will ignore the "(unknown)" method type being reported, and move on 
        ' to check the origin of the code... (so much code is invoked via the message system,
        ' and via "normal" routine calls, that the stack trace is rather inconsistent.) Note that
        ' we're checking for a reflection-served request farther up the stack than strictly we
        ' have to, to make sure that it maps with the earlier string. Just in case it comes 
        ' from a different caller and my understanding is somewhat lacking...
        callDescription = String.Empty
        For depth As Integer = 0 To newStackTrace.FrameCount - 1

            currentMethodsType = newStackTrace.GetFrame(depth).GetMethod.DeclaringType
            If currentMethodsType IsNot Nothing Then

                callDescription = currentMethodsType.Assembly.GetName.Name
                ' mscorlib frames such as reflection invocation, delegates and LINQ are skipped so
                ' the first non-framework frame counts as the origin; if every frame is mscorlib,
                ' callDescription ends as "mscorlib".
                If callDescription <> "mscorlib" Then Exit For

                ' else carry on checking backwards, ignoring the false data during handling that
                ' we are interested in...

            End If

        Next

        ' The same assembly counts as local; otherwise any origin assembly whose name starts with
        ' one of the listed prefixes, ignoring case, also counts.
        If callDescription = calledAssemblyName Then Return True

        ' else (mark the start of a sub-system I am adding to / adapting, making a correction where needed...
        If { _
                "MELRETIX", _
                "AccountObject", _
                "AccountForm", _
                "DRM", _
                "Reports", _
                "Worksheet" _
            }.Any(Function(Affiliate) callDescription.StartsWith(Affiliate, StringComparison.OrdinalIgnoreCase)) _
        Then Return True

        ' else (needs investigation)
        Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "IsLocalCall({0}) - not local! {1} => {2} ", newStackTrace.GetFrame(0).GetMethod(), callDescription, calledAssemblyName))
        ' Every other origin is logged with both assembly names and rejected.
        Return False

    End Function

    ' Visual Basic "time" functions...
    Public Function DateOnly(ByVal value As Date, ByVal endOfDay As Boolean) As Date
        If Not endOfDay Then Return New DateTime(value.Year, value.Month, value.Day, 0, 0, 0)
        ' 23:59:59.999 is the last whole millisecond, so values later within that millisecond
        ' compare greater. Results are DateTimeKind.Unspecified whatever the input kind.
        Return New DateTime(value.Year, value.Month, value.Day, 23, 59, 59, 999)
    End Function
    Public Function DateOnly(ByVal value As Date) As Date
        Return DateOnly(value, False)
    End Function
    Public Function TimeOnly(ByVal value As Date) As Date
        ' The date part becomes year 1 and milliseconds are dropped, so midnight equals
        ' Date.MinValue.
        Return New DateTime(1, 1, 1, value.Hour, value.Minute, value.Second)
    End Function

    ' miscellaneous functions...
    Public Function MakeUpper(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        ' Uses current-culture casing, unlike FixMelretixCode's invariant upper-casing.
        Return value.ToUpper(CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Takes a user-entered string that's intended to be used as a MELRETIX code for an 
    ''' Account or Cost Centre entry, and tidies it up for insertion into a database 
    ''' if valid. If invalid, returns a blank string (empty string, String.Empty).
    ''' </summary>
    ''' <param name="code">string entered by the user</param>
    ''' <returns>validated string that is intended to reflect what has now been 
    ''' entered, or an emtpy string in the case of an unsuitable proposed code value</returns>
    ''' <remarks></remarks>
    Public Function FixMelretixCode(ByVal code As String, ByVal spaceAs As String) As String
        ' These codes are normally alpha-numeric, not longer than 
        ' four characters, and are forced to all use "upper case" in this product.
        ' I may in future increase the length, perhaps limiting them to 8 characters, 
        ' and maybe remove the upper case convention, but it'll take a while to ensure 
        ' that some sites are "up-to-date"... 

        If String.IsNullOrWhiteSpace(code) Then Return String.Empty

        ' Trimming comes before the replacement, so only inner spaces are converted: " ab cd "
        ' gives "AB_CD". Invariant upper-casing gives the same result on every locale. No length
        ' or character check is applied; only blank input returns String.Empty.
        code = code.Trim.ToUpper(CultureInfo.InvariantCulture)
        ' A spaceAs of " " leaves spaces in place.
        If spaceAs <> " " AndAlso code.Contains(" ") Then
            code = code.Replace(" ", spaceAs)
        End If

        Return code

    End Function
    Public Function FixMelretixCode(ByVal code As String) As String
        Return FixMelretixCode(code, "_")
    End Function
    ' XML Manipulation Routines...

    ''' <summary>
    ''' Imports as a child, as is, the contents of an XML document into an XML element
    ''' </summary>
    ''' <param name="xmlParent">parent element; child added to this</param>
    ''' <param name="xmlChildDoc">child being added to the parent</param>
    ''' <returns>The child element, if added to the parent element</returns>
    ''' <remarks>Returns Nothing if the element could not be added</remarks>
    ''' <seealso cref="http://msdn.microsoft.com/en-us/library/5w39ht0k(v=VS.71).aspx"></seealso>
    Public Function AddInXml(ByVal xmlParent As System.Xml.XmlElement, _
                              ByVal xmlChildDoc As System.Xml.XmlDocument) _
                            As System.Xml.XmlElement
        ' The child root is imported into the parent's document because a node owned by another
        ' XmlDocument cannot be appended directly; the deep copy leaves xmlChildDoc unchanged.
        Try

            ' Null arguments return Nothing without a trace; exceptions from the import are traced
            ' and also give Nothing.
            If xmlParent Is Nothing OrElse xmlChildDoc Is Nothing Then Return Nothing

            ' import the supplied child, so an enduring copy of it is created...
            Return CType(xmlParent.AppendChild(xmlParent.OwnerDocument.ImportNode(xmlChildDoc.DocumentElement, True)), System.Xml.XmlElement)

        Catch ex As Exception
            TraceException(ex)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Extract the CDATA contents of an element, added as the contents of an XML element,
    ''' removing CDATA delimiters along the way, should the content be enclosed by them.
    ''' </summary>
    ''' <param name="xmlElement">XML Element select to examine</param>
    ''' <returns>String result from the element, outside the CDATA delimiters, 
    ''' trimmed of leading and trailing spaces</returns>
    ''' <remarks>Returns String.Empty if the element has no non-space data of its own</remarks>
    Public Function GetCDataFromXmlElement(ByVal xmlElement As XmlElement) As String
        ' This should be useful in extracting SQL strings for execution in an independent 
        ' manner when run from client code -intended to reduce reliance on stored procedures
        ' in situations where we could end up (er, really - macro) coding but not have the access
        ' to add stored procedures to SQL Server that we need.
        Dim result As String = String.Empty

        If xmlElement IsNot Nothing Then

            ' Only the first child is checked; if anything precedes the CDATA section, InnerText
            ' is used, which includes the CDATA text alongside any other text.
            If (xmlElement.FirstChild IsNot Nothing AndAlso _
                xmlElement.FirstChild.NodeType = XmlNodeType.CDATA) Then

                result = CType(xmlElement.FirstChild, XmlCDataSection).Data

            Else

                ' Match should be found, but for safety ...
                result = xmlElement.InnerText

            End If

        End If

        ' Should only have string within CDATA section, but trim to be safe?
        If String.IsNullOrWhiteSpace(result) Then
            ' Whitespace-only results are returned untrimmed.
            Return result
        End If
        ' Else
        Return result.Trim

    End Function

    ''' <summary>
    ''' Cached after the first call. GetExecutingAssembly names this library's assembly, not the
    ''' caller's; the result is the name, a space, then the four-part version.
    ''' </summary>
    Public ReadOnly Property AssemblyVersion() As String
        Get
            Const nameAndVersion As String = "{0} {1}"
            Dim thisAssembly As Reflection.Assembly

            ' See if we've already done this... if not, we'll do it now!
            If Not String.IsNullOrWhiteSpace(_assemblyVersion) Then Return _assemblyVersion

            ' Get the Assembly...
            thisAssembly = System.Reflection.Assembly.GetExecutingAssembly
            _assemblyVersion = String.Format(CultureInfo.InvariantCulture, _
                                             nameAndVersion, _
                                             thisAssembly.GetName.Name, _
                                             thisAssembly.GetName.Version)

            Return _assemblyVersion

        End Get
    End Property

#Region "Bank account related functions..."

    Public Function IsSortCodeValid(ByVal sortCode As String) As Boolean

        If sortCode Is Nothing Then sortCode = String.Empty
        ' Accepts exactly the "12-34-56" or "123456" shapes; mixed forms like "12-3456", spaces
        ' and Nothing are rejected. Only the format is checked.
        Return Regex.IsMatch(sortCode, "^[0-9]{2}-[0-9]{2}-[0-9]{2}$|^[0-9]{2}[0-9]{2}[0-9]{2}$")

    End Function
    Public Function IsValidBankAccountNumber(ByVal number As String) As Boolean

        If number Is Nothing Then number = String.Empty
        ' Exactly eight digits; a seven-digit number is not padded and fails.
        Return Regex.IsMatch(number, "^[0-9]{8}$")

    End Function

#End Region

    ''' <summary>
    ''' Determines whether a given string value is a valid UK NI Number.
    ''' </summary>
    ''' <param name="number">string to evaluate</param>
    ''' <returns>true if string is acceptible as a NI Number; false otherwise</returns>
    ''' <remarks>This implementation is based on a commonly suggested regular expression.
    ''' Unfortunately, there are 
    ''' additional tests that have to be performed on the first 8 characters to ensure they 
    ''' correspond to the calculated 9th character. For the time being, however, the simpler
    ''' RegEx test will suffice (on the basis of not knowing about the formula needed for that
    ''' final character.</remarks>
    Public Function IsValidNINumber(ByVal number As String) As Boolean
        If number Is Nothing Then number = String.Empty
        ' Upper case only, with no spaces, so "AB 12 34 56 C" and lower-case letters fail. The
        ' first letter excludes D, F, I, Q, U and V, the second also excludes O, and the optional
        ' suffix is one of A, B, C, D, F or M.
        Return Regex.IsMatch(number, "^[A-CEGHJ-PR-TW-Z]{1}[A-CEGHJ-NPR-TW-Z]{1}[0-9]{6}[A-DFM]{0,1}$")
    End Function

    ''' <summary>
    ''' Provides a simple function to handle, in one place, the display of empty strings in a sensible fashion
    ''' </summary>
    ''' <param name="text">string to return (or blankText, if null or a white spaces string)</param>
    ''' <param name="blankText">text to return in place of a blank / spaces string</param>
    ''' <returns>string supplied - blank/empty string substituted with blankText parameter</returns>
    ''' <remarks>This probably belongs in a VB library module... but I'll add it here for now.</remarks>
    Public Function BlankAs(ByVal text As String, Optional ByVal blankText As String = "<None>") As String
        If String.IsNullOrWhiteSpace(text) Then
            Return blankText
        Else
            Return text
        End If
    End Function
    ''' <summary>
    '''  Single line procedure to copy a single (numeric-index) field between Data Items of whatever type
    ''' </summary>
    ''' <param name="fieldIndex">numeric index of field to copy</param>
    ''' <param name="sourceItem">Data Item to read data from</param>
    ''' <param name="destinationItem">Data Item to copy data into</param>
    ''' <remarks></remarks>
    Public Sub CopyDataItemField(ByVal fieldIndex As Integer, ByVal sourceItem As IPSFNetDataItem, ByVal destinationItem As IPSFNetDataItem)
        ' No null checks, so a Nothing source or destination throws NullReferenceException; the
        ' value is passed across without conversion.
        destinationItem.ISV(fieldIndex, sourceItem.Value(fieldIndex))
    End Sub
    ''' <summary>
    ''' Creates a SHA-256 hash of a supplied string, with each character within that string 
    ''' treated as a byte, encoded using UTF-8. This is an accesible method of encrypting 
    ''' short strings into a fixed isize value.
    ''' </summary>
    ''' <param name="text">text to be encrypted</param>
    ''' <returns>SHA-256 hash of the supplied string</returns>
    ''' <remarks>This SHA-256 key return value will be an all-lower case, 64 character string 
    ''' of hexadeciaml digits</remarks>
    Public Function CreateSHA256Hash(ByVal text As String) As String

        ' Nothing throws, but an empty string is hashed like any other, unlike the
        ' default-returning helpers.
        If (text Is Nothing) Then Throw New ArgumentNullException("text")

        Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()

            ' UTF-8 turns non-ASCII characters into several bytes each; the 32-byte digest is
            ' hex-formatted, its dashes removed and lower-cased to 64 characters.
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()

        End Using

    End Function

End Module
