''' <summary>
''' Starts the Windows Forms application with visual styles and runs a dpm00000 form as the main
''' window.
''' </summary>
Module Program

    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New dpm00000)
    End Sub

End Module
