' Stand-in for Stimulsoft.Report.Components and Stimulsoft.Report.Engine (Stimulsoft Reports, not
' available here): the components a loaded template names, and the engine version setting.
Namespace Global.Stimulsoft.Report.Components

    Public Class StiComponent
    End Class

    ''' <summary>A rich-text component and the data column it shows.</summary>
    Public Class StiRichText
        Inherits StiComponent

        Public Property DataColumn As String
        Public Property GrowToHeight As Boolean
        Public Property Wysiwyg As Boolean
    End Class

End Namespace

Namespace Global.Stimulsoft.Report.Engine

    Public Enum StiEngineVersion
        EngineV2 = 2
    End Enum

End Namespace
