Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' System functions over the PSFSYSTEM database of a server: users and their passwords, groups
''' and their access to databases and companies, settings, sequences, the registered databases,
''' and the names of the tables that depend on the application mode.
''' </summary>
''' <remarks>
''' The server is always passed in (e.g. "127.0.0.1,14330"); nothing here names one.
''' </remarks>
<Runtime.InteropServices.ComVisible(False)>
Public Module MELRETIXNetSystem

    ''' <summary>
    ''' Every system query and update connects to this catalog. CompanyList also puts it in front of
    ''' "..[M_ACCESS]" so that a query on a company database can reach the access table.
    ''' </summary>
    Private Const SystemDatabase As String = "PSFSYSTEM"
    ''' <summary>
    ''' SetUserPwd throws a MelretixSecurityException before doing any database work unless its
    ''' caller passes exactly this value.
    ''' </summary>
    Private Const SystemMagicNumber As Integer = &H546261
    ''' <summary>
    ''' Each group comparison with this name uses OrdinalIgnoreCase, so "psfadmin" also counts. A
    ''' match returns full results without querying M_ACCESS.
    ''' </summary>
    Private Const AdminGroup As String = "PSFADMIN"

    ''' <summary>
    ''' The application mode: accounts, distribution (sales), purchasing, and the others.
    ''' </summary>
    Public Enum AppModes
        ''' <summary>
        ''' Only DIST and PURCH change the table prefixes in TableName. Every other mode, including
        ''' NONE and UNK, falls through to the accounts prefixes M/D. The members after PURCH take
        ''' the implicit values 3 onward.
        ''' </summary>
        APPMODE_ACC = 0
        APPMODE_DIST = 1
        APPMODE_PURCH = 2
        APPMODE_FIN
        APPMODE_FA
        APPMODE_HR
        APPMODE_DAUI
        APPMODE_SALES
        APPMODE_NONE
        APPMODE_UNK
    End Enum

    ''' <summary>
    ''' TableName's Case Else returns "[HD_DA_VALUES]". So TBL_DA_VALUES_HOLD, and any integer cast
    ''' to this enum outside the listed members, ends up there.
    ''' </summary>
    Public Enum TableNames
        TBL_DOCS
        TBL_DOCS_HOLD
        TBL_DTLS
        TBL_DTLS_HOLD
        TBL_DTLREF
        TBL_DTYP
        TBL_DTRNG
        TBL_LOCN
        TBL_CONT
        TBL_STKTYPE
        TBL_STKITEM
        TBL_DA_VALUES
        TBL_DA_VALUES_HOLD
    End Enum

    ''' <summary>
    ''' A group's access to a database and company. FULL includes UPDATE.
    ''' </summary>
    <Flags()>
    Public Enum PSFALLOWED_ACCESS
        ''' <summary>
        ''' FULL (6) sets the UPDATE bit (2) plus one more, so FULL And UPDATE = UPDATE. NOACCESS is
        ''' bit 1 on its own. DatabaseList and CompanyList keep rows whose ACCESS is greater than 1,
        ''' so UPDATE and FULL pass, while NOTSET and NOACCESS do not.
        ''' </summary>
        PSFAA_NOTSET = 0
        PSFAA_NOACCESS = 1
        PSFAA_UPDATE = 2
        PSFAA_FULL = 6
    End Enum

    Public Enum PSFCOMPANY_CHECK
        PSFCO_VALID
        PSFCO_NOTVALID
    End Enum

    ''' <summary>
    ''' Selects the rule that the PatternCheckCode overload of IsCodeValidPattern applies.
    ''' </summary>
    Public Enum PatternCheckCode
        LocationCode
        ContactCode
        Currencies
    End Enum

    ''' <summary>
    ''' The name, in brackets, of a table whose name depends on the application mode: the
    ''' accounts tables (M_/D_), sales (MS_/DS_) and purchasing (MP_/DP_); held documents are
    ''' kept in HM_/HD_.
    ''' </summary>
    Public Function TableName(ByVal mode As AppModes, ByVal table As TableNames) As String
        ' The accounts prefixes are the default. Example: APPMODE_DIST with TBL_DTLS gives
        ' "[DS_DETAILS]", and APPMODE_ACC with TBL_DOCS gives "[M_DOCUMENT]".
        Dim master = "M"
        Dim detail = "D"
        Select Case mode
            Case AppModes.APPMODE_DIST
                master = "MS"
                detail = "DS"
            Case AppModes.APPMODE_PURCH
                master = "MP"
                detail = "DP"
        End Select
        ' DTRNG, CONT, STKITEM and DA_VALUES take the detail prefix even though they are not
        ' detail tables. For example, APPMODE_PURCH with TBL_CONT gives "[DP_CONTACT]". The hold
        ' tables ignore the mode.
        Select Case table
            Case TableNames.TBL_DOCS : Return String.Format("[{0}_DOCUMENT]", master)
            Case TableNames.TBL_DOCS_HOLD : Return "[HM_DOCUMENT]"
            Case TableNames.TBL_DTLS : Return String.Format("[{0}_DETAILS]", detail)
            Case TableNames.TBL_DTLS_HOLD : Return "[HD_DETAILS]"
            Case TableNames.TBL_DTLREF : Return String.Format("[{0}_DETAILREF]", detail)
            Case TableNames.TBL_DTYP : Return String.Format("[{0}_DOCTYPE]", master)
            Case TableNames.TBL_DTRNG : Return String.Format("[{0}_DOCTYPERANGE]", detail)
            Case TableNames.TBL_LOCN : Return String.Format("[{0}_LOCATION]", master)
            Case TableNames.TBL_CONT : Return String.Format("[{0}_CONTACT]", detail)
            Case TableNames.TBL_STKTYPE : Return String.Format("[{0}_STOCKTYPE]", master)
            Case TableNames.TBL_STKITEM : Return String.Format("[{0}_STOCKITEM]", detail)
            Case TableNames.TBL_DA_VALUES : Return String.Format("[{0}_DA_VALUES]", detail)
            ' Reached by TBL_DA_VALUES_HOLD and by any value not listed above.
            Case Else : Return "[HD_DA_VALUES]"
        End Select
    End Function

    ''' <summary>
    ''' True for a code of 1 to <paramref name="maxLength"/> letters, digits, '_', '-' or '.'
    ''' starting with a letter or digit.
    ''' </summary>
    Public Function IsCodeValidPattern(ByVal code As String, ByVal maxLength As Integer) As Boolean
        ' The checks short-circuit in order: null or empty, then length, then the regex. With
        ' maxLength 12, "A-1.b" passes, "-A1" fails on its first character, and "AB C" fails on
        ' the space. A maxLength of 0 or less rejects every code.
        Return Not String.IsNullOrEmpty(code) AndAlso code.Length <= maxLength AndAlso Regex.IsMatch(code, "^[A-Za-z0-9][A-Za-z0-9_.\-]*$")
    End Function

    ''' <summary>
    ''' Location and contact codes follow the 12-character code rule or are left blank (the
    ''' business objects then generate them); currency codes are three letters.
    ''' </summary>
    Public Function IsCodeValidPattern(ByVal code As String, ByVal pattern As PatternCheckCode) As Boolean
        ' A currency code must be exactly three letters of either case, so "usd" passes and null
        ' or empty fails. No length parameter applies here.
        If pattern = PatternCheckCode.Currencies Then Return code IsNot Nothing AndAlso Regex.IsMatch(code, "^[A-Za-z]{3}$")
        ' A blank location or contact code counts as valid. Anything else must meet the
        ' 12-character rule of the other overload.
        Return String.IsNullOrEmpty(code) OrElse IsCodeValidPattern(code, 12)
    End Function

#Region "Connections"

    ''' <summary>
    ''' The connection string of the system database on <paramref name="server"/>.
    ''' </summary>
    Public Function ___ConnectionString(ByVal server As String) As String
        ' The builder escapes the server text, such as a host with a comma and a port. The catalog
        ' is always the system database, even for the company-database queries in CompanyList and
        ' CheckCompany, which go through SystemDataset and SystemQuery.
        Dim builder As New SqlConnectionStringBuilder With {
            .DataSource = server,
            .InitialCatalog = SystemDatabase,
            .IntegratedSecurity = False,
            .UserID = "MELRETIX",
            .Password = String.Empty,
            .ApplicationName = "NorriLia"}
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' Only forwards to ___ConnectionString, so both names give the same string.
    ''' </summary>
    Public Function __ConnectionString(ByVal dataSource As String) As String
        Return ___ConnectionString(dataSource)
    End Function

    ''' <summary>
    ''' True when the system database on the server answers within the timeout.
    ''' </summary>
    Public Function ServerExists(ByVal server As String, Optional ByVal timeoutSeconds As Integer = 3) As Boolean
        ' Copies the system connection string and overrides only ConnectTimeout. A server that
        ' does not answer then fails after timeoutSeconds (3 by default) instead of the provider's
        ' default wait.
        Dim builder As New SqlConnectionStringBuilder(___ConnectionString(server)) With {.ConnectTimeout = timeoutSeconds}
        Try
            ' Opening and disposing the connection is the whole test. Any exception counts as
            ' "does not exist", including a refused login or a missing system database; it is
            ' traced and not rethrown.
            Using connection As New SqlConnection(builder.ConnectionString)
                connection.Open()
            End Using
            Return True
        Catch ex As Exception
            CUtils.TraceException(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tells the server which session and user the connection works for (SET CONTEXT_INFO).
    ''' </summary>
    Public Sub InjectContextInfo(ByVal connection As IMelretixDbConnection, ByVal sessionId As Guid, ByVal userId As String)
        ' The bytes are the 16 bytes of the session GUID followed by the user id in UTF-16, two
        ' bytes per character. A null user id leaves only the GUID.
        Dim info = New List(Of Byte)(sessionId.ToByteArray())
        info.AddRange(Text.Encoding.Unicode.GetBytes(If(userId, String.Empty)))
        Using command As New SqlCommand("SET CONTEXT_INFO @P1", connection.InternalConnection)
            ' Take(128) keeps the value within the 128 bytes CONTEXT_INFO holds. Since 16 + 56 × 2
            ' = 128, a user id longer than 56 characters is cut off. SqlCommand needs the
            ' underlying connection to be open already.
            command.Parameters.Add("@P1", SqlDbType.VarBinary, 128).Value = info.Take(128).ToArray()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Each call creates its own DAL on the system connection string and disposes it before
    ''' returning. No connection is kept between calls.
    ''' </summary>
    Private Function SystemQuery(ByVal server As String, ByVal sql As MelretixSqlHelper) As Object
        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(___ConnectionString(server))
            Return dal.ExecScalarQuery(sql, True)
        End Using
    End Function

    ''' <summary>
    ''' Callers treat the returned number as the count of rows changed: SetSettings and
    ''' GetSequenceNumber branch on whether it is 0.
    ''' </summary>
    Private Function SystemUpdate(ByVal server As String, ByVal sql As MelretixSqlHelper) As Integer
        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(___ConnectionString(server))
            Return dal.ExecQuery(sql, True)
        End Using
    End Function

    ''' <summary>
    ''' The result table is named "LIST". Callers such as SystemCheck read it as Tables(0).
    ''' </summary>
    Private Function SystemDataset(ByVal server As String, ByVal sql As MelretixSqlHelper) As DataSet
        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(___ConnectionString(server))
            Return dal.GetDataset(sql, "LIST")
        End Using
    End Function

#End Region

#Region "Users and groups"

    ''' <summary>
    ''' The users (column USERID), in order of their ids when <paramref name="ordered"/> is not
    ''' set, else by name.
    ''' </summary>
    Public Function UserList(ByVal server As String, Optional ByVal ordered As Boolean = False) As DataSet
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.AddTable("[M_USER]")
            sql.AddField("[USERID]")
            ' With ordered set, rows sort by the USERID text. Otherwise they sort by the ID
            ' column.
            sql.AddOrder(If(ordered, "[USERID]", "[ID]"))
            Return SystemDataset(server, sql)
        End Using
    End Function

    Public Function UserExists(ByVal server As String, ByVal userId As String, ByVal windowsUser As Boolean) As Boolean
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_USER]")
            sql.AddField("1")
            ' The id goes through CUtils.StripDomain, as in every M_USER lookup here, so the same
            ' stripped id is matched whatever form was passed. The query selects the constant 1;
            ' when no row matches, VarAsInt falls back to 0 and the result is false.
            sql.AddStatementPredicate("[USERID]=" & sql.AddParameter(CUtils.StripDomain(userId)))
            ' For a user whose WINDOWSAUTH is not 1, this extra condition makes the answer false
            ' even though the user exists.
            If windowsUser Then sql.AddStatementPredicate("AND", "[WINDOWSAUTH]=1")
            Return CUtils.VarAsInt(SystemQuery(server, sql), 0) = 1
        End Using
    End Function

    Public Function UserIsWA(ByVal server As String, ByVal userId As String) As Boolean
        Return UserExists(server, userId, True)
    End Function

    ''' <summary>
    ''' The field text goes into the SQL as it stands rather than as a parameter, so callers pass a
    ''' bracketed column name such as "[USERGROUP]".
    ''' </summary>
    Private Function UserValue(ByVal server As String, ByVal userId As String, ByVal field As String) As Object
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_USER]")
            sql.AddField(field)
            sql.AddStatementPredicate("[USERID]=" & sql.AddParameter(CUtils.StripDomain(userId)))
            Return SystemQuery(server, sql)
        End Using
    End Function

    Public Function GetUsersGroup(ByVal server As String, ByVal userId As String) As String
        ' An unknown user yields no row. GroupOf treats the blank result as "not a user".
        Return CUtils.VarAsStr(UserValue(server, userId, "[USERGROUP]"))
    End Function

    ''' <summary>
    ''' 0 for an unknown user or a wrong password, -1 for a right but expired password, 1 for
    ''' a valid one.
    ''' </summary>
    Public Function ValidateUserPassword(ByVal server As String, ByVal userId As String, ByVal password As String) As Integer
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_USER]")
            ' The reader columns follow this order: index 0 is PASSWORD and index 1 is PWDEXPIRES.
            sql.AddField("[PASSWORD]", "[PWDEXPIRES]")
            sql.AddStatementPredicate("[USERID]=" & sql.AddParameter(CUtils.StripDomain(userId)))
            Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(___ConnectionString(server))
                Using reader As IDalDataReader = dal.GetReader(sql)
                    If Not reader.Read() Then Return 0
                    ' The stored value is compared with the SHA-256 hash of the supplied password,
                    ' with null hashed as an empty string. SetUserPwd uses the same hashing, so
                    ' the two must change together. An unknown user and a wrong password both
                    ' return 0.
                    If CUtils.VarAsStr(reader.GetValue(0)) <> CUtils.CreateSHA256Hash(If(password, String.Empty)) Then Return 0
                    Dim expires = reader.GetValue(1)
                    ' A null PWDEXPIRES never expires. The expiry is checked only after the
                    ' password matched, so a wrong password on an expired account still gives 0.
                    ' Because expireNow in SetUserPwd stores Date.Now, the next check gives -1.
                    If Not CUtils.VarIsNull(expires) AndAlso CDate(expires) <= Date.Now Then Return -1
                    Return 1
                End Using
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Stores a new password for the user. <paramref name="renewExpiry"/> starts a new validity
    ''' period (SYSTEM_DEFAULT/PASSWORD_DAYS days, none when not set); <paramref name="expireNow"/>
    ''' makes the user change it at the next sign-in. Only the system may call it.
    ''' </summary>
    Public Sub SetUserPwd(ByVal server As String, ByVal userId As String, ByVal password As String, ByVal renewExpiry As Boolean, ByVal expireNow As Boolean, ByVal magic As Integer)
        ' The check runs before any query, so a wrong value changes nothing. The message text
        ' comes from number 1024 through FormatMessage.
        If magic <> SystemMagicNumber Then Throw New MelretixSecurityException(MELRETIXErrors.FormatMessage(1024))
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
            sql.AddTable("[M_USER]")
            sql.AddValue("[PASSWORD]", sql.AddParameter(CUtils.CreateSHA256Hash(If(password, String.Empty))))
            ' Reads the system-wide setting (empty database, company and user). A missing or
            ' non-numeric value gives 0 days.
            Dim days = CUtils.StrAsInt(Settings(server, String.Empty, "SYSTEM_DEFAULT", "PASSWORD_DAYS", String.Empty, String.Empty), 0)
            ' expireNow takes precedence over renewExpiry. With neither set, PWDEXPIRES keeps its
            ' current value. Example: with PASSWORD_DAYS 90 and renewExpiry, it becomes now + 90
            ' days; with 0 days it becomes NULL, which ValidateUserPassword treats as never
            ' expiring.
            If expireNow Then
                sql.AddValue("[PWDEXPIRES]", sql.AddParameter(Date.Now, True))
            ElseIf renewExpiry Then
                sql.AddValue("[PWDEXPIRES]", If(days > 0, sql.AddParameter(Date.Now.AddDays(days), True), "NULL"))
            End If
            ' An unknown user updates no row and raises no error.
            sql.AddStatementPredicate("[USERID]=" & sql.AddParameter(CUtils.StripDomain(userId)))
            SystemUpdate(server, sql)
        End Using
    End Sub

    Public Sub ChangeUserTitle(ByVal server As String, ByVal userId As String, ByVal title As String)
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
            sql.AddTable("[M_USER]")
            sql.AddValue("[TITLE]", sql.AddParameterN(title))
            ' As in SetUserPwd, the affected-row count is ignored, so an unknown user changes
            ' nothing and raises no error.
            sql.AddStatementPredicate("[USERID]=" & sql.AddParameter(CUtils.StripDomain(userId)))
            SystemUpdate(server, sql)
        End Using
    End Sub

    ''' <summary>
    ''' The company the user last worked in on the database (the user's COMPANY setting), else
    ''' <paramref name="defaultCompany"/>.
    ''' </summary>
    Public Function GetUsersDefaultCompany(ByVal server As String, ByVal database As String, ByVal applicationName As String, ByVal userId As String, ByVal defaultCompany As String) As String
        ' The lookup is keyed by the database and the stripped user id, with an empty company. A
        ' whitespace-only stored value counts as not set and gives defaultCompany.
        Dim company = Settings(server, database, "GLOBAL", "COMPANY", String.Empty, CUtils.StripDomain(userId))
        Return If(String.IsNullOrWhiteSpace(company), defaultCompany, company)
    End Function

#End Region

#Region "Access"

    ''' <summary>
    ''' One M_ACCESS row is identified by all four of group, database, application and company. The
    ''' field text is inserted raw, like in UserValue.
    ''' </summary>
    Private Function AccessValue(ByVal server As String, ByVal database As String, ByVal applicationName As String, ByVal userGroup As String, ByVal company As String, ByVal field As String) As Object
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_ACCESS]")
            sql.AddField(field)
            sql.AddStatementPredicate(String.Format("[USERGROUP]={0} AND [DATABASE]={1} AND [APPLICATION]={2} AND [COMPANYCODE]={3}",
                                                    sql.AddParameter(userGroup), sql.AddParameter(database), sql.AddParameter(applicationName), sql.AddParameter(company)))
            Return SystemQuery(server, sql)
        End Using
    End Function

    ''' <summary>
    ''' The group's access to the company of the database: FULL for the administrators' group,
    ''' NOACCESS where no access is recorded.
    ''' </summary>
    Public Function GetAllowedAccess(ByVal server As String, ByVal database As String, ByVal applicationName As String, ByVal userGroup As String, ByVal company As String) As PSFALLOWED_ACCESS
        ' The administrators' group is answered before any query, so it needs no M_ACCESS rows.
        If String.Compare(userGroup, AdminGroup, StringComparison.OrdinalIgnoreCase) = 0 Then Return PSFALLOWED_ACCESS.PSFAA_FULL
        ' A missing row falls back to NOACCESS, and a stored NOTSET (0) is also turned into
        ' NOACCESS. Other stored numbers are cast unchanged, so 2 gives UPDATE and 6 gives FULL.
        Dim access = CUtils.VarAsInt(AccessValue(server, database, applicationName, userGroup, company, "[ACCESS]"), PSFALLOWED_ACCESS.PSFAA_NOACCESS)
        Return If(access = PSFALLOWED_ACCESS.PSFAA_NOTSET, PSFALLOWED_ACCESS.PSFAA_NOACCESS, CType(access, PSFALLOWED_ACCESS))
    End Function

    ''' <summary>
    ''' The group's access level (0 to 9) in the company of the database; 9 for the
    ''' administrators' group.
    ''' </summary>
    Public Function GetGroupAccessLevel(ByVal server As String, ByVal database As String, ByVal applicationName As String, ByVal userGroup As String, ByVal company As String) As Integer
        If String.Compare(userGroup, AdminGroup, StringComparison.OrdinalIgnoreCase) = 0 Then Return 9
        ' With no M_ACCESS row for the group, the level is 0.
        Return CUtils.VarAsInt(AccessValue(server, database, applicationName, userGroup, company, "[ACCESSLEVEL]"), 0)
    End Function

    ''' <summary>
    ''' The group of a user id, or the name itself when it names no user.
    ''' </summary>
    Private Function GroupOf(ByVal server As String, ByVal userOrGroup As String) As String
        ' This lets DatabaseList and CompanyList accept either a user id or a group name. If a
        ' user id and a group share a name, the user's group is used.
        Dim group = GetUsersGroup(server, userOrGroup)
        Return If(String.IsNullOrWhiteSpace(group), userOrGroup, group)
    End Function

    ''' <summary>
    ''' The databases (NAME, TITLE) that the group (or the group of the user) may use with the
    ''' application.
    ''' </summary>
    Public Function DatabaseList(ByVal server As String, ByVal applicationName As String, ByVal userGroup As String) As DataSet
        Dim group = GroupOf(server, userGroup)
        ' The administrators' group gets the unfiltered overload, with no EXISTS check against
        ' M_ACCESS.
        If String.Compare(group, AdminGroup, StringComparison.OrdinalIgnoreCase) = 0 Then Return DatabaseList(server, applicationName)
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            Dim main = sql.AddStatement()
            sql.AddTable("[M_DATABASE]", "[D]")
            sql.AddField("[D].[NAME]", "[D].[TITLE]")
            ' An EXISTS subselect instead of a join lists each database only once, even when the
            ' group has access rows for several companies in it.
            Dim subSelect = sql.AddExistsSubSelect("AND", "[M_ACCESS]", "[A]")
            ' The subselect is correlated on [A].[DATABASE]=[D].[NAME]. "ACCESS > NOACCESS" keeps
            ' UPDATE and FULL rows and drops NOTSET and NOACCESS.
            sql.AddPredicate(subSelect, "AND", String.Format("[A].[DATABASE]=[D].[NAME] AND [A].[USERGROUP]={0} AND [A].[APPLICATION]={1} AND [A].[ACCESS]>{2}",
                                                             sql.AddParameter(group), sql.AddParameter(applicationName), sql.AddParameter(CInt(PSFALLOWED_ACCESS.PSFAA_NOACCESS))))
            ' Passing main attaches the ORDER BY to the outer statement, not to the subselect
            ' added after it.
            sql.AddOrder(main, "[D].[NAME]")
            Return SystemDataset(server, sql)
        End Using
    End Function

    ''' <summary>
    ''' Every registered database (NAME, TITLE).
    ''' </summary>
    Public Function DatabaseList(ByVal server As String, ByVal applicationName As String) As DataSet
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.AddTable("[M_DATABASE]")
            sql.AddField("[NAME]", "[TITLE]")
            sql.AddOrder("[NAME]")
            Return SystemDataset(server, sql)
        End Using
    End Function

    ''' <summary>
    ''' The companies (CODE, DESCRIPTION) of the database that the group (or the group of the
    ''' user) may use with the application.
    ''' </summary>
    Public Function CompanyList(ByVal server As String, ByVal database As String, ByVal applicationName As String, ByVal userGroup As String) As DataSet
        Dim group = GroupOf(server, userGroup)
        ' As in DatabaseList, the administrators' group skips the access filter and sees every
        ' company of the database.
        If String.Compare(group, AdminGroup, StringComparison.OrdinalIgnoreCase) = 0 Then Return CompanyList(server, database)
        ' The helper is built for the target database, while the connection SystemDataset opens
        ' stays on the system database. That is why M_ACCESS below is qualified with the system
        ' database name.
        Using sql As New MelretixSqlHelper(database)
            sql.NoTableLocks = True
            Dim main = sql.AddStatement()
            sql.AddTable("[M_COMPANY]", "[C]")
            sql.AddField("[C].[COMPANYCODE] [CODE]", "[C].[TITLE] [DESCRIPTION]")
            Dim subSelect = sql.AddExistsSubSelect("AND", SystemDatabase & "..[M_ACCESS]", "[A]")
            ' The company is matched to the access row by COMPANYCODE, and the database name is
            ' compared as a parameter. So the M_ACCESS rows must use the same database name that
            ' callers pass in.
            sql.AddPredicate(subSelect, "AND", String.Format("[A].[COMPANYCODE]=[C].[COMPANYCODE] AND [A].[DATABASE]={0} AND [A].[USERGROUP]={1} AND [A].[APPLICATION]={2} AND [A].[ACCESS]>{3}",
                                                             sql.AddParameter(database), sql.AddParameter(group), sql.AddParameter(applicationName), sql.AddParameter(CInt(PSFALLOWED_ACCESS.PSFAA_NOACCESS))))
            sql.AddOrder(main, "[C].[COMPANYCODE]")
            Return SystemDataset(server, sql)
        End Using
    End Function

    ''' <summary>
    ''' Every company (CODE, DESCRIPTION) of the database.
    ''' </summary>
    Public Function CompanyList(ByVal server As String, ByVal database As String) As DataSet
        Using sql As New MelretixSqlHelper(database)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.AddTable("[M_COMPANY]")
            sql.AddField("[COMPANYCODE] [CODE]", "[TITLE] [DESCRIPTION]")
            sql.AddOrder("[COMPANYCODE]")
            Return SystemDataset(server, sql)
        End Using
    End Function

    Public Function CheckCompany(ByVal server As String, ByVal database As String, ByVal company As String) As PSFCOMPANY_CHECK
        Using sql As New MelretixSqlHelper(database)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_COMPANY]")
            sql.AddField("1")
            ' Returns VALID only when the predicate AddCompanyPredicate builds from the code
            ' matches a row. SystemCheck calls this with an empty code only to see whether the
            ' database answers at all.
            sql.AddCompanyPredicate(company)
            Return If(CUtils.VarAsInt(SystemQuery(server, sql), 0) = 1, PSFCOMPANY_CHECK.PSFCO_VALID, PSFCOMPANY_CHECK.PSFCO_NOTVALID)
        End Using
    End Function

#End Region

#Region "Databases"

    ''' <summary>
    ''' The version of a registered database, with its id in <paramref name="databaseId"/>; an
    ''' unregistered one gives Integer.MinValue and id -1.
    ''' </summary>
    Public Function GetDatabaseVersion(ByVal server As String, ByVal database As String, ByRef databaseId As Integer) As Integer
        ' Setting the id first means every path that reads no row leaves -1 in the caller's
        ' variable.
        databaseId = -1
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_DATABASE]")
            sql.AddField("[ID]", "[VERSION]")
            sql.AddStatementPredicate("[NAME]=" & sql.AddParameter(database))
            Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(___ConnectionString(server))
                Using reader As IDalDataReader = dal.GetReader(sql)
                    ' An unregistered name returns here. A registered row with a null VERSION also
                    ' gives Integer.MinValue, but with its real id, so only the id of -1 marks an
                    ' unregistered database.
                    If Not reader.Read() Then Return Integer.MinValue
                    databaseId = CUtils.VarAsInt(reader.GetValue(0), -1)
                    Return CUtils.VarAsInt(reader.GetValue(1), Integer.MinValue)
                End Using
            End Using
        End Using
    End Function

    Public Function DatabaseFromId(ByVal server As String, ByVal databaseId As Integer) As String
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_DATABASE]")
            sql.AddField("[NAME]")
            sql.AddStatementPredicate("[ID]=" & sql.AddParameter(databaseId))
            ' An unknown id finds no row and the scalar is passed through VarAsStr.
            Return CUtils.VarAsStr(SystemQuery(server, sql))
        End Using
    End Function

    Public Function IsEventEngineEnabled(ByVal server As String, ByVal database As String) As Boolean
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_DATABASE]")
            sql.AddField("[EVENTENGINE]")
            sql.AddStatementPredicate("[NAME]=" & sql.AddParameter(database))
            ' Any non-zero EVENTENGINE means enabled. An unregistered database falls back to 0 and
            ' reports false.
            Return CUtils.VarAsInt(SystemQuery(server, sql), 0) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Checks that every registered database answers; with <paramref name="autoFix"/>, the
    ''' registrations of those that do not are removed.
    ''' </summary>
    Public Sub SystemCheck(ByVal server As String, ByVal autoFix As Boolean)
        ' Uses the overload that lists every registered database with no access filter. The
        ' application name is not used there.
        For Each row As DataRow In DatabaseList(server, String.Empty).Tables(0).Rows
            Dim name = CUtils.VarAsStr(row("NAME"))
            Try
                ' Only whether CheckCompany throws matters; its result is discarded. Only a
                ' MelretixDataAccessLayerException counts as not answering, and any other
                ' exception leaves the loop and the method.
                CheckCompany(server, name, String.Empty)
            Catch ex As MelretixDataAccessLayerException
                Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Database {0} does not answer", name), "PSFSYS")
                ' The rows were already loaded into the DataSet, so deleting a registration does
                ' not disturb the loop. Only the M_DATABASE row is removed; this code touches no
                ' other table.
                If autoFix Then
                    Using sql As New MelretixSqlHelper(SystemDatabase)
                        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        sql.AddTable("[M_DATABASE]")
                        sql.AddStatementPredicate("[NAME]=" & sql.AddParameter(name))
                        SystemUpdate(server, sql)
                    End Using
                End If
            End Try
        Next
    End Sub

#End Region

#Region "Settings and sequences"

    Private Sub SettingPredicate(ByVal sql As MelretixSqlHelper, ByVal database As String, ByVal settingClass As String, ByVal setting As String, ByVal company As String, ByVal userId As String)
        ' Null database, company and user become empty strings, so "for all" entries are stored
        ' and matched as empty strings. The read and both writes use this same key, so they
        ' address the same row.
        sql.AddStatementPredicate(String.Format("[DATABASE]={0} AND [CLASS]={1} AND [SETTING]={2} AND [COMPANYCODE]={3} AND [USERID]={4}",
                                                sql.AddParameter(If(database, String.Empty)), sql.AddParameter(settingClass), sql.AddParameter(setting),
                                                sql.AddParameter(If(company, String.Empty)), sql.AddParameter(If(userId, String.Empty))))
    End Sub

    ''' <summary>
    ''' A setting of a class, for a database, company and user (empty for all); empty when not
    ''' set.
    ''' </summary>
    Public Function Settings(ByVal server As String, ByVal database As String, ByVal settingClass As String, ByVal setting As String, ByVal company As String, ByVal userId As String) As String
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_SETTINGS]")
            sql.AddField("[VALUE]")
            SettingPredicate(sql, database, settingClass, setting, company, userId)
            ' With no matching row, the scalar is missing and is passed through VarAsStr, which
            ' the summary describes as empty.
            Return CUtils.VarAsStr(SystemQuery(server, sql))
        End Using
    End Function

    Public Sub SetSettings(ByVal server As String, ByVal database As String, ByVal settingClass As String, ByVal setting As String, ByVal company As String, ByVal userId As String, ByVal value As String)
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
            sql.AddTable("[M_SETTINGS]")
            sql.AddValue("[VALUE]", sql.AddParameterN(value))
            SettingPredicate(sql, database, settingClass, setting, company, userId)
            ' An update that changed a row ends the call here, and the Using still disposes the
            ' helper. Only when no row matched is the insert below run. So the first call for a
            ' key inserts and later calls update.
            If SystemUpdate(server, sql) > 0 Then Return
        End Using
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
            sql.AddTable("[M_SETTINGS]")
            ' The insert repeats the null-to-empty mapping of SettingPredicate, so later reads and
            ' updates find this row.
            sql.AddValue("[DATABASE]", sql.AddParameter(If(database, String.Empty)))
            sql.AddValue("[CLASS]", sql.AddParameter(settingClass))
            sql.AddValue("[SETTING]", sql.AddParameter(setting))
            sql.AddValue("[COMPANYCODE]", sql.AddParameter(If(company, String.Empty)))
            sql.AddValue("[USERID]", sql.AddParameter(If(userId, String.Empty)))
            sql.AddValue("[VALUE]", sql.AddParameterN(value))
            SystemUpdate(server, sql)
        End Using
    End Sub

    Public Sub SetSettings(ByVal server As String, ByVal database As String, ByVal settingClass As String, ByVal setting As String, ByVal company As String, ByVal value As String)
        ' An empty user id writes the setting for every user of that database and company.
        SetSettings(server, database, settingClass, setting, company, String.Empty, value)
    End Sub

    Public Function AuditLogons(ByVal server As String) As Boolean
        ' Both audit flags are system-wide settings: empty database, company and user.
        Return CUtils.StrAsBoolean(Settings(server, String.Empty, "SYSTEM_DEFAULT", "AUDIT_LOGONS", String.Empty, String.Empty))
    End Function

    Public Function AuditFailedLogons(ByVal server As String) As Boolean
        Return CUtils.StrAsBoolean(Settings(server, String.Empty, "SYSTEM_DEFAULT", "AUDIT_FAILED_LOGONS", String.Empty, String.Empty))
    End Function

    Private Function SequenceUpdate(ByVal server As String, ByVal database As String, ByVal sequenceName As String, ByVal change As Integer, ByVal requiredValue As Integer) As Integer
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
            sql.AddTable("[M_SEQUENCE]")
            ' VALUE is changed relative to its current value in a single UPDATE, by +1 when a
            ' number is taken and -1 when one is undone.
            sql.AddValue("[VALUE]", "[VALUE]+" & sql.AddParameter(change))
            sql.AddStatementPredicate(String.Format("[DATABASE]={0} AND [NAME]={1}", sql.AddParameter(database), sql.AddParameter(sequenceName)))
            ' Integer.MinValue means no condition. Any other value changes the row only while
            ' VALUE still equals it, and the returned row count shows whether that happened.
            If requiredValue <> Integer.MinValue Then sql.AddStatementPredicate("AND", "[VALUE]=" & sql.AddParameter(requiredValue))
            Return SystemUpdate(server, sql)
        End Using
    End Function

    ''' <summary>
    ''' The next number of a sequence of the database; a new sequence starts at 1, a blank name
    ''' gives 0.
    ''' </summary>
    Public Function GetSequenceNumber(ByVal server As String, ByVal database As String, ByVal sequenceName As String) As Integer
        ' A blank name returns 0 before any database work. A real sequence starts at 1, so it
        ' never gives 0.
        If String.IsNullOrWhiteSpace(sequenceName) Then Return 0
        ' The increment is tried first. A count of 0 means the sequence row does not exist yet, so
        ' it is inserted with 1. Example: a new "INV" is inserted as 1 and 1 is read back; the
        ' next call updates it to 2 and returns 2.
        If SequenceUpdate(server, database, sequenceName, 1, Integer.MinValue) = 0 Then
            Using sql As New MelretixSqlHelper(SystemDatabase)
                sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sql.AddTable("[M_SEQUENCE]")
                sql.AddValue("[DATABASE]", sql.AddParameter(database))
                sql.AddValue("[NAME]", sql.AddParameter(sequenceName))
                sql.AddValue("[VALUE]", sql.AddParameter(1))
                SystemUpdate(server, sql)
            End Using
        End If
        ' The new value is read back in a separate statement on a new connection. If the row is
        ' missing, the VarAsInt fallback gives 0.
        Using sql As New MelretixSqlHelper(SystemDatabase)
            sql.NoTableLocks = True
            sql.AddStatement()
            sql.SetLimit(1)
            sql.AddTable("[M_SEQUENCE]")
            sql.AddField("[VALUE]")
            sql.AddStatementPredicate(String.Format("[DATABASE]={0} AND [NAME]={1}", sql.AddParameter(database), sql.AddParameter(sequenceName)))
            Return CUtils.VarAsInt(SystemQuery(server, sql), 0)
        End Using
    End Function

    ''' <summary>
    ''' Gives back the last number taken from a sequence: true when it still was the last one.
    ''' </summary>
    Public Function UndoSequenceNumber(ByVal server As String, ByVal database As String, ByVal sequenceName As String, ByVal valueToUndo As Integer) As Boolean
        ' The decrement applies only while VALUE still equals valueToUndo. Example: after 5 was
        ' taken, undoing 5 sets the sequence back to 4 and returns true. If 6 has been taken
        ' since, no row changes, the sequence stays at 6 and the result is false.
        Return SequenceUpdate(server, database, sequenceName, -1, valueToUndo) > 0
    End Function

#End Region

End Module
