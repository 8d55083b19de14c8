''' <summary>
''' Write contract for system parameters. It adds setters and increments for numeric and string keys
''' to IPSFBO_Params_Base, and each can optionally target a named database.
''' </summary>
Public Interface IPSFBO_Params
    Inherits IPSFBO_Params_Base

    '- Psf33: Parameters
    Sub SetNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal value As Integer)
    Sub SetStringParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXStringParams, ByVal value As String)
    Sub SetNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal value As Integer, ByVal database As String)
    Sub SetStringParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXStringParams, ByVal value As String, ByVal database As String)

    ''' <summary>
    ''' Increments exist only for numeric keys; the one-argument form leaves the step size to the
    ''' implementation.
    ''' </summary>
    Sub IncrementNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams)
    Sub IncrementNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal incrementAmount As Integer)
    Sub IncrementNumericParam(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal incrementAmount As Integer, ByVal database As String)


End Interface
