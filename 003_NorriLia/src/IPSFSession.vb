#Region " IMPORTS "


Imports MELRETIXNetSystem

#End Region

#Region "IPSF SESSION"

''' <summary>
''' MelretixNet - Iterim version of Session Inteface for Account Move & Create
''' </summary>
Public Interface IPSFSession
    ReadOnly Property ActiveCompany() As String
    ReadOnly Property ActiveCompanyId() As Integer
    ReadOnly Property ActiveDatabase() As String
    ReadOnly Property ActiveDatabaseId() As Integer
    ReadOnly Property AllowedAccess() As PSFALLOWED_ACCESS

    ReadOnly Property AllowedToUpdate() As Boolean

    ReadOnly Property ApplicationName() As String
    Property AppMode() As AppModes

    Sub ChangeConnection(ByVal databaseCode As String, ByVal companyCode As String)

    ''' <summary>
    ''' The second overload takes the database to check explicitly. The same single and
    ''' database-taking pattern repeats for InterCompanyMode, IsSecurityEnabled and
    ''' PeriodsByCompany.
    ''' </summary>
    Function ChangeInhibited(ByVal changeType As MELRETIXNetSession.InhibitedChangeType) As Boolean
    Function ChangeInhibited(ByVal changeType As MELRETIXNetSession.InhibitedChangeType, ByVal database As String) As Boolean

    Sub ChangeUserPassword(ByVal oldPassword As String, ByVal newPassword As String)

    ReadOnly Property Company() As String
    ReadOnly Property CompanyId() As Integer
    ReadOnly Property CompanyList() As DataSet

    ReadOnly Property CompanyTitle() As String
    ReadOnly Property ConnectionValid() As Boolean
    ReadOnly Property CurrencyCommitment() As Boolean
    Function [Database]() As String
    Function [Database]( _
           ByVal id As Integer _
       ) As String
    ReadOnly Property DatabaseId() As Integer
    ReadOnly Property DatabaseList() As DataSet
    ReadOnly Property DatabaseTitle() As String

    ReadOnly Property DatabaseVersion() As Integer

    Function DefaultQueryTimeout( _
       ByVal timeoutType As MELRETIXNetSession.DEFAULT_TIMEOUT_TYPE _
   ) As Integer

    ''' <summary>
    ''' Dispose is declared as a plain member and the interface does not inherit IDisposable, so
    ''' a Using block cannot take an IPSFSession variable. Call Dispose explicitly.
    ''' </summary>
    Sub Dispose()

    ReadOnly Property Duration() As String
    ReadOnly Property DbConnectionString() As String


    Sub EndSession(ByVal reason As SessionEndReason)
    Sub EndSession()

    ''' <summary>
    ''' Get the next sequence number for a specific sequence
    ''' </summary>
    ''' <param name="sequenceName">The name of the sequence to get the next number from</param>
    ''' <returns>Integer - The next available sequence number</returns>
    ''' <remarks>
    ''' Every sequence name has a corresponding record in the 
    ''' local or system Numbers table (NumberingTable).<para/>
    ''' Every sequence may also have associated formatting. Formats<para/>
    ''' are used to generate sequence numbers from a template.<para/>
    ''' Both indexes must be updated in the event of a machine/system/<para/>
    ''' application crash so that users (and products) may continue to<para/>
    ''' get the next available numbers. Formatted sequences are therefore<para/>
    ''' updated in an order which means that a machine crash at any point<para/>
    ''' will result in an increment for the sequence if not the format name<para/>
    ''' e.g say we are getting the next available invoice numbers for a company.<para/>
    ''' This can either be purely numeric e.g SIN is currently 10000<para/>
    ''' So the next invoice number will be 10000 and will be incremented to<para/>
    ''' 10001. We could alternatively use the formating option to generate a<para/>
    ''' reference format that is invoice year, like this: 07000001<para/>
    ''' Here we have a sequence name = SINYEARLY with a value of 1 and we generate<para/>
    ''' a reference from the format named SIN. The two together form a different<para/>
    ''' number each time its asked for.<para/>
    ''' If a machine crashes producing a reference number the sequence should always<para/>
    ''' increment and the reference should always increment. If a machine crash happens<para/>
    ''' while reference is being generated it will return a reference based on the last<para/>
    ''' good value of the sequence. In this example 08000001. Since the sequence is<para/>
    ''' always incrememted, the next number requested will return the following<para/>
    ''' 08000002, which is then used to duly genrate the next reference. Therefore<para/>
    ''' a reference number was not used, but at least no reference was returned that<para/>
    ''' was already used.</remarks>
    Function GetSequenceNum(ByVal sequenceName As String) As Integer

    ReadOnly Property GroupAccessLevel() As Integer
    ReadOnly Property HomeCurrency() As String
    ReadOnly Property InAdminMode() As Boolean
    ReadOnly Property IsSuperUser() As Boolean

    Sub InformationalAudit(ByVal message As String)

    ''' <summary>
    ''' Initialise receives the application, user, company, server and database in one call.
    ''' IsInitialised reports whether this has happened.
    ''' </summary>
    Sub Initialise( _
       ByVal theApplicationName As String, _
       ByVal theUserId As String, _
       ByVal companyCode As String, _
       ByVal server As String, _
       ByVal database As String, _
       ByVal magic As Integer, _
       ByVal noAudit As Boolean _
   )

    Function InterCompanyMode() As MELRETIXNetSession.INTERCOMPANY_MODE
    Function InterCompanyMode(ByVal database As String) As MELRETIXNetSession.INTERCOMPANY_MODE
    ReadOnly Property IsEventEngineEnabled() As Boolean
    ReadOnly Property IsInitialised() As Boolean
    Function IsSecurityEnabled(ByVal se As MELRETIXNetSession.SecurityEntity) As Boolean
    Function IsSecurityEnabled(ByVal se As MELRETIXNetSession.SecurityEntity, ByVal database As String) As Boolean

    ''' <summary>
    ''' LoggedUserId is settable while UserId is read-only. They are separate members, so do not
    ''' assume that setting one changes the other.
    ''' </summary>
    Property LoggedUserId() As String
    ReadOnly Property LoggedUserIdentifier() As Integer
    Property MachineName() As String

    Function PeriodsByCompany() As Boolean
    Function PeriodsByCompany(ByVal database As String) As Boolean
    Property QueryTimeout() As Integer

    Property ReduceLocking() As Boolean

    Sub ResetAltConnection()

    ReadOnly Property ServerName() As String
    ReadOnly Property SessionId() As Guid

    ''' <summary>
    ''' The outcome is returned as a Boolean, so callers must check it before relying on admin
    ''' mode. InAdminMode reports the current state.
    ''' </summary>
    Function SetAdminMode(ByVal magic As Integer) As Boolean
    ''' <summary>
    ''' SetAltConnection and ResetAltConnection sit alongside ChangeConnection.
    ''' ConnectionChanged is the event declared for connection changes.
    ''' </summary>
    Sub SetAltConnection(ByVal databaseCode As String, ByVal companyCode As String)
    ReadOnly Property SqlServerEdition() As String
    ReadOnly Property SqlServerLevel() As String
    ReadOnly Property SqlServerMajorVersion() As Integer
    ReadOnly Property SqlServerVersion() As String
    ReadOnly Property SqlServerVersionName() As String

    Sub SystemCheck(ByVal autoFix As Boolean)

    ''' <summary>
    ''' This undoes a sequence value by name and value and reports the outcome as a Boolean, so
    ''' callers must check the result.
    ''' </summary>
    Function UndoSequenceNum( _
       ByVal sequenceName As String, _
       ByVal valueToUndo As Integer _
   ) As Boolean

    Property UserEmail() As String
    ReadOnly Property UserGroup() As String

    Function UserHasSecurityRole(ByVal roleName As String) As Boolean

    Function GetUsersSecurityRoles() As System.Collections.Generic.IList(Of String)
    ReadOnly Property UserId() As String
    ReadOnly Property UserIdentifier() As Integer
    ReadOnly Property UserIsInAdminGroup() As Boolean
    ReadOnly Property UserHasAnySecurityRoles() As Boolean
    ''' <summary>
    ''' Each UserSetting getter overload has a SetUserSetting counterpart with the same leading
    ''' parameters and the value last. When adding a scope parameter, add it to both sides so
    ''' the pairs stay in step.
    ''' </summary>
    Function UserSetting(ByVal setting As String) As String
    Sub SetUserSetting(ByVal setting As String, ByVal value As String)
    ''' <summary>
    ''' Global is a Visual Basic keyword, so the parameter name has to be bracketed.
    ''' </summary>
    Function UserSetting(ByVal setting As String, _
           ByVal [global] As Boolean _
       ) As String

    Sub SetUserSetting(ByVal setting As String, ByVal [global] As Boolean, ByVal value As String)

    Function UserSetting(ByVal setting As String, _
           ByVal [global] As Boolean, _
           ByVal companySpecific As Boolean _
       ) As String

    Sub SetUserSetting(ByVal setting As String, ByVal [global] As Boolean, ByVal companySpecific As Boolean, ByVal value As String)

    Function UserSetting(ByVal setting As String, _
           ByVal settingClass As String, _
           ByVal [global] As Boolean, _
           ByVal companySpecific As Boolean _
       ) As String
    Sub SetUserSetting(ByVal setting As String, ByVal settingClass As String, ByVal [global] As Boolean, ByVal companySpecific As Boolean, ByVal value As String)
    Property UserTitle() As String
    ReadOnly Property UserValid() As Boolean
    Property UseTax() As Boolean
    ''' <summary>
    ''' The result is an Integer, not a Boolean, so compare it against the values the
    ''' implementation defines rather than treating it as true or false.
    ''' </summary>
    Function ValidateUserPassword(ByVal password As String) As Integer
    Function ValidateUserPassword(ByVal password As String, ByVal user As String) As Integer
    ReadOnly Property WindowsAuthenticated() As Boolean

    ''' <summary>
    ''' Get a security token that can be used to indicate the currently logged-in user when making calls to MelretixService from internal services.
    ''' </summary>
    ''' <param name="expirySeconds">Optional time in seconds that the token is valid for.  Defaults to 60 seconds if not provided.</param>
    Function GetSecurityToken(Optional ByVal expirySeconds As Integer = 60) As String

    ''' <summary>
    ''' Ended uses plain EventHandler with no custom arguments, unlike the other three events.
    ''' </summary>
    Event ApplicationModeChanged As EventHandler(Of SessionApplicationModeChangedEventArgs)
    Event ConnectionChanged As EventHandler(Of SessionConnectionEventArgs)
    Event Ended As EventHandler
    Event Initialised As EventHandler(Of SessionInitialisedEventArgs)
End Interface

#End Region   ' IPSF Session
