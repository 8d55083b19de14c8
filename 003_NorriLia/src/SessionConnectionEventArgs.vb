''' <summary>
''' Carries data for session events. The connection arguments report whether the database and the
''' company changed. The initialisation arguments add a success flag, and the mode-change arguments
''' hold the mode in force before the change. All values are fixed in the constructors and exposed
''' only through read-only properties.
''' </summary>
Public Class SessionConnectionEventArgs
    Inherits EventArgs

    Private ReadOnly _databaseChanged As Boolean
    Private ReadOnly _companyChanged As Boolean

    Public Sub New(databaseChanged As Boolean, companyChanged As Boolean)
        _databaseChanged = databaseChanged
        ' A database change implies a company change: (True, False) yields CompanyChanged True,
        ' and CompanyChanged is False only when both arguments are False.
        _companyChanged = databaseChanged Or companyChanged
    End Sub

    Public ReadOnly Property DatabaseChanged() As Boolean
        Get
            Return _databaseChanged
        End Get
    End Property

    Public ReadOnly Property CompanyChanged() As Boolean
        Get
            Return _companyChanged
        End Get
    End Property

End Class

Public NotInheritable Class SessionInitialisedEventArgs
    Inherits SessionConnectionEventArgs

    Private ReadOnly _sucesssful As Boolean

    Public Sub New(successful As Boolean, databaseChanged As Boolean, companyChanged As Boolean)
        ' The base constructor applies the same database-implies-company rule, so Successful is
        ' independent of the two change flags.
        MyBase.New(databaseChanged, companyChanged)
        _sucesssful = successful
    End Sub

    Public ReadOnly Property Successful() As Boolean
        Get
            Return _sucesssful
        End Get
    End Property

End Class

Public NotInheritable Class SessionApplicationModeChangedEventArgs
    Inherits EventArgs

    Private ReadOnly _previousMode As MELRETIXNetSystem.AppModes

    Public Sub New(previousMode As MELRETIXNetSystem.AppModes)
        ' Only the prior mode is stored; the event carries no value for the new mode.
        _previousMode = previousMode
    End Sub

    Public ReadOnly Property PreviousMode() As MELRETIXNetSystem.AppModes
        Get
            Return _previousMode
        End Get
    End Property

End Class
