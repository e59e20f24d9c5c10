<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class dpm20010DatabaseAndTaskSetup
    Inherits ValbeRo.smartScreenBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

End Class
