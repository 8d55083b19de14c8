''' <summary>
''' Adds write operations to IPSFBO_Misc_Base: raising MELRETIX events, optionally for a rowId and a
''' parameter string, and setting scheduled tasks.
''' </summary>
Public Interface IPSFBO_Misc
    Inherits IPSFBO_Misc_Base

#Region "Psf34: Scheduled Tasks"
    Sub RaiseMELRETIXEvent(ByVal objectType As PSFBO_Misc_Base.MELRETIXEventObjectType, ByVal eventType As PSFBO_Misc_Base.MELRETIXEventType)
    Sub RaiseMELRETIXEvent(ByVal objectType As PSFBO_Misc_Base.MELRETIXEventObjectType, ByVal eventType As PSFBO_Misc_Base.MELRETIXEventType, ByVal rowId As Integer)
    Sub RaiseMELRETIXEvent(ByVal objectType As PSFBO_Misc_Base.MELRETIXEventObjectType, ByVal eventType As PSFBO_Misc_Base.MELRETIXEventType, ByVal rowId As Integer, ByVal parameter As String)

    ''' <summary>
    ''' taskId is passed ByVal, so anything the implementation decides about the task can reach the
    ''' caller only through the Integer result.
    ''' </summary>
    Function SetScheduledTask(ByVal taskId As Integer,
            ByVal ruleId As Integer, ByVal runAt As DateTime,
            ByVal repeat As Integer, ByVal repeatUnits As PSFBO_Misc_Base.ScheduledTaskRepeat) As Integer

#End Region

End Interface
