Imports System.Data.SqlClient

''' <summary>
''' Members common to every business object: the session, an injected transaction, the version,
''' and validating and updating data items and lists.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Interface IPSFBO_Base
    Inherits IDisposable
    Sub SetSession(ByVal session As IPSFSession)
    Sub InjectTransaction(ByVal connection As IMelretixDbConnection, ByVal transaction As SqlTransaction)
    ReadOnly Property Version() As String
    ReadOnly Property Errors() As MELRETIXErrors
    Function ValidateData(ByVal dataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
    Function ValidateData(ByVal dataList As IPSFNetDataList) As MELRETIXBusinessObjectBase.StatusUpdateResult
    Function UpdateData(ByVal dataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
    Function UpdateData(ByVal dataList As IPSFNetDataList) As MELRETIXBusinessObjectBase.StatusUpdateResult
End Interface
