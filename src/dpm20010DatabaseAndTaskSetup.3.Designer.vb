Partial Class dpm20010DatabaseAndTaskSetup
    Inherits smartScreenBase

End Class
