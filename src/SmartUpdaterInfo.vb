''' <summary>
''' Hands out one lazily created instance through Instance(), which reports the program name,
''' version and build from constants and the executable path captured at construction.
''' getProgramCommand joins these into the argument string for the updater. OpenSmartUpdater kills
''' any running updater and waits for each to exit, then starts it from the constant path. If that
''' start throws, it tries a path read from the embedded database, and shows the first error only
''' when both fail. DoSwitch_x86_x64 likewise kills processes named SmartSwitchX, then launches a
''' switcher under the startup folder with zip, directory and x86-to-x64 arguments.
''' </summary>
Public Class SmartUpdaterInfo

    Private Shared FInstance As SmartUpdaterInfo

    Public Const ParamProgramName As String     = "ProgramName"
    Public Const ParamProgramVersion As String  = "ProgramVersion"
    Public Const ParamProgramBuildNo As String   = "ProgramBuild"
    Public Const ParamProgramPath As String     = "ProgramPath"
    Public Const ParamCoverYearVersion As String = "CoverYearVersion"

    'program path for updating program file
    Public Const SmartUpdaterPath As String = "C:\SmartAcc\SmartUpdater\SmartUpdater.exe"    

    Public Const DEBUG_SmartUpdaterPath As String  = "E:\Working Directory\SmartUpdater\SmartUpdater\bin\Debug\SmartUpdater.exe"

    Public Const ProductName As String = "ValbeRo"
    Public Const ProductVersion As String = "2024.4"
    Public Const ProductBuild As String = "0004"
    Public Const DynaModCompatibleVersion As String = "2021.1 Build 0000"
    Public Const IsVersion64Bit As Boolean = False

    Public Const ClientSocketVersion As String = ProductVersion & " Build " & ProductBuild

    Public ReadOnly Property ProgramName() As String
        Get
            Return ProductName 
        End Get
    End Property

    Public ReadOnly Property ProgramVersion As String
        Get
            Return ProductVersion
        End Get
    End Property

    Public ReadOnly Property ProgramBuildNo As String
        Get
            Return ProductBuild
        End Get
    End Property

    Function getProgramCommand() As String
        ' The result is semicolon-separated key=value pairs, e.g.
        ' "ProgramName=ValbeRo;ProgramVersion=2024.4;ProgramBuild=0004;ProgramPath=<exe
        ' path>;CoverYearVersion=9999". CoverYearVersion is always 9999.
        Return $"{ParamProgramName}={ProgramName};{ParamProgramVersion}={ProgramVersion};{ParamProgramBuildNo}={ProgramBuildNo};{ParamProgramPath}={ProgramPath};{ParamCoverYearVersion}={"9999"}"
    End Function

    Public Shared Sub KillSmartUpdater()
        Dim SmartAduitorProcess() As Process  = Process.GetProcessesByName("SmartUpdater")
        Dim Command As New Process
        For Each P As Process In SmartAduitorProcess
            P.Kill
            P.WaitForExit
        Next
    End Sub

    Public Shared Sub OpenSmartUpdater()
        KillSmartUpdater()
        Try
            'when running as application 
            Process.Start(SmartUpdaterPath, Instance.getProgramCommand)
        Catch ex As Exception
            Try
                'find in database
                Process.Start(SmartClientEmbeddedDB.Instance.retrieveSmartUpdaterPath, Instance().getProgramCommand)
            Catch ex1 As Exception
                MessageBox.Show(ex.Message,"SmartUpdater.exe Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End Try
    End Sub

    Public Shared Sub CreateSmartUpdaterTableToDB()

    End Sub

    Shared Sub RegisterScript()

    End Sub

    Public Shared Sub RunUpdateScript()

    End Sub

    Protected Sub New()
        ProgramPath = Application.ExecutablePath
    End Sub
    Public Shared Function Instance() As SmartUpdaterInfo
        If FInstance is Nothing Then
            FInstance = new SmartUpdaterInfo
        End If
        Return FInstance
    End Function

    Public Shared Sub DoSwitch_x86_x64()
        'check if the process running
        Dim SmartAduitorProcess() As Process  = Process.GetProcessesByName("SmartSwitchX")
        Dim Command As New Process
        For Each P As Process In SmartAduitorProcess
            P.Kill
            P.WaitForExit
        Next      
 
        Dim TargetZipFullFileName As String = String.Empty
        Dim TargetDeployToDirectory As String = String.Empty 'where to deploy the file
        Dim TargetProgramFullFileName As String = String.Empty
        Dim TargetChangeFrom As String = String.Empty
        Dim TargetChangeTo As String = String.Empty

        TargetDeployToDirectory = Application.StartupPath
        TargetProgramFullFileName = Application.ExecutablePath
        TargetChangeFrom = "x86"
        TargetChangeTo = "x64"
        TargetZipFullFileName = $"{Application.StartupPath}\x64.zip"
        
        Dim SwitcherParam As String = $"TargetZipFullFileName={TargetZipFullFileName};TargetDeployToDirectory={TargetDeployToDirectory};TargetProgramFullFileName={TargetProgramFullFileName};TargetChangeFrom={TargetChangeFrom};TargetChangeTo={TargetChangeTo}"

        Try
            Process.Start($"{Application.StartupPath}\SmartSwitcherX\SmartSwitcherX.exe", SwitcherParam)
        Catch ex As Exception
            MessageBox.Show($"Failed to start Smart Switcher Program. (SmartSwitcherX.exe)", "Smart Switcher", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private FProgramPath As String
    Public Property ProgramPath As String
        Get
            Return FProgramPath
        End Get
        Set(Value As String)
            FProgramPath = Value
        End Set
    End Property

    Private FPOSVersion As String
    Public Property POSVersion As String
        Get
            Return FPOSVersion
        End Get
        Set(Value As String)
            FPOSVersion = Value
        End Set        
    End Property

    Private FPOSSocketCompatibleVersion As String
    Public Property POSSocketCompatibleVersion As String
        Get
            Return FPOSSocketCompatibleVersion
        End Get
        Set(Value As String)
            FPOSSocketCompatibleVersion = Value
        End Set        
    End Property

    Private FDynaModVersion As String
    Public Property DynaModVersion As String
        Get
            Return FDynaModVersion
        End Get
        Set(Value As String)
            FDynaModVersion = Value
        End Set
    End Property

    Private FDynaModSubCompClientSocketCompatibleVersion As String
    Public Property DynaModSubCompClientSocketCompatibleVersion As String
        Get
            Return FDynaModSubCompClientSocketCompatibleVersion
        End Get
        Set(Value As String)
            FDynaModSubCompClientSocketCompatibleVersion = Value
        End Set        
    End Property


    Private FParentDynaModVersion As String
    Public Property ParentDynaModVersion As String
        Get
            Return FParentDynaModVersion
        End Get
        Set(Value As String)
            FParentDynaModVersion = Value
        End Set        
    End Property

    Private FParentDynaModSubCompClientSocketCompatibleVersion As String
    Public Property ParentDynaModSubCompClientSocketCompatibleVersion As String
        Get
            Return FParentDynaModSubCompClientSocketCompatibleVersion
        End Get
        Set(Value As String)
            FParentDynaModSubCompClientSocketCompatibleVersion = Value
        End Set        
    End Property


End Class
