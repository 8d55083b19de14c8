''' <summary>
''' Reads numeric and string parameters, optionally from a named database.
''' </summary>
Public Interface IPSFBO_Params_Base
    Inherits IPSFBO_Base

    '- Psf33: Parameters
    Function GetNumericParam(ByVal parameterKey As PSFBO_Params_Base.PSFNumericParams) As Integer
    Function GetStringParam(ByVal parameterKey As PSFBO_Params_Base.PSFStringParams) As String
    ''' <summary>
    ''' The database overloads read from the named database rather than the active one.
    ''' </summary>
    Function GetNumericParam(ByVal parameterKey As PSFBO_Params_Base.PSFNumericParams, ByVal database As String) As Integer
    Function GetStringParam(ByVal parameterKey As PSFBO_Params_Base.PSFStringParams, ByVal database As String) As String

End Interface
