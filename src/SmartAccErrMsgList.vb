''' <summary>
''' Error messages gathered during a run; Text gives them one per line.
''' </summary>
Public Class SmartAccErrMsgList
    Inherits SmartAccStringCollection
End Class
