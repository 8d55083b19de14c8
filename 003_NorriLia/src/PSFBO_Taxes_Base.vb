' Supplies VAT codes, rates, names and the default code. With no application mode in the session,
' every answer comes from built-in values for codes E, S and Z. Otherwise the data is read from
' D_KEYLISTKEY: folder 0, rows with no company or the active company, in the key list named by the
' M_PARAMSTRINGS row with key 2036, or VATRATES when that row is missing. DefaultCode reads its
' value through PSFBO_Params_Base. Each method votes to commit through CompleteTransaction, either
' in a Finally or just before an early exit outside the Try.
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports PSFDataAccess.SqlBuilders

<ComVisible(False)>
<Transaction(TransactionOption.NotSupported)>
<MELRETIXContext>
Public Class PSFBO_Taxes_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Taxes_Base

    ' ---------------------------------------------------------------------------------------
    ' IMPORTANT
    ' THIS NEEDS TO BE UPDATED IF TAXES CHANGE, OR WHEN DATABASE CODE IS ADDED!
    ' ---------------------------------------------------------------------------------------
    Const CurrentStandardVAT As Decimal = 15


#Region "Cleanup"

    Protected Overrides Sub Cleanup()
    End Sub

#End Region

    <AutoComplete()> _
    Public Function Codes() As System.Data.DataSet Implements IPSFBO_Taxes_Base.Codes

        Try
            ' One object array is refilled for each row. Rows.Add builds a new row from the
            ' array's current values, so refilling it does not change rows already added.
            Dim vatnew(2) As Object

            ' The built-in table has the same shape as the query result: table TAXCODES with CODE,
            ' TITLE and RATE columns, using the invariant culture.
            If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_NONE Then

                Codes = New System.Data.DataSet()
                Codes.Locale = Globalization.CultureInfo.InvariantCulture

                Dim vatdt As New DataTable("TAXCODES")

                vatdt.Locale = Globalization.CultureInfo.InvariantCulture

                vatdt.Columns.Add("CODE", GetType(String))
                vatdt.Columns.Add("TITLE", GetType(String))
                vatdt.Columns.Add("RATE", GetType(Decimal))

                Codes.Tables.Add(vatdt)

                vatnew(0) = "E"
                vatnew(1) = "Exempt"
                vatnew(2) = 0D
                vatdt.Rows.Add(vatnew)

                vatnew(0) = "S"
                vatnew(1) = "Standard"
                ' This literal standard rate is separate from CurrentStandardVAT, which Rate uses,
                ' so the two must be kept equal.
                vatnew(2) = 15D
                vatdt.Rows.Add(vatnew)

                vatnew(0) = "Z"
                vatnew(1) = "Zero rated"
                vatnew(2) = 0D
                vatdt.Rows.Add(vatnew)

                ' Exit Function returns the DataSet already assigned to Codes, and the Finally
                ' still casts the vote.
                Exit Function

            End If

            Using sql As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.AddTable("[D_KEYLISTKEY]")
                ' KEYLISTKEY and KEYLISTVALUE are aliased to CODE and RATE so the columns match
                ' the built-in table.
                sql.AddField("[KEYLISTKEY] [CODE],[TITLE],[KEYLISTVALUE] [RATE]")
                ' Closing brackets in the database name are doubled so the name stays inside its [
                ' ] delimiters; it is formatted in directly, while the other values go through
                ' AddParameter. ISNULL falls back to the VATRATES key list when no row with key
                ' 2036 exists.
                sql.AddStatementPredicate(String.Format("[FOLDER]={0} AND ([COMPANY_ID] IS NULL OR [COMPANY_ID]={1}) AND " & _
                                                        "[KEYLIST]=ISNULL((SELECT [PARAMSTRING] FROM [{2}]..[M_PARAMSTRINGS] WITH (NOLOCK) " & _
                                                        "WHERE [PARAMKEY]={3}),{4})", _
                                                        sql.AddParameter(0), sql.AddParameter(ContextUtilities.Session.ActiveCompanyId), _
                                                        Replace(ContextUtilities.Session.ActiveDatabase, "]", "]]"), sql.AddParameter(2036), sql.AddParameter("VATRATES")))
                Return QueryDataSet(sql, "TAXCODES")
            End Using
        Finally
            CompleteTransaction(True)
        End Try

    End Function

    <AutoComplete()> _
    Public Function Rate(ByVal taxCode As String) As Decimal Implements IPSFBO_Taxes_Base.Rate

        ' A blank code is treated as standard. For example, Rate("") becomes Rate("S") and gives
        ' 15 when there is no application mode.
        If String.IsNullOrWhiteSpace(taxCode) Then taxCode = "S"

        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_NONE Then
            If taxCode = "S" Then
                Rate = CurrentStandardVAT
            Else
                Rate = 0
            End If
            ' This branch is outside the Try, so it casts its own vote before exiting.
            CompleteTransaction(True)
            Exit Function
        End If

        ' Return the vat % of the given vat code.

        Try
            Using sql As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.AddTable("[D_KEYLISTKEY]")
                sql.AddField("[KEYLISTVALUE]")
                sql.AddStatementPredicate(String.Format("[FOLDER]=0 AND [KEYLISTKEY]={0} AND ([COMPANY_ID] IS NULL OR [COMPANY_ID]={1}) AND " & _
                                                        "[KEYLIST]=ISNULL((SELECT [PARAMSTRING] FROM [{2}]..[M_PARAMSTRINGS] WITH (NOLOCK) " & _
                                                        "WHERE [PARAMKEY]={3}),'VATRATES')",
                                                        sql.AddParameter(taxCode), sql.AddParameter(ContextUtilities.Session.ActiveCompanyId), _
                                                        Replace(ContextUtilities.Session.ActiveDatabase, "]", "]]"), sql.AddParameter(2036)))
                ' 0D is passed as the fallback value for the lookup.
                Return QueryDataItemDecimal(sql, 0D)
            End Using
        Finally
            CompleteTransaction(True)
        End Try

    End Function

    <AutoComplete()> _
    Public Function Name(ByVal taxCode As String) As String Implements IPSFBO_Taxes_Base.Name

        Dim xName As String

        ' Any code other than Z or E, including a blank or unknown one, is named Standard here.
        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_NONE Then
            If taxCode = "Z" Then
                xName = "Zero rated"
            ElseIf taxCode = "E" Then
                xName = "Exempt"
            Else
                xName = "Standard"
            End If
            CompleteTransaction(True)
            Return xName
        End If

        ' Return the vat name of the given vat code.

        Try
            Using sql As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.AddTable("[D_KEYLISTKEY]")
                sql.AddField("[TITLE]")
                sql.AddStatementPredicate(String.Format("[FOLDER]={0} AND [KEYLISTKEY]={1} AND ([COMPANY_ID] IS NULL OR [COMPANY_ID]={2}) AND " & _
                                                        "[KEYLIST]=ISNULL((SELECT [PARAMSTRING] FROM [{3}]..[M_PARAMSTRINGS] WITH (NOLOCK) " & _
                                                        "WHERE [PARAMKEY]={4}),{5})", _
                                                        sql.AddParameter(0), sql.AddParameter(taxCode), sql.AddParameter(ContextUtilities.Session.ActiveCompanyId), _
                                                        Replace(ContextUtilities.Session.ActiveDatabase, "]", "]]"), sql.AddParameter(2036), sql.AddParameter("VATRATES")))
                xName = QueryDataItemString(sql)
            End Using

            If String.IsNullOrWhiteSpace(xName) Then
                'several legacy companies have no taxrates table, so just to be safe.
                Return "Standard"
            Else
                Return xName
            End If
        Finally
            CompleteTransaction(True)
        End Try

    End Function

    <AutoComplete()> _
    Public Function DefaultCode() As String Implements IPSFBO_Taxes_Base.DefaultCode

        ' With no application mode the default is S, without reading parameters. As in Rate, the
        ' vote is cast before returning because this code is outside the Try.
        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_NONE Then
            CompleteTransaction(True)
            Return "S"
        End If

        Try
            ' The Using block disposes the params object once the string parameter has been read.
            Using params As IPSFBO_Params_Base = New PSFBO_Params_Base

                DefaultCode = params.GetStringParam(PSFBO_Params_Base.MELRETIXStringParams.PK_DEFAULT_TAXCODE)

                If String.IsNullOrWhiteSpace(DefaultCode) Then
                    'several legacy companies have no taxrates table, so just to be safe.
                    DefaultCode = "S"
                End If

                Return DefaultCode

            End Using
        Finally
            CompleteTransaction(True)
        End Try

    End Function

End Class
