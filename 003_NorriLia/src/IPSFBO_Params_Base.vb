''' <summary>
''' Read contract for system parameters: numeric keys give an Integer and string keys give a String,
''' each optionally read from a named database.
''' </summary>
Public Interface IPSFBO_Params_Base
    Inherits IPSFBO_Base

    '- Psf33: Parameters
    Function GetNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams) As Integer
    Function GetStringParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXStringParams) As String
    Function GetNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal database As String) As Integer
    Function GetStringParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXStringParams, ByVal database As String) As String

End Interface
