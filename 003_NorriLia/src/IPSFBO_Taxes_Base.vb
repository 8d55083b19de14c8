''' <summary>
''' Contract for tax codes: the rate and name for a code, all codes as a DataSet, and the default
''' code.
''' </summary>
Public Interface IPSFBO_Taxes_Base
    Inherits IPSFBO_Base

#Region "Psf07: Taxes"

    Function Rate(ByVal taxCode As String) As Decimal
    Function Codes() As System.Data.DataSet
    Function Name(ByVal taxCode As String) As String
    Function DefaultCode() As String
#End Region

End Interface
