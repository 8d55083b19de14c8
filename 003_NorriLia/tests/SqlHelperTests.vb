''' <summary>
''' The SQL that MelretixSqlHelper builds, which every job sends (parameters left as markers, as
''' MELRETIXNetDal asks for them).
''' </summary>
Public Class SqlHelperTests

    <Fact>
    Public Sub SelectHasLimitDatabaseTableHintAndParameters()
        Using sql As New MelretixSqlHelper("SALES")
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_ACCOUNT]")
            sql.AddField("[TITLE]")
            ' Each AddParameter call returns its marker, numbered in call order, so the LEDGER
            ' value becomes @P1 and 12 becomes @P2.
            sql.AddStatementPredicate("[LEDGER]=" & sql.AddParameter("SL") & " AND [ACCOUNT]=" & sql.AddParameter(12))
            sql.NoParameters = True
            ' The expected text shows the table prefixed with the database and followed by its own
            ' name as an alias, with a READCOMMITTED hint on the select.
            Assert.Equal("SELECT TOP 1 [TITLE] FROM SALES..[M_ACCOUNT] [M_ACCOUNT] WITH (READCOMMITTED) WHERE [LEDGER]=@P1 AND [ACCOUNT]=@P2", sql.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub InsertSelectsTheNewIdentity()
        Using sql As New MelretixSqlHelper("SALES")
            sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
            sql.AddTable("[M_ACCOUNT]")
            sql.AddValue("[LEDGER]", sql.AddParameter("SL"))
            sql.AddValue("[VALUE]", sql.AddParameter(12.5D))
            sql.SelectIdentity()
            sql.NoParameters = True
            Assert.True(sql.IsIdentitySelected)
            ' Inserts take a ROWLOCK hint, and SelectIdentity appends a SCOPE_IDENTITY query after
            ' the VALUES list.
            Assert.Equal("INSERT INTO SALES..[M_ACCOUNT] WITH (ROWLOCK) ([LEDGER],[VALUE]) VALUES(@P1,@P2); SELECT SCOPE_IDENTITY()", sql.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTakesExpressionsAndParameters()
        Using sql As New MelretixSqlHelper("SALES")
            sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
            sql.AddTable("[M_LEDGER]")
            ' Text passed straight to AddValue, not through AddParameter, is expected verbatim in
            ' the SET clause.
            sql.AddValue("[CHANGEREF]", "[CHANGEREF]+1")
            sql.AddValue("[TITLE]", sql.AddParameter("Sales"))
            sql.AddStatementPredicate("[LEDGER]=" & sql.AddParameter("SL"))
            sql.NoParameters = True
            ' TITLE's parameter was added before the predicate's, so it is @P1 and LEDGER's is
            ' @P2.
            Assert.Equal("UPDATE SALES..[M_LEDGER] WITH (ROWLOCK) SET [CHANGEREF]=[CHANGEREF]+1,[TITLE]=@P1 WHERE [LEDGER]=@P2", sql.ToString())
        End Using
    End Sub

End Class

''' <summary>
''' The conversions the jobs read database values with.
''' </summary>
Public Class CUtilsTests

    <Fact>
    Public Sub DatabaseNullsTakeTheDefaultAndTextIsConverted()
        Assert.Equal(-1, CUtils.VarAsInt(DBNull.Value, -1))
        Assert.Equal(12, CUtils.VarAsInt("12"))
        Assert.Equal(String.Empty, CUtils.VarAsStr(DBNull.Value))
        Assert.Equal(1.5D, CUtils.VarAsDecimal("1.5", 0D))
        Assert.True(CUtils.StrAsBoolean("Y"))
        ' EndsWith checks only that the apostrophe is doubled inside the quotes, leaving any
        ' prefix unchecked.
        Assert.EndsWith("'O''Neil'", CUtils.QuoteForSQL("O'Neil"))
    End Sub

End Class
