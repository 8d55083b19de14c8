Imports System.Xml

''' <summary>
''' This object provides atomic methods to read parameter tables
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
<Transaction(TransactionOption.NotSupported)> _
<MELRETIXContext()> _
Public Class PSFBO_Params_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Params_Base

    ''' <summary>
    ''' Handle any appropriate clean up during finalisation of the object here
    ''' </summary>
    Protected Overrides Sub Cleanup()
    End Sub

    ''' <summary>
    ''' Each value is the PARAMKEY of a row in M_PARAMNUMS and is cast to Integer for queries, so
    ''' renumbering a member points it at a different row.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum MELRETIXNumericParams
        PK_DBVERSION = 0                    'Database version number
        PK_NEXTINTERNALID = 1               'Next Internal ID
        PK_LASTCOMMENT = 2
        PK_LASTUSER = 3
        PK_DBUSERCOUNT = 4
        PK_AUDITINPROGRESS = 5
        PK_DAYSTOOLDDOC = 6
        PK_DECIMALPLACES = 7
        PK_DATESONCOMMENTS = 8
        PK_WRITEOFFDATE = 9 'Write Off Date (Accounts)
        PK_MAXINPUTERRORS = 10
        PK_HOMEDECIMAL = 11
        PK_CURRENCYCONVERT = 12
        PK_COMMENTFORMAT = 13
        PK_MINPASSWORDLEN = 14
        PK_USENOMINALSECURITY = 15
        PK_RETURNSREF = 16
        PK_DISTRIBUTIONVER = 17
        PK_USEDOCUMENTSECURITY = 18
        PK_PERIODSBYCOMPANY = 19
        PK_DOCSECURITYBYCOMPANY = 20
        PK_IC_COMMITMENTS = 21
        PK_SHOWRULESWITHOUTCOMP = 22
        PK_INHIBITCHANGE = 23
        PK_LEDGERACCOUNTSECURITY = 24
        PK_ACC_DOC_CHANGE_BARRED = 25

        ' *** General/System parameters ***
        PK_RULE_VERSION = 498
        PK_DATABASE_ID = 499
        PK_NEXTSTOCKRECORDREF = 500
        PK_NOMINALUPDATE = 1000                 ' Date of last Nominal update / audit
        PK_NEXTPDETAILID = 2000                 ' Next Purchase/Nominal Detail ID
        PK_NEXTSDETAILID = 3000                 ' Next Sales Detail ID
        PK_RECURDOCGENDATE = 3001
        PK_NEXTSTOCKCOSTINGID = 4000            ' Next StockCostingID
        PK_NEXTSTOCKCOSTINGXREF = 5000          ' Next StockCostingXREF
        PK_NEXTBUDAMENDDOC = 5100
    End Enum

    ''' <summary>
    ''' Values are PARAMKEYs in M_PARAMSTRINGS. They overlap the numeric keys: 2000 is both
    ''' PK_SALES_NOMINAL and PK_NEXTPDETAILID. This only works because the two enums read separate
    ''' tables.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum MELRETIXStringParams
        PK_SALES_NOMINAL = 2000
        PK_SALES_LEDGER = 2001
        PK_SINV = 2002
        PK_DEF_NOMINAL = 2003
        PK_DEF_ACCT = 2004
        PK_SALES_TO_PO_STATUS = 2005
        PK_SALES_TO_PO_DOCTYPE = 2006
        PK_OUTPUT_TAXCODE_NOMINAL = 2007
        PK_TAX_NOMINAL = 2008
        PK_PINV = 2009
        PK_PURCH_NOMINAL = 2010
        PK_PURCH_LEDGER = 2011
        PK_DISCOUNT_METHOD = 2014
        PK_PRICELIST_INDEX = 2015
        PK_SALES_CN_DOCTYPE = 2018
        PK_PURCH_CN_DOCTYPE = 2019
        PK_PURCH_COMMITMENT_DOCTYPE = 2020
        PK_INT_DEFAULT_NOMINAL = 2021
        PK_INT_DEFAULT_ACCOUNT = 2022
        PK_INT_COMMITMENT_DOCTYPE = 2027
        PK_DEFAULT_BUDGET = 2030
        PK_ENFORCE_REQ_SUPPLIER = 2031
        PK_TAXCODE_KEYLIST = 2036
        PK_DEFAULT_TAXCODE = 2037
        PK_ACCRUAL_NOMINAL = 2038
        PK_PURCH_ACCRUAL_DOCTYPE = 2039
        PK_INTERCOMPANY_NOMINAL = 2040
        PK_ACC_ACCRUAL_DOCTYPE = 2041
        PK_DEFSTK_IMAGE_LOCATION = 2042
        PK_MAN_STOCK_ALLOC = 2043
    End Enum

    ''' <summary>
    ''' Retrieves a specified numeric parameter
    ''' </summary>
    ''' <param name="parameterKey">The key to return</param>
    ''' <param name="database">The database identifier, empty for the current one</param>
    ''' <returns>The numeric value, its default if not stored, or -1 on error</returns>
    ''' <example>paramValue = GetNumericParam(MELRETIXNumericParams.PK_DBVERSION, database)</example>
    Public Function GetNumericParam(ByVal parameterKey As MELRETIXNumericParams, ByVal database As String) As Integer Implements IPSFBO_Params_Base.GetNumericParam

        Dim paramValue As XmlElement
        ' Integer.MinValue marks a missing row. A stored value of Integer.MinValue would be
        ' treated as missing and replaced by the default.
        Dim result As Integer = Integer.MinValue

        ' The active database is resolved inside the Try, so a failure there returns -1 instead of
        ' throwing.
        Try

            'Sanity check
            If String.IsNullOrWhiteSpace(database) Then database = ContextUtilities.Session.ActiveDatabase

            'If we have the parameter cached for this database, then return it
            paramValue = GetCachedParameter(parameterKey, database)
            ' A cache hit is returned as stored, including cached defaults and -1. A default stays
            ' in force until a write sets or expires the entry.
            If Not paramValue Is Nothing Then Return CUtils.StrAsInt(paramValue.GetAttribute("s"))

            Using sqlHelper As MelretixSqlHelper = New MelretixSqlHelper(database)
                sqlHelper.AddStatement()
                sqlHelper.NoTableLocks = True
                ' At most one row is read. If a key has duplicate rows, no ordering decides which
                ' value wins.
                sqlHelper.SetLimit(1)
                sqlHelper.AddTable("[M_PARAMNUMS]")
                sqlHelper.AddField("[PARAMVALUE]")
                sqlHelper.AddStatementPredicate("[PARAMKEY]=" & sqlHelper.AddParameter(CInt(parameterKey)))
                ' Integer.MinValue is passed as the fallback so the check below can tell a missing
                ' row from a stored value.
                result = QueryDataItemInteger(sqlHelper, Integer.MinValue)
            End Using

            If result = Integer.MinValue Then
                ' Nothing stored in db; return default value.
                Select Case parameterKey
                    Case MELRETIXNumericParams.PK_AUDITINPROGRESS : result = 1
                    Case MELRETIXNumericParams.PK_DAYSTOOLDDOC : result = 90
                    Case MELRETIXNumericParams.PK_DECIMALPLACES : result = 2
                    Case MELRETIXNumericParams.PK_DATESONCOMMENTS : result = 0
                    Case MELRETIXNumericParams.PK_WRITEOFFDATE : result = 0
                    Case MELRETIXNumericParams.PK_MAXINPUTERRORS : result = 50
                    Case MELRETIXNumericParams.PK_HOMEDECIMAL : result = 2
                    Case MELRETIXNumericParams.PK_CURRENCYCONVERT : result = 0
                    Case MELRETIXNumericParams.PK_MINPASSWORDLEN : result = 1
                    Case MELRETIXNumericParams.PK_USENOMINALSECURITY : result = 0
                    Case MELRETIXNumericParams.PK_RECURDOCGENDATE : result = 0
                    Case MELRETIXNumericParams.PK_PERIODSBYCOMPANY : result = 0
                    Case MELRETIXNumericParams.PK_DOCSECURITYBYCOMPANY : result = 0
                    Case MELRETIXNumericParams.PK_IC_COMMITMENTS : result = 0
                    Case MELRETIXNumericParams.PK_SHOWRULESWITHOUTCOMP : result = 0
                    Case MELRETIXNumericParams.PK_INHIBITCHANGE : result = 0
                    Case MELRETIXNumericParams.PK_LEDGERACCOUNTSECURITY : result = 1
                    Case MELRETIXNumericParams.PK_ACC_DOC_CHANGE_BARRED : result = 0
                    ' Keys without a default, such as PK_NEXTINTERNALID, read as -1 when no row
                    ' exists. -1 is also the error result, so callers cannot tell the two apart.
                    Case Else
                        result = -1
                End Select
            End If

            'Cache the parameter
            SetCachedParameter(parameterKey, result, database)

        Catch ex As Exception
            ' On failure nothing is cached, so the next call queries the database again.
            CUtils.TraceException(ex)
            Return -1
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Retrieves a specified numeric parameter for the current database
    ''' </summary>
    ''' <param name="parameterKey">The key to return</param>
    ''' <returns>The numeric value, its default if not stored, or -1 on error</returns>
    ''' <example>paramValue = GetNumericParam(MELRETIXNumericParams.PK_DBVERSION)</example>
    Public Function GetNumericParam(ByVal parameterKey As MELRETIXNumericParams) As Integer Implements IPSFBO_Params_Base.GetNumericParam
        ' An empty database name is replaced by the session's active database in the overload
        ' called here.
        Return GetNumericParam(parameterKey, String.Empty)
    End Function

    ''' <summary>
    ''' Retrieves a specified string parameter
    ''' </summary>
    ''' <param name="parameterKey">The key to return</param>
    ''' <param name="database">The database identifier, empty for the current one</param>
    ''' <returns>The String value, or an empty String on error</returns>
    ''' <example>paramValue = GetStringParam(MELRETIXStringParams.PK_SALES_NOMINAL, database)</example>
    Public Function GetStringParam(ByVal parameterKey As MELRETIXStringParams, ByVal database As String) As String Implements IPSFBO_Params_Base.GetStringParam

        'Sanity check
        If String.IsNullOrWhiteSpace(database) Then database = ContextUtilities.Session.ActiveDatabase

        ' Unlike GetNumericParam, the database is resolved before the Try, so a failure there
        ' reaches the caller instead of returning an empty String.
        Try
            ' String parameters are never cached and have no defaults, so every call reads the
            ' table.
            Using sqlHelper As MelretixSqlHelper = New MelretixSqlHelper(database)
                sqlHelper.AddStatement()
                sqlHelper.NoTableLocks = True
                sqlHelper.SetLimit(1)
                sqlHelper.AddTable("[M_PARAMSTRINGS]")
                sqlHelper.AddField("[PARAMSTRING]")
                sqlHelper.AddStatementPredicate("[PARAMKEY]=" & sqlHelper.AddParameter(CInt(parameterKey)))
                Return QueryDataItemString(sqlHelper)
            End Using

        Catch ex As Exception
            CUtils.TraceException(ex)
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Retrieves a specified string parameter for the current database
    ''' </summary>
    ''' <param name="parameterKey">The key to return</param>
    ''' <returns>The String value, or an empty String on error</returns>
    ''' <example>paramValue = GetStringParam(MELRETIXStringParams.PK_SALES_NOMINAL)</example>
    Public Function GetStringParam(ByVal parameterKey As MELRETIXStringParams) As String Implements IPSFBO_Params_Base.GetStringParam
        ' An empty database name means the session's active database.
        Return GetStringParam(parameterKey, String.Empty)
    End Function


End Class
