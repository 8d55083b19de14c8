Option Explicit On
Option Strict On

Imports NorriLia.MELRETIXNetSystem
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Collections.Specialized

''' <summary>
''' Represents the VelviNex session.
''' </summary>
''' <remarks>
''' <para>
''' The methods/properties on the MELRETIXNetSession class provide access
''' to the various data elements in the database and implement the
''' abstract description of the VelviNex database. The names of the
''' elements of this class reflect the (rather tersely named) database schema
''' which pre-dates the .NET coding standards.
''' </para>
''' <para>
''' The methods are grouped in terms of their function and in terms of the
''' applications that use them.
''' </para>
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
<ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)> _
Public Class MELRETIXNetSession
    Implements IPSFSession, IDisposable
    Implements ComponentModel.INotifyPropertyChanged

#Region "Interfaces"

    ''' <summary>
    ''' Inhibit change type.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum InhibitedChangeType
        ''' <summary>
        ''' Change to company database.
        ''' </summary>
        ''' <remarks></remarks>
        Companies = 0
        ''' <summary>
        ''' Change to nominals.
        ''' </summary>
        ''' <remarks></remarks>
        Nominals = 1
        ''' <summary>
        ''' Change to ledgers.
        ''' </summary>
        ''' <remarks></remarks>
        Ledgers = 2
        ''' <summary>
        ''' Change to accounts.
        ''' </summary>
        ''' <remarks></remarks>
        Accounts = 3
    End Enum

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private Const TraceCategory As String = "MELRETIXSess"

#End Region

#Region "Fields"

    ''' <summary>
    ''' Unique session number
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private Const MagicNumber As Integer = &H505346

    ''' <summary>
    ''' Unique session number for when the PS applications run.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private Const SystemMagicNumber As Integer = &H546261

    ''' <summary>
    ''' True if disposed.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _isDisposed As Boolean

    ''' <summary>
    ''' True if the session has been initialised.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _isInitialised As Boolean

    ''' <summary>
    ''' Application mode.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _appMode As AppModes = AppModes.APPMODE_ACC

    ''' <summary>
    ''' Random/Unique ID for the session.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _sessionId As Guid = Guid.Empty

    ''' <summary>
    ''' Server name
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _server As String = String.Empty

    ''' <summary>
    ''' Whether server was found or not.
    ''' </summary>
    ''' <remarks></remarks>
    Private _serverExists As Boolean

    ''' <summary>
    ''' SQLServer version.
    ''' </summary>
    ''' <remarks></remarks>
    Private _sqlServerVersion As String = String.Empty

    ''' <summary>
    ''' Major SQLServer version.
    ''' </summary>
    ''' <remarks></remarks>
    Private _sqlMajorVersion As Integer

    ''' <summary>
    ''' SQLServer level.
    ''' </summary>
    ''' <remarks></remarks>
    Private _sqlServerLevel As String = String.Empty

    ''' <summary>
    ''' SQLServer engine edition.
    ''' </summary>
    ''' <remarks></remarks>
    Private _sqlServerEdition As String = String.Empty

    ''' <summary>
    ''' True if the connection is valid, i.e. the userId exists.
    ''' </summary>
    ''' <remarks></remarks>
    Private _isConnectionValid As Boolean

    ''' <summary>
    ''' True if the user is valid, i.e. the userId is connected to a valid group.
    ''' </summary>
    ''' <remarks></remarks>
    Private _isUserValid As Boolean

    ''' <summary>
    ''' Database connection string.  This is only available to locally running processes and is cleared if 
    ''' accessed remotely.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _dbConnectionString As String = String.Empty

    ''' <summary>
    ''' Active query timeout in seconds.
    ''' </summary>
    ''' <remarks></remarks>
    Private _queryTimeout As Integer = Integer.MinValue

    ''' <summary>
    ''' Default query timeouts.
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _defaultTimeouts(2) As Integer

    ''' <summary>
    ''' Default query timeout types.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum DEFAULT_TIMEOUT_TYPE As Integer
        ''' <summary>
        ''' Short timeout.
        ''' </summary>
        ShortTimeout = 0

        ''' <summary>
        ''' Normal timeout.
        ''' </summary>
        NormalTimeout = 1

        ''' <summary>
        ''' Long timeout - can be set to infinite (-1). 
        ''' </summary>
        LongTimeout = 2
    End Enum

    ''' <summary>
    ''' True if this user is an admin user.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _isAdmin As Boolean

    ''' <summary>
    ''' True if this user is in the administrator group.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _inAdminGroup As Boolean

    ''' <summary>
    ''' True if this user is a superuser (but not an admin user).
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _isSuperUser As Boolean

    ''' <summary>
    ''' True if this user is a supadmin user.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _isSupAdmin As Boolean

    ''' <summary>
    ''' Default database code.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _database As String = String.Empty

    ''' <summary>
    ''' Default company code.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _company As String = String.Empty

    ''' <summary>
    ''' Default company identifier.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _companyId As Integer = Integer.MinValue

    ''' <summary>
    ''' Login user identifier
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _userId As String = String.Empty

    ''' <summary>
    ''' Login user reference number.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _userIdentifier As Integer = Integer.MinValue

    ''' <summary>
    '''  Login user descriptive title.
    ''' </summary>
    ''' <remarks></remarks>
    Private _userTitle As String = String.Empty

    ''' <summary>
    ''' Login user group code.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _userGroup As String = String.Empty

    ''' <summary>
    ''' Access level associated with the users group in the current company.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _groupAccessLevel As Integer = Integer.MinValue

    ''' <summary>
    ''' True if the table lock hint is used on queries.
    ''' </summary>
    ''' <remarks></remarks>
    Private _reduceLocking As Boolean = True

    ''' <summary>
    ''' Application name.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _applicationName As String = String.Empty

    ''' <summary>
    ''' True if this user is a windows authenticated user.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _isWindowsUser As TriState = TriState.UseDefault

    ''' <summary>
    ''' True if tax is available.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _useTax As TriState = TriState.UseDefault

    ''' <summary>
    ''' Default database version.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _databaseVersion As Integer = Integer.MinValue

    ''' <summary>
    ''' Database identifier.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _databaseId As Integer = Integer.MinValue

    ''' <summary>
    ''' Database title.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _databaseTitle As String = String.Empty

    ''' <summary>
    ''' Company title.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _companyTitle As String = String.Empty

    ''' <summary>
    ''' Login user identifier
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _loggedUserId As String = String.Empty

    ''' <summary>
    ''' Login user reference number.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _loggedUserIdentifier As Integer = Integer.MinValue

    ''' <summary>
    ''' Allowed access for the user
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _allowedAccess As PSFALLOWED_ACCESS

    ''' <summary>
    ''' True if a connection to an alternate database/company has been made.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _altConnectionSet As Boolean

    ''' <summary>
    ''' Database code.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _altDatabase As String = String.Empty

    ''' <summary>
    ''' Database identifier.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _altDatabaseId As Integer = Integer.MinValue

    ''' <summary>
    ''' Company code.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _altCompany As String = String.Empty

    ''' <summary>
    ''' Company identifier.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _altCompanyId As Integer = Integer.MinValue

    ''' <summary>
    ''' Database setting for periods by company.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _periodsByCompany As TriState = TriState.UseDefault

    ''' <summary>
    ''' True if currencies are in commitment mode.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _currencyCommitment As Boolean?

    ''' <summary>
    ''' Inhibit change data setting.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _inhibitChange As Integer = Integer.MinValue

    ''' <summary>
    ''' True if logins are audited.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _auditLogons As Boolean

    ''' <summary>
    ''' True if failed logins are audited.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _auditFailedLogons As Boolean

    ''' <summary>
    ''' Time the session was started.
    ''' </summary>
    ''' <remarks></remarks>
    Private _startTime As Date

    ''' <summary>
    ''' Name of the host machine.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _machineName As String = String.Empty

    ''' <summary>
    ''' Intercompany mode.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum INTERCOMPANY_MODE
        Unknown = -1
        Off = 0
        ThisDatabaseOnly = 1
        InterDatabase = 2
    End Enum

    ''' <summary>
    ''' Intercompany mode.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _interCompanyMode As INTERCOMPANY_MODE = INTERCOMPANY_MODE.Unknown

    ''' <summary>
    ''' Type of security entity.
    ''' </summary>
    ''' <remarks></remarks>
    <Runtime.InteropServices.ComVisible(False)> _
    Public Enum SecurityEntity
        ''' <summary>
        ''' Nominal
        ''' </summary>
        ''' <remarks></remarks>
        Nominals

        ''' <summary>
        ''' Ledger
        ''' </summary>
        ''' <remarks></remarks>
        Ledgers

        ''' <summary>
        ''' Account
        ''' </summary>
        ''' <remarks></remarks>
        Accounts
    End Enum

    ''' <summary>
    ''' Security setting for nominals enabled.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private ReadOnly _enabledSecurity(2) As TriState

    ''' <summary>
    ''' Collection of the users security roles.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _usersSecurityRoles As IList(Of String)

    ''' <summary>
    ''' True if Event Engine enabled.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _eventEngineEnabled As TriState = TriState.UseDefault

#End Region

    ''' <summary>
    ''' Create a new session.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        _sessionId = Guid.Empty
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Return the current active company.
    ''' </summary>
    ''' <value>Company identifier.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks>
    ''' <para>
    ''' This is the company code set during initialisation or by setting the altCodes parameter
    ''' on the ChangeConnection method.  This function should not be used by the core VelviNex
    ''' code for most business operations.  Its primary purpose is to allow the session to track
    ''' different connections in the same database, generally for reporting purposes.
    ''' </para>
    ''' </remarks>
    Public ReadOnly Property ActiveCompany() As String Implements IPSFSession.ActiveCompany
        Get
            If Not _altConnectionSet Then
                Return _company
            Else
                Return _altCompany
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the current active company identifier.
    ''' </summary>
    ''' <value>Company identifier.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks>
    ''' <para>
    ''' This is the company identifier set during initialisation or by setting the altCodes parameter
    ''' on the ChangeConnection method.  This function should not be used by the core VelviNex
    ''' code for most business operations.  Its primary purpose is to allow the session to track
    ''' different connections in the same database, generally for reporting purposes.
    ''' </para>
    ''' </remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property ActiveCompanyId() As Integer Implements IPSFSession.ActiveCompanyId
        Get
            If Not _altConnectionSet Then
                _altCompanyId = Integer.MinValue
                Return CompanyId
            Else
                If _altCompanyId = Integer.MinValue Then
                    Try
                        Using sql As New MelretixSqlHelper(ActiveDatabase)
                            sql.AddStatement()
                            sql.NoTableLocks = True
                            sql.SetLimit(1)
                            sql.AddTable("[M_COMPANY]")
                            sql.AddField("[ID]")
                            sql.AddCompanyPredicate(ActiveCompany)
                            _altCompanyId = QueryDataItem_Integer(sql, 0)
                        End Using
                    Catch ex As Exception
                        CUtils.TraceException(ex)
                        _altCompanyId = Integer.MinValue
                    End Try
                End If
                Return _altCompanyId
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the current active database.
    ''' </summary>
    ''' <value>Database code.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks>
    ''' <para>
    ''' This is the database code set during initialisation or by setting the altCodes parameter
    ''' on the ChangeConnection method.  This function should not be used by the core VelviNex
    ''' code for most business operations.  Its primary purpose is to allow the session to track
    ''' different connections in the same database, generally for reporting purposes.
    ''' </para>
    ''' </remarks>
    Public ReadOnly Property ActiveDatabase() As String Implements IPSFSession.ActiveDatabase
        Get
            If Not _altConnectionSet Then
                Return _database
            Else
                Return _altDatabase
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the current active database identifier.
    ''' </summary>
    ''' <value>Database identifier.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks>
    ''' <para>
    ''' This is the database identifier established when the session is initialised, or by setting the alternative
    ''' codes parameter on ChangeConnection().
    ''' </para>
    ''' </remarks>
    Public ReadOnly Property ActiveDatabaseId() As Integer Implements IPSFSession.ActiveDatabaseId
        Get
            If Not _altConnectionSet Then
                Return DatabaseId
            Else
                Return _altDatabaseId
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the allowed access for the users current group and database/company.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property AllowedAccess() As PSFALLOWED_ACCESS Implements IPSFSession.AllowedAccess
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If

            If _allowedAccess = PSFALLOWED_ACCESS.PSFAA_NOTSET Then
                _allowedAccess = GetAllowedAccess(_database, _company)
            End If
            Return _allowedAccess
        End Get
    End Property

    ''' <summary>
    ''' True if allowed to update.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property AllowedToUpdate() As Boolean Implements IPSFSession.AllowedToUpdate
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If

            If _allowedAccess = PSFALLOWED_ACCESS.PSFAA_NOTSET Then
                _allowedAccess = GetAllowedAccess(_database, _company)
            End If

            Return (_allowedAccess = PSFALLOWED_ACCESS.PSFAA_FULL OrElse _allowedAccess = PSFALLOWED_ACCESS.PSFAA_UPDATE)
        End Get
    End Property

    ''' <summary>
    ''' Return the application name.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ApplicationName() As String Implements IPSFSession.ApplicationName
        Get
            Return _applicationName
        End Get
    End Property

    ''' <summary>
    ''' Return the current operating mode for the applications.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AppMode() As AppModes Implements IPSFSession.AppMode
        Get
            Return _appMode
        End Get
        Set(ByVal value As AppModes)
            Dim oldMode As AppModes = _appMode

            Select Case value
                Case AppModes.APPMODE_ACC, AppModes.APPMODE_PURCH, AppModes.APPMODE_DIST
                    _appMode = value

                Case Else
                    _appMode = AppModes.APPMODE_ACC
            End Select

            If (_appMode <> oldMode) Then
                RaiseEvent ApplicationModeChanged(Me, New SessionApplicationModeChangedEventArgs(oldMode))
                RaisePropertyChangedEvent("AppMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Change the company and/or database connection that the session is using.
    ''' </summary>
    ''' <param name="databaseCode">Database code.</param>
    ''' <param name="companyCode">Company code.</param>
    ''' <remarks>
    ''' <para>
    ''' This function sequentially changes both the company and the database that the
    ''' session is accessing.
    ''' </para>
    ''' </remarks>
    ''' <exception cref="MelretixInvalidOperationException">
    ''' Company not valid.
    ''' </exception>
    Private Sub ChangeConnection(ByVal databaseCode As String, ByVal companyCode As String) Implements IPSFSession.ChangeConnection
        If Not CheckInit() Then
            Throw New MelretixUninitialisedSessionException()
        End If

        If String.IsNullOrWhiteSpace(databaseCode) Then
            databaseCode = _database
        End If
        If String.IsNullOrWhiteSpace(companyCode) Then
            companyCode = GetUsersDefaultCompany(ServerName, databaseCode, ApplicationName, UserId, String.Empty)
        End If

        If (databaseCode <> _database OrElse companyCode <> _company) Then
            Dim databaseCodeChanged As Boolean
            Dim companyCodeChanged As Boolean
            Dim oldDatabase As String = _database
            Dim oldCompany As String = _company

            Try
                If CheckCompany(_server, databaseCode, companyCode) = PSFCOMPANY_CHECK.PSFCO_NOTVALID Then
                    Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1027, companyCode, databaseCode))
                End If

                Dim access As PSFALLOWED_ACCESS = GetAllowedAccess(databaseCode, companyCode)
                If (access = PSFALLOWED_ACCESS.PSFAA_NOACCESS) Then
                    Throw New MelretixSecurityException(MELRETIXErrors.FormatMessage(1021, companyCode, databaseCode))
                End If

                _allowedAccess = access

                _groupAccessLevel = -1
                _useTax = TriState.UseDefault
                _eventEngineEnabled = TriState.UseDefault
                _homeCurrency = String.Empty

                _company = companyCode
                _companyTitle = String.Empty
                _companyId = Integer.MinValue

                If (databaseCode <> _database) Then
                    _database = databaseCode
                    Me.ResetCachedDatabaseData()

                    _databaseVersion = GetDatabaseVersion(ServerName, _database, _databaseId)
                    RebuildConnectionString(False)

                    SessionEvent(PSFSESSION_EVENT.PSFSE_DATABASE, oldDatabase)
                End If
                SetUserSetting("COMPANY", _company)
            Catch ex As Exception
                CUtils.TraceException(ex)
                Throw
            Finally
                databaseCodeChanged = (_database <> oldDatabase)
                companyCodeChanged = (_company <> oldCompany)

                If (companyCodeChanged OrElse databaseCodeChanged) Then
                    RaiseEvent ConnectionChanged(Me, New SessionConnectionEventArgs(databaseCodeChanged, companyCodeChanged))
                End If
                If (databaseCodeChanged) Then
                    CheckForV7Database()
                End If

                ' NOTE: probably a good optimisation to only do a selective raise for the properties that have changed but
                ' this path is not all that performance critical.
                RaisePropertyChangedEvent()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Test if the specified change is inhibited for the current database.
    ''' </summary>
    ''' <param name="changeType">Change type to test.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ChangeInhibited(ByVal changeType As InhibitedChangeType) As Boolean Implements IPSFSession.ChangeInhibited
        Return Me.ChangeInhibited(changeType, String.Empty)
    End Function

    ''' <summary>
    ''' Test if the inhibited change setting for the database/company is enabled.
    ''' </summary>
    ''' <param name="changeType">Type of change to test.</param>
    ''' <param name="theDatabase">Database code.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ChangeInhibited(ByVal changeType As InhibitedChangeType, ByVal theDatabase As String) As Boolean Implements IPSFSession.ChangeInhibited
        If Not CheckInit() Then
            Return True
        End If
        If String.IsNullOrWhiteSpace(theDatabase) Then
            theDatabase = ActiveDatabase
        End If

        Dim numVal As Integer
        Dim changeFlags As BitVector32

        If (theDatabase = _database) AndAlso (_inhibitChange <> Integer.MinValue) Then
            numVal = _inhibitChange
        Else
            Using db As IPSFBO_Params_Base = New PSFBO_Params_Base()
                db.SetSession(Me)

                numVal = db.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_INHIBITCHANGE, theDatabase)
            End Using
        End If
        If (theDatabase = _database) Then
            _inhibitChange = numVal
        End If

        changeFlags = New BitVector32(numVal)
        Return changeFlags.Item(CType(1 << CType(changeType, Integer), Integer))
    End Function

    ''' <summary>
    ''' Change the password for the current users login on the PS system.
    ''' </summary>
    ''' <param name="oldPassword">Existing password.</param>
    ''' <param name="newPassword">New password to use.</param>
    ''' <remarks>
    ''' <para>
    ''' This method will throw an exception if the user is a windows authenticated user.
    ''' </para>
    ''' </remarks>
    ''' <exception cref="MelretixSecurityException">If the password does not validate.</exception>
    Private Sub ChangeUserPassword(ByVal oldPassword As String, ByVal newPassword As String) Implements IPSFSession.ChangeUserPassword
        If Not CheckInit() Then
            Exit Sub
        End If

        If _isSupAdmin Then
            Exit Sub
        End If

        ' Check password
        If MELRETIXNetSystem.ValidateUserPassword(_server, _userId, oldPassword) = 0 Then
            Throw New MelretixSecurityException(MELRETIXErrors.FormatMessage(1024))
        End If

        ' Save it
        SetUserPwd(_server, _userId, newPassword, True, False, SystemMagicNumber)
    End Sub

    ''' <summary>
    ''' Return the current working company.
    ''' </summary>
    ''' <value>Company code.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    Public ReadOnly Property Company() As String Implements IPSFSession.Company
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If
            Return _company
        End Get
    End Property

    ''' <summary>
    ''' Return the current working company identifier.
    ''' </summary>
    ''' <value>Company identifier.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property CompanyId() As Integer Implements IPSFSession.CompanyId
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If
            If _companyId = Integer.MinValue Then
                Try
                    Using sql As New MelretixSqlHelper(_database)
                        sql.AddStatement()
                        sql.NoTableLocks = True
                        sql.SetLimit(1)
                        sql.AddTable("[M_COMPANY]")
                        sql.AddField("[ID]")
                        sql.AddCompanyPredicate(_company)
                        _companyId = QueryDataItem_Integer(sql, 0)
                    End Using
                Catch ex As Exception
                    CUtils.TraceException(ex)
                    _companyId = Integer.MinValue
                End Try
            End If
            Return _companyId
        End Get
    End Property

    ''' <summary>
    ''' Return a dataset with a list of the companies on the current database.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>
    ''' The code must have set a database in the session or it will be unable to 
    ''' retrieve any information.
    ''' </para>
    ''' </remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property CompanyList() As DataSet Implements IPSFSession.CompanyList
        Get
            If Not InAdminMode Then
                Return MELRETIXNetSystem.CompanyList(ServerName, ActiveDatabase, ApplicationName, UserGroup)
            Else
                Return MELRETIXNetSystem.CompanyList(ServerName, ActiveDatabase)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the current working company title.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property CompanyTitle() As String Implements IPSFSession.CompanyTitle
        Get
            If Not CheckInit() Then
                Return String.Empty
            End If

            If String.IsNullOrWhiteSpace(_companyTitle) Then
                Using sql As New MelretixSqlHelper(_database)
                    sql.NoTableLocks = True
                    sql.SetLimit(1)
                    sql.AddTable("[M_COMPANY]")
                    sql.AddField("[TITLE]")
                    If _companyId <> Integer.MinValue Then
                        sql.AddStatementPredicate("[ID]=" & sql.AddParameter(_companyId))
                    Else
                        sql.AddStatementPredicate("[COMPANYCODE]=" & sql.AddParameter(_company))
                    End If
                    _companyTitle = QueryDataItem_String(sql)
                End Using
            End If
            Return _companyTitle
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the connection is valid, i.e. the user exists.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConnectionValid() As Boolean Implements IPSFSession.ConnectionValid
        Get
            Return _isConnectionValid
        End Get
    End Property

    ''' <summary>
    '''  Return the current working database.
    ''' </summary>
    ''' <value>Database code.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    Public ReadOnly Property Database() As String
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If
            Return _database
        End Get
    End Property

    ''' <summary>
    ''' Return the current working database.
    ''' </summary>
    ''' <returns>Database code.</returns>
    ''' <remarks></remarks>
    Private Function SessionDatabase() As String Implements IPSFSession.Database
        Return Database
    End Function

    ''' <summary>
    ''' Return the current working database if the id matches the active database code id.
    ''' </summary>
    ''' <param name="id">Database code identifier, -1 or Integer.MinValue if not.</param>
    ''' <returns>Database code if there is a current session otherwise throw an exception.</returns>
    ''' <remarks></remarks>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    Private Function SessionDatabase(ByVal id As Integer) As String Implements IPSFSession.Database
        If Not CheckInit() Then
            Throw New MelretixUninitialisedSessionException()
        End If
        If id = Integer.MinValue OrElse id = -1 OrElse id = DatabaseId Then
            Return _database
        End If

        Return DatabaseFromId(ServerName, id)
    End Function

    ''' <summary>
    ''' Return the current working database identifier.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    Public ReadOnly Property DatabaseId() As Integer Implements IPSFSession.DatabaseId
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If
            Return _databaseId
        End Get
    End Property

    ''' <summary>
    ''' Return a dataset with a list of the databases for the selected application.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>
    ''' If there is no application name set in the database a user may not have access to any databases.
    ''' </para>
    ''' </remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property DatabaseList() As DataSet Implements IPSFSession.DatabaseList
        Get
            If Not InAdminMode Then
                Return MELRETIXNetSystem.DatabaseList(ServerName, ApplicationName, UserGroup)
            Else
                Return MELRETIXNetSystem.DatabaseList(ServerName, String.Empty)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the current working database title.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property DatabaseTitle() As String Implements IPSFSession.DatabaseTitle
        Get
            If Not CheckInit() Then
                Return String.Empty
            End If

            If String.IsNullOrWhiteSpace(_databaseTitle) Then
                Using sql As New MelretixSqlHelper("PSFSYSTEM")
                    sql.NoTableLocks = True
                    sql.AddStatement()
                    sql.SetLimit(1)
                    sql.AddTable("[M_DATABASE]")
                    sql.AddField("[TITLE]")
                    sql.AddStatementPredicate("[NAME]=" & sql.AddParameter(_database))
                    _databaseTitle = QueryDataItem_String(sql)
                End Using
            End If
            Return _databaseTitle
        End Get
    End Property

    ''' <summary>
    ''' Return the database version.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DatabaseVersion() As Integer Implements IPSFSession.DatabaseVersion
        Get
            If Not CheckInit() Then
                Return 0
            End If
            Return _databaseVersion
        End Get
    End Property

    ''' <summary>
    ''' Return the current default timeout for the specified timeout type.
    ''' </summary>
    ''' <param name="timeoutType">Timeout type.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DefaultQueryTimeout(ByVal timeoutType As DEFAULT_TIMEOUT_TYPE) As Integer Implements IPSFSession.DefaultQueryTimeout

        If _defaultTimeouts(CInt(timeoutType)) = Integer.MinValue Then
            Select Case timeoutType
                Case DEFAULT_TIMEOUT_TYPE.ShortTimeout
                    _defaultTimeouts(CInt(timeoutType)) = CUtils.StrAsInt(Settings(_server, String.Empty, "SYSTEM_DEFAULT", "SHORT_TIMEOUT", String.Empty, ""), 10)

                Case DEFAULT_TIMEOUT_TYPE.NormalTimeout
                    _defaultTimeouts(CInt(timeoutType)) = CUtils.StrAsInt(Settings(_server, String.Empty, "SYSTEM_DEFAULT", "NORMAL_TIMEOUT", String.Empty, ""), 30)

                Case DEFAULT_TIMEOUT_TYPE.LongTimeout
                    _defaultTimeouts(CInt(timeoutType)) = CUtils.StrAsInt(Settings(_server, String.Empty, "SYSTEM_DEFAULT", "LONG_TIMEOUT", String.Empty, ""), 3600)

            End Select
        End If
        Return _defaultTimeouts(CInt(timeoutType))
    End Function

    ''' <summary>
    ''' Return the current session duration as a string.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Duration() As String Implements IPSFSession.Duration
        Get
            Dim t As TimeSpan

            t = Date.Now.Subtract(_startTime)

            Return String.Format(CultureInfo.InvariantCulture, "{0}:{1:00}:{2:00}", t.Days * 24 + t.Hours, t.Minutes, t.Seconds)
        End Get
    End Property

    ''' <summary>
    ''' Database connection string.  This is only available to locally running processes and is cleared if 
    ''' accessed remotely.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Public ReadOnly Property DbConnectionString() As String Implements IPSFSession.DbConnectionString
        Get
            If Not CUtils.IsLocalCall() Then
                Return Nothing
            End If
            Return _dbConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Close the current session with the reason the session has ended.
    ''' </summary>
    ''' <param name="reason">Reason for ending the session.</param>
    ''' <remarks></remarks>
    Private Sub EndSession(ByVal reason As SessionEndReason) Implements IPSFSession.EndSession
        _loggedUserId = String.Empty
        _loggedUserIdentifier = Integer.MinValue

        If (_serverExists) Then
            If (Not _isInitialised) Then
                SessionEvent(PSFSESSION_EVENT.PSFSE_START, String.Format(CultureInfo.InvariantCulture, "{0},{1}", ApplicationName, ActiveCompany))
            End If

            Select Case reason
                Case SessionEndReason.LogonFailure
                    SessionEvent(PSFSESSION_EVENT.PSFSE_LOGINFAIL, Nothing)
                    SessionEvent(PSFSESSION_EVENT.PSFSE_END, Duration)
                Case SessionEndReason.Unexpected
                    SessionEvent(PSFSESSION_EVENT.PSFSE_ABNORMALEND, Duration)
                Case Else
                    SessionEvent(PSFSESSION_EVENT.PSFSE_END, Duration)
            End Select
        End If

        _isInitialised = True ' temporarily set so that SetAdminMode will work
        ' remove any admin privilege
        If (_serverExists) Then
            SetAdminMode(0)
        End If
        _isInitialised = False

        Cleanup(False)
        _sessionId = Guid.Empty
        RaiseEvent Ended(Me, New EventArgs())
        ' release all the memory
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Close the current session.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EndSession() Implements IPSFSession.EndSession
        EndSession(SessionEndReason.NormalSessionEnd)
    End Sub

    ''' <summary>
    ''' Return the next sequence number for the supplied sequence name from
    ''' within the current database.
    ''' </summary>
    ''' <param name="sequenceName">Sequence name.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>
    ''' If no specific sequence is required, the prefix of a control record type can be used as the sequence name.
    ''' </para>
    ''' <para>
    ''' If we pass a blank value as the sequence name the function will simply return 
    ''' a zero.
    ''' </para>
    ''' <para>
    ''' The routine might throw an exception.
    ''' </para>
    ''' </remarks>
    Private Function GetSequenceNum(ByVal sequenceName As String) As Integer Implements IPSFSession.GetSequenceNum
        Return MELRETIXNetSystem.GetSequenceNumber(ServerName, ActiveDatabase, sequenceName)
    End Function

    ''' <summary>
    ''' Return the current access level assigned to the groupcode in the active company.
    ''' </summary>
    ''' <value>Access level>.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    Public ReadOnly Property GroupAccessLevel() As Integer Implements IPSFSession.GroupAccessLevel
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If
            ' Administrator?
            If InAdminMode Then
                Return 9
            End If

            Return _groupAccessLevel
        End Get
    End Property

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _homeCurrency As String

    ''' <summary>
    ''' Return the current home currency for the session.
    ''' </summary>
    ''' <value>Home currency.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks>
    ''' <para>
    ''' Looks for a setting in the system settings first. If none, query the D_CURRENCY table.
    ''' </para>
    ''' <para>
    ''' If nothing is found the home currency is GBP.
    ''' </para>
    ''' </remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property HomeCurrency() As String Implements IPSFSession.HomeCurrency
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If
            ' _homeCurrency will only keep the session setting till remains in the memory.
            If String.IsNullOrWhiteSpace(_homeCurrency) Then

                ' Try settings first. We might run SYSTEM/REBUILD frequently
                ' on SAAS.
                _homeCurrency = Settings(_server, _database, "CURRENCIES", "HOME_CURRENCY", String.Empty, "")

                If String.IsNullOrWhiteSpace(_homeCurrency) Then
                    Using sql As New MelretixSqlHelper(_database)
                        sql.NoTableLocks = True
                        sql.AddTable("[D_CURRENCY]")
                        sql.SetLimit(1)
                        sql.AddField("[CURRENCY]")
                        ' GBP, EUR, USD, and then whatever.
                        sql.AddStatementPredicate("[RATE]=1")
                        sql.AddOrder("CASE [CURRENCY] WHEN 'GBP' THEN 1 WHEN 'EUR' THEN 2 WHEN 'USD' THEN 3 ELSE 4 END")

                        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me)
                            _homeCurrency = CUtils.VarAsStr(dal.ExecScalarQuery(sql, True))
                        End Using
                    End Using
                    If String.IsNullOrWhiteSpace(_homeCurrency) Then
                        ' In a fresh db, there is no useful setting.
                        _homeCurrency = "GBP"
                    End If
                    SetSettings(_server, _database, "CURRENCIES", "HOME_CURRENCY", String.Empty, _homeCurrency)

                End If
                Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Home currency for {0} database is {1}.", _database, _homeCurrency))
            End If
            Return _homeCurrency
        End Get
    End Property

    ''' <summary>
    ''' Return true if the mode is set to admin mode.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property InAdminMode() As Boolean Implements IPSFSession.InAdminMode
        Get
            Return _inAdminGroup
        End Get
    End Property

    ''' <summary>
    ''' Return true if the user has superuser role.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsSuperUser() As Boolean Implements IPSFSession.IsSuperUser
        Get
            Return _isSuperUser
        End Get
    End Property

    ''' <summary>
    ''' Initialise the VelviNex session.
    ''' </summary>
    ''' <param name="theApplicationName">VelviNex application name.</param>
    ''' <param name="theUserId">Login user identifier.</param>
    ''' <param name="companyCode">VelviNex company to connect to, if null the user's allocated company code will be used.</param>
    ''' <param name="server">Server to attach to, if null defaults to the current machine.</param>
    ''' <param name="theDatabase">Database code.</param>
    ''' <param name="magic">Magic number (prevention of bypass of security).</param>
    ''' <param name="noAudit">Suppress session audit.</param>
    ''' <remarks></remarks>
    ''' <exception cref="MelretixOperationFailedException">Problem during initialisation.</exception>
    Private Sub Initialise(ByVal theApplicationName As String, ByVal theUserId As String, _
                           ByVal companyCode As String, ByVal server As String, ByVal theDatabase As String, ByVal magic As Integer, _
                           ByVal noAudit As Boolean) Implements IPSFSession.Initialise

        Dim oldDatabaseCode, oldCompanyCode As String
        Dim i As Integer

        If String.IsNullOrWhiteSpace(theUserId) Then
            Throw New MelretixInvalidArgumentException("userId")
        End If

        If String.IsNullOrWhiteSpace(server) Then
            server = Environment.MachineName
        End If
        If String.IsNullOrWhiteSpace(theDatabase) Then
            Throw New MelretixInvalidArgumentException("database")
        End If

        _sessionId = Guid.NewGuid()

        Dim exception As MelretixExceptionBase = Nothing
        _companyTitle = String.Empty
        _loggedUserId = String.Empty
        _loggedUserIdentifier = Integer.MinValue
        _isUserValid = False
        _userGroup = String.Empty
        _startTime = Date.Now
        _appMode = AppModes.APPMODE_ACC
        _machineName = String.Empty
        _isWindowsUser = TriState.UseDefault
        _isSupAdmin = False

        oldDatabaseCode = _database ' needed to detect whether database is changing
        oldCompanyCode = _company

        Me.ResetCachedDatabaseData()

        For i = _defaultTimeouts.GetLowerBound(0) To _defaultTimeouts.GetUpperBound(0)
            _defaultTimeouts(i) = Integer.MinValue
        Next
        _queryTimeout = 30

        Try
            _applicationName = theApplicationName
            If String.IsNullOrWhiteSpace(_applicationName) Then
                _applicationName = "UNKNOWN"
            End If
            _userId = CUtils.StripDomain(theUserId)
            _userTitle = String.Empty

            _company = companyCode
            _companyId = Integer.MinValue
            _altCompanyId = Integer.MinValue

            _server = server

            _sqlServerVersion = String.Empty

            _database = theDatabase

            _isInitialised = False
            _serverExists = False

            ' if user cannot access server, get out.
            If (Not ServerExists(_server, 3)) Then
                exception = New MelretixOperationFailedException(MELRETIXErrors.FormatMessage(1034, _server))
            Else
                _serverExists = True
            End If

            If (exception Is Nothing) Then
                _isInitialised = True
                SetAdminMode(0)
                _isInitialised = False

                RebuildConnectionString((magic <> MagicNumber))
            End If

            If (exception Is Nothing) AndAlso _databaseVersion <> 600 AndAlso _databaseVersion <> 700 AndAlso _databaseId >= 0 Then
                exception = New MelretixOperationFailedException(MELRETIXErrors.FormatMessage(1035, _databaseVersion, 600))
            End If

            If (exception Is Nothing) AndAlso (Not noAudit) Then
                _auditLogons = AuditLogons(_server)
                _auditFailedLogons = AuditFailedLogons(_server)
            Else
                _auditLogons = False
                _auditFailedLogons = False
            End If

            ' Get user's actual id, then group from sql
            If (exception Is Nothing) Then
                If String.IsNullOrWhiteSpace(_userId) Then
                    _userId = CUtils.StripDomain(Environment.UserName)
                End If

                If Not UserExists(_server, _userId, False) Then
                    _userIdentifier = Integer.MinValue
                Else
                    _userIdentifier = GetUserId(_userId)
                End If
                If _userIdentifier < 0 Then
                    exception = New MelretixOperationFailedException(MELRETIXErrors.FormatMessage(1023, _userId))
                End If
            End If

            _isSupAdmin = (exception Is Nothing AndAlso String.Compare("SUPADMIN", _userId, StringComparison.OrdinalIgnoreCase) = 0)
            If (exception Is Nothing) Then
                If _isSupAdmin Then
                    _userGroup = "PSFADMIN"
                    _inAdminGroup = True
                    _isUserValid = True
                    _isSuperUser = False
                Else
                    _userGroup = GetUsersGroup(_server, _userId)
                    If Not String.IsNullOrWhiteSpace(_userGroup) Then
                        _isConnectionValid = True
                        _isUserValid = True
                    End If
                    If String.Compare(_userGroup, "PSFADMIN", StringComparison.OrdinalIgnoreCase) = 0 Then
                        _inAdminGroup = True
                    ElseIf String.Compare(_userGroup, "SUPERUSR", StringComparison.OrdinalIgnoreCase) = 0 Then
                        _isSuperUser = True
                    Else
                        _inAdminGroup = False
                        _isSuperUser = False
                    End If
                End If
            End If

            ' Get user's actual company
            If (exception Is Nothing) AndAlso String.IsNullOrWhiteSpace(_company) Then
                ' default the company.
                _company = GetUsersDefaultCompany(_server, _database, _applicationName, _userId, "MAIN")
                Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "MELRETIX Session Company defaulted to {0}", _company), TraceCategory)
            End If

            ' Now that we have an admin user, we can get access.
            If (exception Is Nothing) Then
                If _isSupAdmin Then
                    _allowedAccess = PSFALLOWED_ACCESS.PSFAA_FULL
                Else
                    _allowedAccess = GetAllowedAccess(_database, _company)
                End If
            Else
                _allowedAccess = PSFALLOWED_ACCESS.PSFAA_NOACCESS
            End If

            ' If the user has no access to just give up now.
            If (exception Is Nothing) AndAlso _allowedAccess = PSFALLOWED_ACCESS.PSFAA_NOACCESS Then
                exception = New MelretixSecurityException(MELRETIXErrors.FormatMessage(1021, _company, _database))
            End If

            If (exception Is Nothing) Then
                CheckForV7Database()
            End If

            If (exception Is Nothing) Then
                _isInitialised = True
                _queryTimeout = DefaultQueryTimeout(DEFAULT_TIMEOUT_TYPE.NormalTimeout)

                SetUserSetting("COMPANY", False, _company)

                ' only write a start record and notify that the database has changed if we successfully connected to SQL.
                SessionEvent(PSFSESSION_EVENT.PSFSE_START, String.Format(CultureInfo.InvariantCulture, "{0},{1}", ApplicationName, ActiveCompany))

                SessionEvent(PSFSESSION_EVENT.PSFSE_DATABASE, Nothing)

            End If
        Catch ex As Exception
            ' Save the exception for later, housekeeping first
            CUtils.TraceException(ex)

            ' we cannot connect for some reason.
            exception = New MelretixOperationFailedException(ex.Message)
        Finally
            RaiseEvent Initialised(Me, New SessionInitialisedEventArgs(_isInitialised, _database <> oldDatabaseCode, _company <> oldCompanyCode))
            RaisePropertyChangedEvent()
        End Try

        If (exception IsNot Nothing) Then
            Throw exception
        End If

    End Sub

    ''' <summary>
    ''' Test to see if this is either a V7 or a PSFV7 database and set the V7+ schema access level.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckForV7Database()
        Try
            Using sql As New MelretixSqlHelper(_database)
                ' Check to see if it matches the intersection of the two schemas.
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.SetLimit(1)
                sql.AddTable(String.Format("[{0}].INFORMATION_SCHEMA.COLUMNS", If(_database, String.Empty).Replace("]", "]]")))
                sql.AddField("1")
                sql.AddStatementPredicate("TABLE_NAME='M_DOCUMENT' AND DATA_TYPE='nvarchar'")

                ' find something that is typical in V700 but usually not in V7.
                MELRETIXNetDal.SuppressNVarCharUsage = (QueryDataItem_Integer(sql, Integer.MinValue) <> 1)

            End Using
        Catch ex As MelretixDataAccessLayerException
            CUtils.TraceException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the intercompany mode.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    Public ReadOnly Property InterCompanyMode() As INTERCOMPANY_MODE
        Get
            Return Me.InterCompanyMode2(String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Returns the intercompany mode for the active database.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InterCompanyMode1() As INTERCOMPANY_MODE Implements IPSFSession.InterCompanyMode
        Return InterCompanyMode
    End Function

    ''' <summary>
    ''' Returns the intercompany mode for the database.
    ''' </summary>
    ''' <param name="theDatabase">Database code.</param>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    Private Function InterCompanyMode2(ByVal theDatabase As String) As INTERCOMPANY_MODE Implements IPSFSession.InterCompanyMode
        If (String.IsNullOrWhiteSpace(theDatabase) OrElse theDatabase = ActiveDatabase) AndAlso _interCompanyMode <> INTERCOMPANY_MODE.Unknown Then
            Return _interCompanyMode
        End If

        If Not CheckInit() Then
            Return INTERCOMPANY_MODE.Unknown
        End If

        If String.IsNullOrWhiteSpace(theDatabase) Then
            theDatabase = ActiveDatabase
        End If

        Dim result As INTERCOMPANY_MODE
        Using db As IPSFBO_Params_Base = New PSFBO_Params_Base()
            db.SetSession(Me)

            result = CType(db.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_IC_COMMITMENTS, theDatabase), INTERCOMPANY_MODE)
        End Using
        If (theDatabase = ActiveDatabase) Then
            _interCompanyMode = result
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns true if the Event Engine is enabled.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property IsEventEngineEnabled() As Boolean Implements IPSFSession.IsEventEngineEnabled
        Get
            If _eventEngineEnabled = TriState.UseDefault Then
                If Not CheckInit() Then
                    Return False
                End If

                If MELRETIXNetSystem.IsEventEngineEnabled(_server, _database) Then
                    _eventEngineEnabled = TriState.True
                Else
                    _eventEngineEnabled = TriState.False
                End If
            End If
            Return _eventEngineEnabled = TriState.True
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the melretix session has been initialised.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsInitialised() As Boolean Implements IPSFSession.IsInitialised
        Get
            Return CheckInit()
        End Get
    End Property

    ''' <summary>
    ''' Test if the security for nominals is enabled, returning True if enabled.
    ''' </summary>
    ''' <param name="se">Type of entity</param>
    ''' <returns>True if security enabled, False otherwise.</returns>
    ''' <remarks></remarks>
    Private Function IsSecurityEnabled(ByVal se As SecurityEntity) As Boolean Implements IPSFSession.IsSecurityEnabled
        Return Me.IsSecurityEnabled(se, String.Empty)
    End Function

    ''' <summary>
    ''' Test if the security for the entity is enabled in the database/company for the session, 
    ''' returning True if enabled, False otherwise.
    ''' </summary>
    ''' <param name="se">Type of entity.</param>
    ''' <param name="theDatabase">Database</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>
    ''' Exceptions are ignored and false is returned.
    ''' </para>
    ''' </remarks>
    Private Function IsSecurityEnabled(ByVal se As SecurityEntity, ByVal theDatabase As String) As Boolean Implements IPSFSession.IsSecurityEnabled
        Dim numVal As Integer

        If String.IsNullOrWhiteSpace(theDatabase) Then
            theDatabase = ActiveDatabase
        End If

        If (theDatabase = _database) AndAlso (_enabledSecurity(CType(se, Integer)) <> TriState.UseDefault) Then
            Return (_enabledSecurity(CType(se, Integer)) = TriState.True)
        End If

        Try
            numVal = 1

            Using db As IPSFBO_Params_Base = New PSFBO_Params_Base()
                db.SetSession(Me)

                Select Case se
                    Case SecurityEntity.Nominals
                        numVal = db.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_USENOMINALSECURITY, theDatabase)

                        If (theDatabase = _database) Then
                            If (numVal <> 0) Then
                                _enabledSecurity(CType(SecurityEntity.Nominals, Integer)) = TriState.True
                            Else
                                _enabledSecurity(CType(SecurityEntity.Nominals, Integer)) = TriState.False
                            End If
                        End If

                    Case SecurityEntity.Ledgers, SecurityEntity.Accounts
                        numVal = db.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_LEDGERACCOUNTSECURITY, theDatabase)

                        If (theDatabase = _database) Then
                            If (numVal <> 0) Then
                                _enabledSecurity(CType(SecurityEntity.Ledgers, Integer)) = TriState.True
                                _enabledSecurity(CType(SecurityEntity.Accounts, Integer)) = TriState.True
                            Else
                                _enabledSecurity(CType(SecurityEntity.Ledgers, Integer)) = TriState.False
                                _enabledSecurity(CType(SecurityEntity.Accounts, Integer)) = TriState.False
                            End If
                        End If
                End Select
            End Using

            Return numVal <> 0
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Return the current logged user
    ''' </summary>
    ''' <value>Login user id.</value>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>
    ''' This is the user as they actually logged in. This property should not be used by the
    ''' core VelviNex code for most business operations.  Its primary purpose is to allow the 
    ''' session to track the real user when an administration user is using the session.
    ''' </para>
    ''' </remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Property LoggedUserId() As String Implements IPSFSession.LoggedUserId
        Get
            If Not String.IsNullOrWhiteSpace(_loggedUserId) Then
                Return _loggedUserId
            End If

            Return _userId
        End Get
        Set(value As String)
            If Not InAdminMode Then
                Throw New MelretixSecurityException(MELRETIXErrors.FormatMessage(1022))
            End If

            value = CUtils.StripDomain(value)
            If (value = UserId OrElse String.IsNullOrWhiteSpace(value)) Then
                _loggedUserId = value
                _loggedUserIdentifier = Integer.MinValue
                RaisePropertyChangedEvent("LoggedUserId", "LoggedUserIdentifier")
                Return
            End If

            If Not UserExists(ServerName, value, False) Then
                Throw New MelretixOperationFailedException(MELRETIXErrors.FormatMessage(1023, value))
            End If

            _loggedUserId = value
            _loggedUserIdentifier = GetUserId(value)

            RaisePropertyChangedEvent("LoggedUserId", "LoggedUserIdentifier")
        End Set
    End Property

    ''' <summary>
    ''' Return the logged user identifier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>
    ''' This is the user as they actually logged in. This property should not be used by the
    ''' core VelviNex code for most business operations.  Its primary purpose is to allow the 
    ''' session to track the real user when an administration user is using the session.
    ''' </para>
    ''' </remarks>
    Public ReadOnly Property LoggedUserIdentifier() As Integer Implements IPSFSession.LoggedUserIdentifier
        Get
            If String.IsNullOrWhiteSpace(_loggedUserId) Then
                Return UserIdentifier
            End If
            Return _loggedUserIdentifier
        End Get
    End Property

    ''' <summary>
    ''' Return the name of the machine we are on.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MachineName() As String Implements IPSFSession.MachineName
        Get
            If Not String.IsNullOrWhiteSpace(_machineName) Then
                Return _machineName
            End If
            Return Environment.MachineName
        End Get
        Set(ByVal value As String)
            If String.IsNullOrWhiteSpace(value) OrElse String.IsNullOrWhiteSpace(_machineName) Then
                _machineName = value
                RaisePropertyChangedEvent("MachineName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Return true if periods are to be handled by company.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property PeriodsByCompany() As Boolean
        Get
            Return Me.PeriodsByCompany2(String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Return true if periods are to be handled by company for the active database.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PeriodsByCompany1() As Boolean Implements IPSFSession.PeriodsByCompany
        Return PeriodsByCompany
    End Function

    ''' <summary>
    ''' Return true if periods are to be handled by company
    ''' </summary>
    ''' <param name="theDatabase">Database code.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>
    ''' In MELRETIX the period calendar was a database level setting - this mean that it applied to all 
    ''' companies in a given database.  This was inadequate for multi-tenanted installations, where
    ''' the different companies could be in different parts of the world and in different financial
    ''' year-ends etc.  This function should always return the correct value for the database or the
    ''' active company of the database.
    ''' </para>
    ''' </remarks>
    Private Function PeriodsByCompany2(ByVal theDatabase As String) As Boolean Implements IPSFSession.PeriodsByCompany
        If Not CheckInit() Then
            Throw New MelretixUninitialisedSessionException()
        End If
        If String.IsNullOrWhiteSpace(theDatabase) Then
            theDatabase = ActiveDatabase
        End If

        If (theDatabase = _database) AndAlso (_periodsByCompany <> TriState.UseDefault) Then
            Return (_periodsByCompany = TriState.True)
        End If

        Dim result As Boolean
        Using db As IPSFBO_Params_Base = New PSFBO_Params_Base()
            db.SetSession(Me)

            result = (db.GetNumericParam(PSFBO_Params_Base.MELRETIXNumericParams.PK_PERIODSBYCOMPANY, theDatabase) <> 0)
        End Using
        If (theDatabase = _database) Then
            If result Then
                _periodsByCompany = TriState.True
            Else
                _periodsByCompany = TriState.False
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Return True if the currencies are in commitment mode for the current database.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property CurrencyCommitment() As Boolean Implements IPSFSession.CurrencyCommitment
        Get
            Dim valueAsString As String

            If Not _currencyCommitment.HasValue Then
                valueAsString = Settings(ServerName, ActiveDatabase, "CURRENCIES", "COMMITMENTS", String.Empty, "")
                _currencyCommitment = CUtils.StrAsBoolean(valueAsString)
            End If

            Return _currencyCommitment.Value

        End Get
    End Property

    ''' <summary>
    ''' Return the standard query timeout in seconds.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property QueryTimeout() As Integer Implements IPSFSession.QueryTimeout
        Get
            Return _queryTimeout
        End Get
        Set(ByVal value As Integer)
            If (value <= 0) Then
                value = 20
            End If

            If (value <> _queryTimeout) Then
                _queryTimeout = value

                RaisePropertyChangedEvent("QueryTimeout")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Return true or false as to whether to use the table lock hint for WITH(NOLOCK) on queries.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReduceLocking() As Boolean Implements IPSFSession.ReduceLocking
        Get
            Return _reduceLocking
        End Get
        Set(ByVal value As Boolean)
            If (value <> _reduceLocking) Then
                _reduceLocking = value
                RaisePropertyChangedEvent("ReduceLocking")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clear any alternative database/company connection so the session uses its own database and company again.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetAltConnection() Implements IPSFSession.ResetAltConnection
        If _altConnectionSet Then
            _altConnectionSet = False
            _altDatabase = String.Empty
            _altDatabaseId = Integer.MinValue
            _altCompany = String.Empty
            _altCompanyId = Integer.MinValue

            RaisePropertyChangedEvent("ActiveDatabase", "ActiveDatabaseId", "ActiveCompany", "ActiveCompanyId")
        End If
    End Sub

    ''' <summary>
    ''' Return the current server name.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ServerName() As String Implements IPSFSession.ServerName
        Get
            Return _server
        End Get
    End Property

    ''' <summary>
    ''' Return the session unique identifier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SessionId() As Guid Implements IPSFSession.SessionId
        Get
            If _sessionId.Equals(Guid.Empty) Then
                _sessionId = Guid.NewGuid
            End If
            Return _sessionId
        End Get
    End Property

    ''' <summary>
    ''' Set the current session to admin mode.
    ''' </summary>
    ''' <param name="magic">Magic number associated with enabling admin mode.</param>
    ''' <returns>The current mode</returns>
    ''' <remarks></remarks>
    Private Function SetAdminMode(ByVal magic As Integer) As Boolean Implements IPSFSession.SetAdminMode
        If Not CheckInit() Then
            Throw New MelretixUninitialisedSessionException()
        End If

        If String.Compare(_userId, "PSFADMIN", StringComparison.OrdinalIgnoreCase) = 0 Then
            _isAdmin = True
            _inAdminGroup = True
        Else
            _isAdmin = False
            _inAdminGroup = (String.Compare(_userGroup, "PSFADMIN", StringComparison.OrdinalIgnoreCase) = 0)
        End If

        If Not _isAdmin AndAlso (magic = MagicNumber) Then
            _isAdmin = True
            _inAdminGroup = True
        End If
        Return _isAdmin
    End Function

    ''' <summary>
    ''' Change to an alternative database and company - taking into account the users current
    ''' access and the users default company for the new database.
    ''' </summary>
    ''' <param name="databaseCode">Database code.</param>
    ''' <param name="companyCode">Company code.</param>
    ''' <remarks></remarks>
    ''' <exception cref="MelretixSecurityException">The user does not have access to the current database and company.</exception>
    Private Sub SetAltConnection(ByVal databaseCode As String, ByVal companyCode As String) Implements IPSFSession.SetAltConnection
        If Not CheckInit() Then
            Throw New MelretixUninitialisedSessionException()
        End If

        If String.IsNullOrWhiteSpace(databaseCode) Then
            databaseCode = ActiveDatabase
        End If
        If String.IsNullOrWhiteSpace(companyCode) Then
            companyCode = GetUsersDefaultCompany(ServerName, databaseCode, ApplicationName, UserId, ActiveCompany)
        End If

        If _altConnectionSet AndAlso databaseCode = _altDatabase AndAlso companyCode = _altCompany Then
            Return
        End If

        If databaseCode = _database AndAlso companyCode = _company Then
            ResetAltConnection()
            Return
        End If

        Try
            _altConnectionSet = False

            ' Check security
            If (GetAllowedAccess(databaseCode, companyCode) = PSFALLOWED_ACCESS.PSFAA_NOACCESS) Then
                Throw New MelretixSecurityException(MELRETIXErrors.FormatMessage(1021, companyCode, databaseCode))
            End If

            _altCompany = companyCode
            _altCompanyId = Integer.MinValue
            If databaseCode <> _altDatabase Then

                _altDatabase = databaseCode
                If _altDatabase = _database Then
                    _altDatabaseId = _databaseId
                Else
                    ' Find out the db version.
                    GetDatabaseVersion(_server, _altDatabase, _altDatabaseId)
                End If
            End If

            _altConnectionSet = True
            If _altDatabase <> _database Then
                RaisePropertyChangedEvent("ActiveDatabase", "ActiveDatabaseId")
            End If
            RaisePropertyChangedEvent("ActiveCompany", "ActiveCompanyId")
        Catch ex As Exception
            CUtils.TraceException(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Return the SQL server engine edition.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' The edition of SQL Server installed on the server. This property allows application to easily identify which SQL Server 
    ''' edition is running. Valid return values are: Personal, Developer, Express, Personal, Standard, Enterprise.
    ''' </remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property SqlServerEdition() As String Implements IPSFSession.SqlServerEdition
        Get
            CheckSqlVersion()
            Return _sqlServerEdition
        End Get
    End Property

    ''' <summary>
    ''' Return the SQL server level.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' RTM          Latest version of SQL Server as released on physical media
    ''' QFE          Quick Fix Engineering/Patch/Hotfix release
    ''' SPn          Service Pack
    ''' </remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property SqlServerLevel() As String Implements IPSFSession.SqlServerLevel
        Get
            CheckSqlVersion()
            Return _sqlServerLevel
        End Get
    End Property

    ''' <summary>
    ''' Return the major sql server version
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property SqlServerMajorVersion() As Integer Implements IPSFSession.SqlServerMajorVersion
        Get
            CheckSqlVersion()
            Return _sqlMajorVersion
        End Get
    End Property

    ''' <summary>
    ''' Return the level 0 broken out version number in the form [major].[minor].[build].[QFE].
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property SqlServerVersion() As String Implements IPSFSession.SqlServerVersion
        Get
            CheckSqlVersion()
            Return _sqlServerVersion
        End Get
    End Property

    ''' <summary>
    ''' Return the version name of the sql server 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public ReadOnly Property SqlServerVersionName() As String Implements IPSFSession.SqlServerVersionName
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If

            Dim buffer(3) As Integer

            Dim i As Integer = 0
            Dim parts As String() = (SqlServerVersion).Split(".".ToCharArray())

            ' Get version segments as integers
            For Each part As String In parts
                buffer(i) = CUtils.StrAsInt(part, 0)
                i = i + 1
                If i > 3 Then Exit For
            Next

            Select Case buffer(0)
                Case 12 ' SQLServer 2014
                    If buffer(1) = 0 Then
                        Select Case buffer(2)
                            Case 2000 To 2370
                                Return "SQLServer 2014 RTM"
                            Case 1524 To 1999
                                Return "SQLServer 2014 CTP2"
                        End Select
                    End If
                    Return "SQLServer 2014"

                Case 11 ' SQLServer 2012
                    If buffer(1) = 0 Then
                        Select Case buffer(2)
                            Case 9120
                                Return "SQLServer 2014 CTP1"
                            Case 2845 To 9119
                                Return "SQLServer 2012 SP1"

                            Case 2100 To 2844
                                Return "SQLServer 2012 RTM"

                            Case 1913 To 2099
                                Return "SQLServer 2012 RC1"

                            Case 1750 To 1912
                                Return "SQLServer 2012 RC0"

                            Case 1440 To 1749
                                Return "SQLServer 2012 CTP3"

                            Case 1103 To 1439
                                Return "SQLServer 2012 CTP1"

                        End Select
                    End If
                    Return "SQLServer 2012"

                Case 10 ' SQLServer 2008
                    If buffer(1) = 0 Then
                        Select Case buffer(2)
                            Case 5500 To 5829
                                Return "SQLServer 2008 SP3"

                            Case 4000 To 5499
                                Return "SQLServer 2008 SP2"

                            Case 2531 To 3999
                                Return "SQLServer 2008 SP1"

                            Case 1600 To 1779
                                Return "SQLServer 2008 RTM"

                            Case 1300 To 1599
                                Return "SQLServer 2008 February CTP"

                            Case 1049 To 1299
                                Return "SQLServer 2008 July CTP (virtual server)"

                            Case 1019 To 1048
                                Return "SQLServer 2008 June CTP"

                            Case 0 To 1018
                                Return "SQLServer 2008 beta"

                        End Select

                    ElseIf buffer(1) = 50 Then
                        Select Case buffer(2)
                            Case 4000 To 4276
                                Return "SQLServer 2008 R2 SP2"

                            Case 2418 To 3999
                                Return "SQLServer 2008 R2 SP1"

                            Case 1600 To 2417
                                Return "SQLServer 2008 R2 RTM"

                            Case 0 To 1599
                                Return "SQLServer 2008 R2 RC0"

                        End Select

                        Return "SQLServer 2008 R2"
                    End If
                    Return "SQLServer 2008"

                Case 9 ' SQLServer 2005
                    If buffer(1) = 0 Then
                        Select Case buffer(2)
                            Case 4912 To 5324
                                Return "SQLServer 2005 SP4"

                            Case 4035 To 4911
                                Return "SQLServer 2005 SP3"

                            Case 3027 To 4034
                                Return "SQLServer 2005 SP2"

                            Case 2040 To 3026
                                Return "SQLServer 2005 SP1"

                            Case 2029 ' one of a small group between sp1
                                Return "SQLServer 2005 SP1 beta"

                            Case 1339 To 1561
                                Return "SQLServer 2005 RTM"

                            Case 951 To 1314
                                Return "SQLServer 2005 CTP"

                            Case 0 To 950
                                Return "SQLServer 2005 beta"

                        End Select
                    End If
                    Return "SQLServer 2005"

                Case 8, 80 ' SQL 2000
                    If buffer(1) = 0 Then
                        Select Case buffer(2)
                            Case 2039 To 2283
                                Return "SQLServer 2000 SP4"
                            Case 2026 To 2038
                                Return "SQLServer 2000 SP4 beta"

                            Case 760 To 2025
                                Return "SQLServer 2000 SP3"

                            Case 532 To 759
                                Return "SQLServer 2000 SP2"

                            Case 384 To 531
                                Return "SQLServer 2000 SP1"

                            Case 194 To 283
                                Return "SQLServer 2000 RTM"

                            Case 0 To 193
                                Return "SQLServer 2000 beta"

                        End Select
                    End If
                    Return "SQLServer 2000"

                Case 7
                    If buffer(1) = 0 Then
                        Select Case buffer(2)
                            Case 1063 To 1152
                                Return "SQLServer 7 SP4"

                            Case 961 To 1062
                                Return "SQLServer 7 SP3"

                            Case 835 To 960
                                Return "SQLServer 7 SP2"

                            Case 689 To 834
                                Return "SQLServer 7 SP1"

                            Case 623 To 688
                                Return "SQLServer 7 RTM"

                            Case 0 To 622
                                Return "SQLServer 7 beta"

                        End Select
                    End If
                    Return "SQLServer 7"

                Case Else
                    Return String.Format(CultureInfo.InvariantCulture, "{0} ({1})", MelretixResources.GetString("Unknown"), SqlServerVersion)

            End Select

        End Get
    End Property

    ''' <summary>
    ''' Check all database tables for illegal values in the fields
    ''' </summary>
    ''' <param name="autoFix">If true, then fix the problems that can be fixed.</param>
    ''' <remarks></remarks>
    Private Sub SystemCheck(ByVal autoFix As Boolean) Implements IPSFSession.SystemCheck
        MELRETIXNetSystem.SystemCheck(ServerName, autoFix)
    End Sub

    ''' <summary>
    ''' Undo the last use of a sequence number returning true if the sequence number has returned the previous value before undoing
    ''' the use of the sequence number.
    ''' </summary>
    ''' <param name="sequenceName">Sequence name.</param>
    ''' <param name="valueToUndo">Value that was returned as a sequence number.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' This function is required to undo the last use of a sequence number in update code where a failure in updating one part 
    ''' of the code in a BO means the sequence number is no longer required.  If the function does not return true there is a
    ''' problem with the consistency of the database and the operation should not proceed.
    ''' </remarks>
    Private Function UndoSequenceNum(ByVal sequenceName As String, ByVal valueToUndo As Integer) As Boolean Implements IPSFSession.UndoSequenceNum
        Return MELRETIXNetSystem.UndoSequenceNumber(ServerName, ActiveDatabase, sequenceName, valueToUndo)
    End Function

    ''' <summary>
    ''' Return the user's email address.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Property UserEmail() As String Implements IPSFSession.UserEmail
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If

            Using sql As New MelretixSqlHelper("PSFSYSTEM")
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.AddTable("[M_USER]")
                sql.AddField("[EMAILADDR]")
                sql.AddStatementPredicate("[ID]=" & sql.AddParameter(UserIdentifier))
                Return QueryDataItem_String(sql)
            End Using
        End Get
        Set(value As String)
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If

            Using sql As New MelretixSqlHelper("PSFSYSTEM")
                sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sql.AddTable("[M_USER]")
                sql.AddValue("[EMAILADDR]", sql.AddParameter(value))
                sql.AddStatementPredicate("[ID]=" & sql.AddParameter(Me.UserIdentifier))
                ExecQuery(sql)
            End Using
            RaisePropertyChangedEvent("UserEmail")
        End Set
    End Property

    ''' <summary>
    ''' Return the current user's usergroup unless overidden by admin or superuser mode.
    ''' </summary>
    ''' <value>usergroup code.</value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    Public ReadOnly Property UserGroup() As String Implements IPSFSession.UserGroup
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If

            If InAdminMode Then
                Return "PSFADMIN"
            ElseIf IsSuperUser Then
                Return "SUPERUSR"
            Else
                Return _userGroup
            End If
        End Get
    End Property

    ''' <summary>
    ''' Test if the current user has the specified security role.
    ''' </summary>
    ''' <param name="roleName">Role name.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>
    ''' MELRETIX Administrator and Super users have access to all roles.  All other users must be assigned
    ''' to the specific security role to show as having access.
    ''' </para>
    ''' </remarks>
    Private Function UserHasSecurityRole(ByVal roleName As String) As Boolean Implements IPSFSession.UserHasSecurityRole
        If String.IsNullOrWhiteSpace(roleName) OrElse InAdminMode Then
            Return True
        ElseIf IsSuperUser And (roleName <> "NO_ACCESS") Then
            Return True
        End If

        Return GetUsersSecurityRoles().Any(Function(r) String.Equals(r, roleName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Return the allocated user id.
    ''' </summary>
    ''' <value>TThe user id.</value>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>
    ''' This may return PSFADMIN if in admin mode and may not be the logged in user.  If you want the logged in user, use
    ''' the Me.loggedUserId property to access it instead.
    ''' </para>
    ''' </remarks>
    Public ReadOnly Property UserId() As String Implements IPSFSession.UserId
        Get
            If _isAdmin Then
                Return "PSFADMIN"
            Else
                Return _userId
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the allocated user identifier.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UserIdentifier() As Integer Implements IPSFSession.UserIdentifier
        Get
            Return _userIdentifier
        End Get
    End Property

    ''' <summary>
    ''' Return true if the current user is in the administrator group.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UserIsInAdminGroup() As Boolean Implements IPSFSession.UserIsInAdminGroup
        Get
            Return _inAdminGroup
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the current user has security role(s) assigned to them.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UserHasAnySecurityRoles() As Boolean Implements IPSFSession.UserHasAnySecurityRoles
        Get
            If (InAdminMode OrElse IsSuperUser) Then
                Return False
            Else
                Return (GetUsersSecurityRoles().Count <> 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return a set of the users current security roles.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUsersSecurityRoles() As IList(Of String) Implements IPSFSession.GetUsersSecurityRoles

        If _usersSecurityRoles Is Nothing Then
            _usersSecurityRoles = New List(Of String)

            If (Not InAdminMode AndAlso Not IsSuperUser) And CheckInit() Then

                Try
                    Using sql As New MelretixSqlHelper(ActiveDatabase)
                        sql.AddStatement()
                        sql.NoTableLocks = True
                        sql.AddTable("[M_USERGROUP_ROLES]")
                        sql.AddField("[ROLE_NAME]")
                        sql.AddStatementPredicate("[USERGROUP]=" & sql.AddParameter(UserGroup))

                        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me)
                            Using dr As IDalDataReader = dal.GetReader(sql)
                                Do While dr.Read()
                                    Dim s As String = CUtils.VarAsStr(dr.GetValue(0))

                                    If Not String.IsNullOrWhiteSpace(s) AndAlso Not String.Equals(s, "NO_ACCESS") Then
                                        _usersSecurityRoles.Add(s)
                                    End If
                                Loop
                            End Using
                        End Using
                    End Using

                Catch ex As Exception
                    CUtils.TraceException(ex)
                End Try
            End If
        End If

        Return New ReadOnlyCollection(Of String)(_usersSecurityRoles)
    End Function

    Private Function UserSetting(ByVal setting As String) As String Implements IPSFSession.UserSetting
        Return Me.UserSetting(setting, False, False)
    End Function
    Private Sub SetUserSetting(ByVal setting As String, ByVal value As String) Implements IPSFSession.SetUserSetting
        Me.SetUserSetting(setting, False, False, value)
    End Sub

    Private Function UserSetting(ByVal setting As String, ByVal [global] As Boolean) As String Implements IPSFSession.UserSetting
        Return Me.UserSetting(setting, [global], False)
    End Function
    Private Sub SetUserSetting(ByVal setting As String, ByVal [global] As Boolean, ByVal value As String) Implements IPSFSession.SetUserSetting
        Me.SetUserSetting(setting, [global], False, value)
    End Sub

    Private Function UserSetting(ByVal setting As String, ByVal [global] As Boolean, ByVal companySpecific As Boolean) As String Implements IPSFSession.UserSetting
        Return Me.UserSetting(setting, Nothing, [global], companySpecific)
    End Function
    Private Sub SetUserSetting(ByVal setting As String, ByVal [global] As Boolean, ByVal companySpecific As Boolean, ByVal value As String) Implements IPSFSession.SetUserSetting
        Me.SetUserSetting(setting, Nothing, [global], companySpecific, value)
    End Sub

    ''' <summary>
    ''' Return the specific user setting for the specified section.
    ''' </summary>
    ''' <param name="setting">Setting to return.</param>
    ''' <param name="settingClass">Setting class.</param>
    ''' <param name="global">If True returns a global setting otherwise a database specific settting.</param>
    ''' <param name="companySpecific">If a database specific setting, the specific setting is for the current company only
    ''' if True, otherwise the setting applies to all the companies in the database.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' If section is blank the GLOBAL section will be searched for the setting.
    ''' </remarks>
    Public Function UserSetting(ByVal setting As String, ByVal settingClass As String, ByVal [global] As Boolean, ByVal companySpecific As Boolean) As String Implements IPSFSession.UserSetting
        Dim databaseCode As String
        Dim companyCode As String

        If String.IsNullOrWhiteSpace(settingClass) Then
            settingClass = "GLOBAL"
        End If

        databaseCode = String.Empty
        companyCode = String.Empty
        If Not [global] Then
            databaseCode = ActiveDatabase
            If companySpecific Then
                companyCode = ActiveCompany
            End If
        End If

        Return MELRETIXNetSystem.Settings(_server, databaseCode, settingClass, setting, companyCode, _userId)
    End Function

    ''' <summary>
    ''' Save the user setting for the specified section.
    ''' </summary>
    ''' <param name="setting">Setting to save.</param>
    ''' <param name="settingClass">Setting class.</param>
    ''' <param name="global"> If True, saves a global setting otherwise will save a database specific settting.</param>
    ''' <param name="companySpecific"> If a database specific setting, saves the specific setting is for the current company only if True, otherwise the setting applies to all the companies in the database.</param>
    ''' <param name="value">Setting value.</param>
    ''' <remarks>
    ''' If section is blank the GLOBAL section will be used for the setting.
    ''' </remarks>
    Public Sub SetUserSetting(ByVal setting As String, ByVal settingClass As String, ByVal [global] As Boolean, ByVal companySpecific As Boolean, ByVal value As String) Implements IPSFSession.SetUserSetting
        Dim databaseCode As String
        Dim companyCode As String

        If String.IsNullOrWhiteSpace(settingClass) Then
            settingClass = "GLOBAL"
        End If

        databaseCode = String.Empty
        companyCode = String.Empty
        If Not [global] Then
            databaseCode = ActiveDatabase
            If companySpecific Then
                companyCode = ActiveCompany
            End If
        End If

        MELRETIXNetSystem.SetSettings(_server, databaseCode, settingClass, setting, companyCode, _userId, value)
    End Sub

    ''' <summary>
    ''' Return the current user's descriptive title.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    Public Property UserTitle() As String Implements IPSFSession.UserTitle
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If

            If _isAdmin Then
                Return "VelviNex Administrator"
            ElseIf _isSupAdmin Then
                Return "VelviNex Support"
            Else

                If String.IsNullOrWhiteSpace(_userTitle) Then
                    Try
                        Using sql As New MelretixSqlHelper("PSFSYSTEM")
                            sql.AddStatement()
                            sql.NoTableLocks = True
                            sql.SetLimit(1)
                            sql.AddTable("[M_USER]")
                            sql.AddField("[TITLE]")
                            sql.AddStatementPredicate("[ID]=" & sql.AddParameter(_userIdentifier))
                            _userTitle = QueryDataItem_String(sql)
                        End Using
                    Catch ex As Exception
                        CUtils.TraceException(ex)
                    End Try
                End If
                Return _userTitle
            End If
        End Get
        Set(ByVal value As String)
            If (Not CheckInit()) Then
                Throw New MelretixUninitialisedSessionException()
            End If
            If Not AllowedToUpdate Then
                Throw New MelretixSecurityException(MELRETIXErrors.FormatMessage(1033))
            End If
            If _isAdmin Then
                value = "VelviNex Administrator"
            End If

            _userTitle = value
            If (String.IsNullOrWhiteSpace(_userTitle)) Then
                _userTitle = _userId
            End If

            MELRETIXNetSystem.ChangeUserTitle(_server, _userId, _userTitle)
            RaisePropertyChangedEvent("UserTitle")
        End Set
    End Property

    ''' <summary>
    ''' Returns true if the login user is a valid user in VelviNex and is in a defined user group.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UserValid() As Boolean Implements IPSFSession.UserValid
        Get
            If _isInitialised AndAlso Not _isUserValid Then
                ' Not permanently invalid yet.
                If Not String.IsNullOrWhiteSpace(UserGroup) Then
                    _isUserValid = True
                End If
                If Not _isUserValid Then
                    SessionEvent(PSFSESSION_EVENT.PSFSE_LOGINFAIL, Nothing)
                End If
            End If

            Return _isInitialised And _isUserValid
        End Get
    End Property

    ''' <summary>
    ''' Return true if tax is required.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <exception cref="MelretixUninitialisedSessionException">The session has not been initialised.</exception>
    ''' <remarks></remarks>
    Public Property UseTax() As Boolean Implements IPSFSession.UseTax
        Get
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If

            If _useTax = TriState.UseDefault Then

                Using sql As New MelretixSqlHelper(_database)
                    sql.NoTableLocks = True
                    sql.SetLimit(1)
                    sql.AddTable("[M_COMPANY]")
                    sql.AddField("[USE_TAX]")
                    If _companyId <> Integer.MinValue Then
                        sql.AddStatementPredicate("[ID]=" & sql.AddParameter(_companyId))
                    Else
                        sql.AddStatementPredicate("[COMPANYCODE]=" & sql.AddParameter(_company))
                    End If
                    If QueryDataItem_Integer(sql, 0) = 1 Then
                        _useTax = TriState.True
                    Else
                        _useTax = TriState.False
                    End If
                End Using
            End If

            If _useTax = TriState.True Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value AndAlso _useTax = TriState.True OrElse Not value AndAlso _useTax = TriState.False Then Exit Property
            If Not CheckInit() Then
                Throw New MelretixUninitialisedSessionException()
            End If

            Using sql As New MelretixSqlHelper(_database)
                sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sql.AddTable("[M_COMPANY]")

                sql.AddValue("[USE_TAX]", sql.AddParameter(CInt(IIf(value, 1, 0))))

                If _companyId <> Integer.MinValue Then
                    sql.AddStatementPredicate("[ID]=" & sql.AddParameter(_companyId))
                Else
                    sql.AddStatementPredicate("[COMPANYCODE]=" & sql.AddParameter(_company))
                End If
                If ExecQuery(sql) <> 0 Then
                    If value Then
                        _useTax = TriState.True
                    Else
                        _useTax = TriState.False
                    End If
                End If
            End Using
            RaisePropertyChangedEvent("UseTax")
        End Set
    End Property

    ''' <summary>
    ''' Compare the password supplied with the password on file for the current user.
    ''' </summary>
    ''' <param name="password">Current User password to be checked.</param>
    ''' <returns> 0 If the password does not match </returns>
    ''' <remarks></remarks>
    Private Overloads Function ValidateUserPassword(ByVal password As String) As Integer Implements IPSFSession.ValidateUserPassword
        Return ValidateUserPassword(password, _userId)
    End Function

    ''' <summary>
    ''' Compare the password supplied with the password on file for this user.
    ''' </summary>
    ''' <param name="password">User password.</param>
    ''' <param name="user">User identifier.</param>
    ''' <returns> 0 If the password does not match </returns>
    ''' <remarks></remarks>
    Private Overloads Function ValidateUserPassword(ByVal password As String, ByVal user As String) As Integer Implements IPSFSession.ValidateUserPassword
        If String.IsNullOrWhiteSpace(user) Then
            user = _userId
        End If
        Return MELRETIXNetSystem.ValidateUserPassword(_server, user, password)
    End Function

    ''' <summary>
    ''' Return True if the current user is a windows authenticated user.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property WindowsAuthenticated() As Boolean Implements IPSFSession.WindowsAuthenticated
        Get
            If Not CheckInit() Then
                Return False
            End If
            If _isWindowsUser = TriState.UseDefault Then
                If MELRETIXNetSystem.UserIsWA(ServerName, UserId) Then
                    _isWindowsUser = TriState.True
                Else
                    _isWindowsUser = TriState.False
                End If
            End If
            Return _isWindowsUser = TriState.True
        End Get
    End Property

#End Region

#Region "Methods & functions"

    ''' <summary>
    ''' Return a 2-part secure code in the form of [delimited expiry-datetime]|[SHA256-hash of datetime ticks and userid] for the
    ''' current user and session.
    ''' </summary>
    ''' <param name="expirySeconds">Time token is valid for.  A maximum value of two minutes is accepted.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSecurityToken(Optional ByVal expirySeconds As Integer = 60) As String Implements IPSFSession.GetSecurityToken
        If expirySeconds > 120 Then
            expirySeconds = 120
        End If

        Dim d As Date
        Dim t As String
        Dim s As String

        d = Date.Now.AddSeconds(expirySeconds)
        t = CUtils.CreateSHA256Hash(d.Ticks.ToString(CultureInfo.InvariantCulture) & UserId)
        s = String.Format("{0:O}|{1}", d, t)

        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(s))
    End Function

    ''' <summary>
    ''' Attempt to validate the supplied security token.
    ''' </summary>
    ''' <param name="rawToken">The token returned from GetSecurityToken() in this session.</param>
    ''' <param name="userId">The user id associated with the token.</param>
    ''' <returns>ValidToken if the authentication succeeded, NotToken if rawToken is not a valid token, 
    ''' or InvalidToken if the token has expired or did not authenticate correctly.</returns>
    ''' <remarks></remarks>
    Public Shared Function ValidateSecurityToken(ByVal rawToken As String, ByVal userId As String) As SecurityTokenValidationResult
        If String.IsNullOrWhiteSpace(rawToken) OrElse (rawToken.Length < 130) Then
            Return SecurityTokenValidationResult.NotToken
        End If

        Try
            Dim x As String
            Dim t As String()
            Dim d As Date
            Dim s As String

            x = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(rawToken))
            t = x.Split("|".ToCharArray)
            If (t.Length <> 2) Then
                Return SecurityTokenValidationResult.NotToken
            End If
            d = Date.Parse(t(0), CultureInfo.InvariantCulture)

            If (Date.Now > d) Then
                Return SecurityTokenValidationResult.InvalidToken
            End If
            s = CUtils.CreateSHA256Hash(d.Ticks.ToString(CultureInfo.InvariantCulture) & userId)

            Return If(String.Equals(s, t(1), StringComparison.Ordinal), SecurityTokenValidationResult.ValidToken, SecurityTokenValidationResult.InvalidToken)
        Catch ex As Exception
            CUtils.TraceException(ex)
            Return SecurityTokenValidationResult.NotToken
        End Try
    End Function

    ''' <summary>
    ''' Raised when the application mode changes.
    ''' </summary>
    Public Event ApplicationModeChanged As EventHandler(Of SessionApplicationModeChangedEventArgs) Implements IPSFSession.ApplicationModeChanged

    ''' <summary>
    ''' Raised when the database or company connection changes.
    ''' </summary>
    Public Event ConnectionChanged As EventHandler(Of SessionConnectionEventArgs) Implements IPSFSession.ConnectionChanged

    ''' <summary>
    ''' Raised when the session ends.
    ''' </summary>
    Public Event Ended As EventHandler Implements IPSFSession.Ended

    ''' <summary>
    ''' Raised when the session has been initialised.
    ''' </summary>
    Public Event Initialised As EventHandler(Of SessionInitialisedEventArgs) Implements IPSFSession.Initialised

#Region "IDisposable Support"

    ''' <summary>
    ''' Public implementation of Dispose pattern callable by consumers.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Dispose the session through the session interface.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Dispose_Session() Implements IPSFSession.Dispose
        Dispose()
    End Sub

    ''' <summary>
    ''' Protected implementation of Dispose pattern for IPSFSession callable by consumers.
    ''' </summary>
    ''' <param name="disposing">Bool varible to support the dispose statement.</param>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _isDisposed Then
            Cleanup(True)
            _isDisposed = True
        End If
    End Sub

#End Region

#Region "Implementation of methods and functions"

    ''' <summary>
    ''' Cleanup the session properties.
    ''' </summary>
    ''' <param name="fullRelease"></param>
    ''' <remarks></remarks>
    Private Sub Cleanup(ByVal fullRelease As Boolean)
        ResetCachedDatabaseData()
        _isInitialised = False
        _reduceLocking = False
        _userId = String.Empty
        _userIdentifier = Integer.MinValue
        _userTitle = String.Empty

        _userGroup = String.Empty
        _groupAccessLevel = Integer.MinValue

        _server = String.Empty
        _sqlServerVersion = String.Empty
        _sqlMajorVersion = 0
        _serverExists = False
        _database = String.Empty

        _applicationName = "UNKNOWN"
        _isWindowsUser = TriState.UseDefault
        _databaseVersion = Integer.MinValue
        _databaseId = Integer.MinValue
        _databaseTitle = String.Empty

        _company = "X"
        _companyId = Integer.MinValue
        _companyTitle = String.Empty
        _altCompanyId = Integer.MinValue

        _loggedUserId = String.Empty
        _loggedUserIdentifier = Integer.MinValue

        _isConnectionValid = False
        _isUserValid = False
        _isAdmin = False
        _inAdminGroup = False
        _useTax = TriState.UseDefault
        _allowedAccess = PSFALLOWED_ACCESS.PSFAA_NOTSET

        If (fullRelease) Then
            _dbConnectionString = "NOCONNECTION!"
        End If
        _altConnectionSet = False
        _altDatabase = String.Empty
        _altCompany = String.Empty
        _altDatabaseId = Integer.MinValue
        _periodsByCompany = TriState.UseDefault
        _currencyCommitment = Nothing
        _inhibitChange = Integer.MinValue
        _startTime = Date.Now
        _appMode = AppModes.APPMODE_ACC
        _eventEngineEnabled = TriState.UseDefault
        _homeCurrency = String.Empty

        RaisePropertyChangedEvent()
    End Sub

    ''' <summary>
    ''' Check that the session has been initialised and that there is a connection to the database.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckInit() As Boolean
        If Not _isInitialised Then
            Return False
        End If
        If Not _serverExists Then
            _userGroup = String.Empty
            _inAdminGroup = False
            _isSuperUser = False
            _groupAccessLevel = 0
            _isConnectionValid = False

            Return True
        End If
        Try
            If String.IsNullOrWhiteSpace(_userGroup) Then
                _userGroup = MELRETIXNetSystem.GetUsersGroup(_server, _userId)
                If Not String.IsNullOrWhiteSpace(_userGroup) Then
                    _isConnectionValid = True
                    _isUserValid = True
                End If
                If String.Compare(_userGroup, "PSFADMIN", StringComparison.OrdinalIgnoreCase) = 0 Then
                    _inAdminGroup = True
                    _groupAccessLevel = 9
                ElseIf String.Compare(_userGroup, "SUPERUSR", StringComparison.OrdinalIgnoreCase) = 0 Then
                    _isSuperUser = True
                Else
                    _inAdminGroup = False
                    _isSuperUser = False
                End If
            End If
            If _groupAccessLevel < 0 Then
                _groupAccessLevel = MELRETIXNetSystem.GetGroupAccessLevel(_server, _database, _applicationName, _userGroup, _company)
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Execute the query and return the single resulting value as a string.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function QueryDataItem_String(ByVal sql As MelretixSqlHelper) As String
        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me)
            Return CUtils.VarAsStr(dal.ExecScalarQuery(sql, False))
        End Using
    End Function

    ''' <summary>
    ''' Execute the query and return the single resulting value as an integer, or the default value.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function QueryDataItem_Integer(ByVal sql As MelretixSqlHelper, ByVal defaultValue As Integer) As Integer
        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me)
            Return CUtils.VarAsInt(dal.ExecScalarQuery(sql, False), defaultValue)
        End Using
    End Function

    ''' <summary>
    ''' Change/Update one or more records and return the number of records affected.
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ExecQuery(ByVal sql As MelretixSqlHelper) As Integer
        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me)
            Return dal.ExecQuery(sql, False)
        End Using
    End Function

    ''' <summary>
    ''' Rebuild the connection string for the current login user.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RebuildConnectionString(ByVal scramble As Boolean)
        If (Not scramble) Then
            _dbConnectionString = MELRETIXNetSystem.___ConnectionString(_server)
            _databaseVersion = GetDatabaseVersion(_server, _database, _databaseId)
        Else
            _dbConnectionString = "User Id=INVALID; Data Source=.; Initial Catalog=INVALID; Application Name=INVALID; Password=INVALID;"
            _databaseVersion = Integer.MinValue
        End If
        ResetAltConnection()
    End Sub

    ''' <summary>
    ''' Determine the user identifier and return it if the user exists, otherwise
    ''' return MinValue.
    ''' </summary>
    ''' <param name="theUserId">User identifier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetUserId(ByVal theUserId As String) As Integer
        Dim userReferenceNum As Integer = Integer.MinValue
        Try
            Using sql As New MelretixSqlHelper("PSFSYSTEM")
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.SetLimit(1)
                sql.AddTable("[M_USER]")
                sql.AddField("[ID]")
                sql.AddStatementPredicate("[USERID]=" & sql.AddParameter(theUserId))
                userReferenceNum = QueryDataItem_Integer(sql, Integer.MinValue)
            End Using
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        Return userReferenceNum
    End Function

    ''' <summary>
    ''' Return an enum defining the security access for the combination of company and databaseto
    ''' the current session.
    ''' </summary>
    ''' <param name="theDatabase">Database code.</param>
    ''' <param name="theCompany">Company code.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAllowedAccess(ByVal theDatabase As String, ByVal theCompany As String) As PSFALLOWED_ACCESS
        Return MELRETIXNetSystem.GetAllowedAccess(_server, theDatabase, _applicationName, _userGroup, theCompany)
    End Function

    ''' <summary>
    ''' Log the event in the audit logs if login and/or logout auditing has been set in the config file.
    ''' </summary>
    ''' <param name="eventType">Event type.</param>
    ''' <param name="extraInfomation">Extra information to save.</param>
    ''' <remarks></remarks>
    Private Sub SessionEvent(ByVal eventType As PSFSESSION_EVENT, ByVal extraInfomation As String)
        If String.IsNullOrWhiteSpace(_server) Then
            ' if the server is no longer defined then trying to log an event to the server fails!
            Return
        End If

        If (_auditLogons OrElse (eventType <> PSFSESSION_EVENT.PSFSE_START AndAlso eventType <> PSFSESSION_EVENT.PSFSE_END AndAlso eventType <> PSFSESSION_EVENT.PSFSE_DATABASE)) Then
            If (_auditFailedLogons OrElse eventType <> PSFSESSION_EVENT.PSFSE_LOGINFAIL) Then
                If (Not String.IsNullOrEmpty(extraInfomation)) Then
                    extraInfomation = extraInfomation.Trim
                    If (extraInfomation.Length > 128) Then
                        extraInfomation = extraInfomation.Substring(0, 128)
                    End If
                End If

                Try
                    Using sql As New MelretixSqlHelper("PSFAUDIT")
                        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

                        sql.AddTable("[MELRETIX_AUDITUSER]")
                        sql.AddValue("[DATABASE]", sql.AddParameter(ActiveDatabase))
                        sql.AddValue("[EVENTTIME]", sql.AddParameter(Date.Now, True))
                        sql.AddValue("[SESSIONID]", sql.AddParameter(SessionId))
                        sql.AddValue("[ACTION]", sql.AddParameter(CInt(eventType)))
                        sql.AddValue("[CLIENT]", sql.AddParameter(MachineName))
                        sql.AddValue("[USERID]", sql.AddParameterN(_userId))

                        sql.AddValue("[GROUPID]", sql.AddParameterN(_userGroup))

                        sql.AddValue("[EXTRA]", sql.AddParameterN(extraInfomation))

                        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me)
                            dal.ExecQuery(sql)
                        End Using
                    End Using
                Catch ex As Exception
                    CUtils.TraceException(ex)
                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' Write a customisable audit entry
    ''' </summary>
    ''' <param name="message">Audit message</param>
    ''' <remarks>
    ''' This method should only be used to write custom audit entries into the logs.
    ''' The entries are put into the database as PSFSESSION_EVENT.PSFSE_INFORMATIONAL.
    ''' </remarks>
    Private Sub InformationalAudit(ByVal message As String) Implements IPSFSession.InformationalAudit
        SessionEvent(PSFSESSION_EVENT.PSFSE_INFORMATIONAL, message)
    End Sub

    ''' <summary>
    ''' Check the version of SQL Server.
    ''' </summary>
    ''' <remarks>SQL Server Edition determines both features and/or size limits.</remarks>
    Private Sub CheckSqlVersion()
        If String.IsNullOrWhiteSpace(_sqlServerVersion) Then
            _sqlServerLevel = String.Empty
            _sqlServerEdition = String.Empty
            _sqlMajorVersion = 0

            If Not CheckInit() Then
                Return
            End If
            Try
                Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me)
                    ' Try the server properties first.
                    Try
                        Using dr As IDalDataReader = dal.GetReader("SELECT  SERVERPROPERTY('productversion'), SERVERPROPERTY ('productlevel'), SERVERPROPERTY ('edition')")
                            If dr.Read Then
                                _sqlServerVersion = dr.GetString(0).Trim
                                _sqlServerLevel = dr.GetString(1).Trim
                                _sqlServerEdition = dr.GetString(2).Trim
                            End If
                        End Using
                        Return
                    Catch ex As Exception
                        CUtils.TraceException(ex)
                    End Try

                    ' Fall back to parsing @@VERSION.
                    Try
                        Dim version As String = CUtils.VarAsStr(dal.ExecScalarQuery("SELECT @@VERSION"))
                        _sqlServerVersion = version.Substring(version.IndexOf("-"c) + 1).Trim
                        _sqlServerVersion = _sqlServerVersion.Substring(0, _sqlServerVersion.IndexOf(" "c))
                        _sqlServerLevel = "?"
                        _sqlServerEdition = "?"
                        Return
                    Catch ex As Exception
                        CUtils.TraceException(ex)
                    End Try
                End Using
            Finally
                If Not String.IsNullOrWhiteSpace(_sqlServerVersion) Then
                    _sqlMajorVersion = CUtils.VarAsInt(_sqlServerVersion.Split("."c)(0))
                Else
                    _sqlMajorVersion = 0
                End If
            End Try

            _sqlServerLevel = "Unknown"
        End If
    End Sub

    ''' <summary>
    ''' Reset the cached version of database specific settings for the current session.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetCachedDatabaseData()
        _groupAccessLevel = -1

        _useTax = TriState.UseDefault

        _eventEngineEnabled = TriState.UseDefault
        _homeCurrency = String.Empty
        _companyTitle = String.Empty
        _companyId = Integer.MinValue
        _databaseTitle = String.Empty
        _periodsByCompany = TriState.UseDefault
        _currencyCommitment = Nothing
        _inhibitChange = Integer.MinValue
        _interCompanyMode = INTERCOMPANY_MODE.Unknown

        For i As Integer = 0 To _enabledSecurity.Length - 1
            _enabledSecurity(i) = TriState.UseDefault
        Next
        _usersSecurityRoles = Nothing
    End Sub

#End Region

#End Region

#Region "Implementation of INotifyPropertyChanged"

    Private Sub RaisePropertyChangedEvent(ByVal ParamArray propertyName() As String)
        If (propertyName.Length = 0) Then
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(String.Empty))
        Else
            For Each p As String In propertyName
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(p))
            Next
        End If
    End Sub
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

End Class
