''' <summary>
''' This object provides atomic methods to write parameter tables
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
<Transaction(TransactionOption.Required)> _
<MELRETIXContext()> _
Public Class PSFBO_Params
Inherits PSFBO_Params_Base
Implements IPSFBO_Params

#Region " Write access to Params "

    ''' <summary>
    ''' Increments a Numeric Parameter
    ''' </summary>
    ''' <param name="parameterKey">The parameter key</param>
    ''' <param name="incrementAmount">The amount to increment by</param>
    ''' <param name="database">The target database</param>
    <AutoComplete()> _
    Public Sub IncrementNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal incrementAmount As Integer, ByVal database As String) Implements IPSFBO_Params.IncrementNumericParam

        ' Stays True unless an exception is caught, and it alone decides what CompleteTransaction
        ' is told.
        Dim success As Boolean = True
        Dim rowCount As Integer

        'Sanity check
        If String.IsNullOrWhiteSpace(database) Then database = ContextUtilities.Session.ActiveDatabase

        Try
            Using sqlHelper As MelretixSqlHelper = New MelretixSqlHelper(database)
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sqlHelper.AddTable("[M_PARAMNUMS]")
                ' The addition runs inside the UPDATE, so two concurrent increments both apply
                ' instead of one overwriting the other. A negative amount decrements.
                sqlHelper.AddValue("[PARAMVALUE]", "[PARAMVALUE]+" & sqlHelper.AddParameter(incrementAmount))
                ' Rows with LOCKING of 2 or more are left unchanged. When no row matches, nothing
                ' is inserted, so the increment is dropped and reads keep returning the default or
                ' -1.
                sqlHelper.AddStatementPredicate(String.Format("[PARAMKEY]={0} AND [LOCKING]<{1}", sqlHelper.AddParameter(CInt(parameterKey)), sqlHelper.AddParameter(2)))
                rowCount = ExecQuery(sqlHelper)
            End Using

        Catch ex As Exception
            CUtils.TraceException(ex)
            success = False

        Finally

            'Remove defaults from the cache and force a re-cache on the next request
            ExpireCachedParameter(parameterKey, database)
            ' Reached on success and failure alike, after the cache entry is expired, so the next
            ' read goes back to the database.
            CompleteTransaction(success)

        End Try

        Return

    End Sub

    ''' <summary>
    ''' Increments a Numeric Parameter by 1 in the current database
    ''' </summary>
    ''' <param name="parameterKey">The parameter key</param>
    <AutoComplete()> _
    Public Sub IncrementNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams) Implements IPSFBO_Params.IncrementNumericParam
        ' Uses an increment of 1 in the session's active database.
        IncrementNumericParam(parameterKey, 1, String.Empty)
    End Sub

    ''' <summary>
    ''' Increments a Numeric Parameter in the current database
    ''' </summary>
    ''' <param name="parameterKey">The parameter key</param>
    ''' <param name="incrementAmount">The amount to increment by</param>
    <AutoComplete()> _
    Public Sub IncrementNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal incrementAmount As Integer) Implements IPSFBO_Params.IncrementNumericParam
        IncrementNumericParam(parameterKey, incrementAmount, String.Empty)
    End Sub

    ''' <summary>
    ''' Sets a numeric parameter
    ''' </summary>
    ''' <param name="parameterKey">The parameter key</param>
    ''' <param name="value">The numeric value to set</param>
    ''' <param name="database">The target database</param>
    ''' <example>SetNumericParam(PK_DBVERSION,???)</example>
    <AutoComplete()> _
    Public Sub SetNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal value As Integer, ByVal database As String) Implements IPSFBO_Params.SetNumericParam

        Dim success As Boolean = True
        Dim rowCount As Integer

        'Sanity check
        If String.IsNullOrWhiteSpace(database) Then database = ContextUtilities.Session.ActiveDatabase

        Try
            Using sqlHelper As MelretixSqlHelper = New MelretixSqlHelper(database)

                'Attempt to update the record first
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sqlHelper.AddTable("[M_PARAMNUMS]")
                sqlHelper.AddValue("[PARAMVALUE]", sqlHelper.AddParameter(value))
                ' Zero rows covers both a missing key and a row with LOCKING of 2 or more. Both
                ' cases fall through to the insert.
                sqlHelper.AddStatementPredicate(String.Format("[PARAMKEY]={0} AND [LOCKING]<{1}", sqlHelper.AddParameter(CInt(parameterKey)), sqlHelper.AddParameter(2)))
                rowCount = ExecQuery(sqlHelper)

                If rowCount = 0 Then
                    'No rows updated so attempt to insert a new record
                    sqlHelper.Reset()
                    ' The helper is reset first so the insert is built without the update's fields
                    ' and parameters.
                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    sqlHelper.AddTable("[M_PARAMNUMS]")
                    sqlHelper.AddValue("[PARAMKEY]", sqlHelper.AddParameter(CInt(parameterKey)))
                    sqlHelper.AddValue("[PARAMVALUE]", sqlHelper.AddParameter(value))
                    ' New rows start with LOCKING 0, below the limit of 2, so later sets and
                    ' increments can change them.
                    sqlHelper.AddValue("[LOCKING]", sqlHelper.AddParameter(0))
                    rowCount = ExecQuery(sqlHelper)
                End If
            End Using

            'Update succeeded so update the cache with any new value
            SetCachedParameter(parameterKey, value, database)

        Catch ex As Exception
            ' The cache is set only after the statements succeed. On failure the entry is expired
            ' instead, so a value that may not have been written is never served.
            CUtils.TraceException(ex)
            success = False

            'Remove defaults from the cache and force a re-cache on the next request
            ExpireCachedParameter(parameterKey, database)

        Finally

            ' success is False only when an exception was caught.
            CompleteTransaction(success)

        End Try

        Return

    End Sub

    ''' <summary>
    ''' Sets a numeric parameter in the current database
    ''' </summary>
    ''' <param name="parameterKey">The parameter key</param>
    ''' <param name="value">The numeric value to set</param>
    ''' <example>SetNumericParam(PK_DBVERSION,???)</example>
    <AutoComplete()> _
    Public Sub SetNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal value As Integer) Implements IPSFBO_Params.SetNumericParam
        SetNumericParam(parameterKey, value, String.Empty)
    End Sub

    ''' <summary>
    ''' Sets a string parameter
    ''' </summary>
    ''' <param name="parameterKey">The parameter key</param>
    ''' <param name="value">The string value to set</param>
    ''' <param name="database">The target database</param>
    ''' <example>SetStringParam(PK_SALES_NOMINAL,???)</example>
    <AutoComplete()> _
    Public Sub SetStringParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXStringParams, ByVal value As String, ByVal database As String) Implements IPSFBO_Params.SetStringParam

        Dim success As Boolean = True
        Dim rowCount As Integer

        'Sanity check
        If String.IsNullOrWhiteSpace(database) Then database = ContextUtilities.Session.ActiveDatabase

        ' There is no cache step here because string reads are never cached.
        Try
            Using sqlHelper As MelretixSqlHelper = New MelretixSqlHelper(database)
                'Attempt to update the record first
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sqlHelper.AddTable("[M_PARAMSTRINGS]")
                sqlHelper.AddValue("[PARAMSTRING]", sqlHelper.AddParameter(value))
                ' Unlike numeric parameters, string rows are updated regardless of LOCKING.
                sqlHelper.AddStatementPredicate("[PARAMKEY]=" & sqlHelper.AddParameter(CInt(parameterKey)))
                rowCount = ExecQuery(sqlHelper)

                ' Zero rows means the key has no row yet.
                If rowCount = 0 Then
                    'No rows updated so attempt to insert a new record
                    sqlHelper.Reset()
                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    sqlHelper.AddTable("[M_PARAMSTRINGS]")
                    sqlHelper.AddValue("[PARAMKEY]", sqlHelper.AddParameter(CInt(parameterKey)))
                    sqlHelper.AddValue("[PARAMSTRING]", sqlHelper.AddParameter(value))
                    ' A new row's TITLE comes from the key, so key 2000 gives "Param 2000".
                    ' Invariant culture keeps the digits the same in every locale.
                    sqlHelper.AddValue("[TITLE]", sqlHelper.AddParameter("Param " & CInt(parameterKey).ToString(Globalization.CultureInfo.InvariantCulture)))
                    rowCount = ExecQuery(sqlHelper)
                End If
            End Using

        Catch ex As Exception
            CUtils.TraceException(ex)
            success = False

        Finally

            CompleteTransaction(success)

        End Try

        Return

    End Sub

    ''' <summary>
    ''' Sets a string parameter in the current database
    ''' </summary>
    ''' <param name="parameterKey">The parameter key</param>
    ''' <param name="value">The string value to set</param>
    ''' <example>SetStringParam(PK_SALES_NOMINAL,???)</example>
    <AutoComplete()> _
    Public Sub SetStringParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXStringParams, ByVal value As String) Implements IPSFBO_Params.SetStringParam
        ' An empty database name means the session's active database.
        SetStringParam(parameterKey, value, String.Empty)
    End Sub

#End Region

End Class
