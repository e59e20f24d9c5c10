''' <summary>
''' How a process was started. The values line up with SmartSyncBase.SyncTriggerMethodEnum
''' (Auto = 0, Manual = 1), which it is compared with.
''' </summary>
Public Class SmartFormManager
    Public Enum ProcessTriggerMethod
        AUTO
        MANUAL
    End Enum
End Class
