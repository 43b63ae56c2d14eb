' Starts the application in two stages. A plain start copies the running executable to the temp
' folder and starts that copy with /run, passing its own path and any options from
' LaunchOptions.xml. The copy parses those switches, builds the controller and runs it. If that
' run reports success, the copy starts the parent executable again with /relaunch. If
' bootstrapping throws, the current process runs the application itself.
Imports FuseChartsEngine.Controllers
Imports FuseChartsCryptolens.Services
Imports FuseChartsEngine
Imports FuseChartsEngine.Services.Annotations
Imports FuseChartsEngine.Services.Config
Imports FuseChartsEngine.Services.DataSources
Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Services.Internet
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Licensing
Imports FuseChartsEngine.Services.QuickStart
Imports FuseChartsEngine.Services.Resources
Imports FuseChartsEngine.Services.Runtime
Imports FuseChartsEngine.Services.Samples
Imports FuseChartsEngine.Services.Tutorial
Imports FuseChartsEngine.Services.UI
Imports FuseChartsEngine.Services.Visualisation
Imports FuseChartsUI.Controls
Imports FuseChartsUI.Windows
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.IO
Imports System.Threading

Module Launcher
    <STAThread>
    Public Sub Main()
        ' A /relaunch start comes from DoRelaunch in the temp copy. The pause gives that copy time
        ' to exit before Bootstrap overwrites the same file.
        If Environment.GetCommandLineArgs.Contains("/relaunch") Then
            Thread.Sleep(5000)
        End If
        If Environment.GetCommandLineArgs.Contains("/run") Then
            Launch()
        Else
            Try
                ' If copying or starting the copy fails, the application runs in this process
                ' instead, and with no /parent argument no relaunch follows.
                Bootstrap()
            Catch ex As Exception
                MessageBox.Show($"Could not launch in auto-update mode: {ex.Message}", "Could not auto-update", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Launch()
            End Try
        End If
    End Sub

    Private Sub Bootstrap()
        Dim options As LaunchOptions = Nothing
        ' A missing file gives Nothing without error. A read failure is shown to the user and also
        ' leaves options as Nothing, so the copy starts without /noinstall or /license and
        ' installs as normal.
        Try
            Dim serialiser As New LaunchOptionsSerialiser
            options = serialiser.GetLaunchOptions
        Catch ex As Exception
            MessageBox.Show($"Could not read launch options: {ex.Message}")
        End Try

        Dim oldPath = Process.GetCurrentProcess.MainModule.FileName
        Dim newPath As String = $"{IO.Path.GetTempPath()}FuseCharts.exe"
        File.Copy(oldPath, newPath, True)

        Dim args As New LinkedList(Of String)
        args.AddLast("/run")
        ' With oldPath C:\App\FuseCharts.exe and key ABC, Arguments becomes /run /parent
        ' "C:\App\FuseCharts.exe" /noinstall /license "ABC". The quotes keep a path with spaces as
        ' one argument, and GetCommandLineArgs in the copy strips them.
        args.AddLast($"/parent ""{oldPath}""")
        If Not options Is Nothing Then
            ' This switch is added whenever the options file was read, whether or not it holds a
            ' key.
            args.AddLast("/noinstall")
            If Not String.IsNullOrWhiteSpace(options.LicenseKey) Then
                args.AddLast($"/license ""{options.LicenseKey}""")
            End If
        End If

        Dim p As New Process() With {
                .StartInfo = New ProcessStartInfo
            }
        With p.StartInfo
            .FileName = newPath
            .Arguments = String.Join(" ", args)
        End With
        p.Start()
    End Sub

    Private Sub Launch()
        Dim args As String() = Environment.GetCommandLineArgs
        Dim parentPath As String = Nothing
        Dim licenseKey As String = Nothing
        Dim performInstall As Boolean = True

        For i As Integer = 0 To args.Count - 1
            ' The index guard ignores /parent or /license when it is the last argument, since it
            ' then has no value. args(0) is the executable path and matches no switch.
            If args(i) = "/parent" AndAlso i < args.Count - 1 Then
                parentPath = args(i + 1)
            ElseIf args(i) = "/license" AndAlso i < args.Count - 1 Then
                licenseKey = args(i + 1)
            ElseIf args(i) = "/noinstall" Then
                performInstall = False
            End If
        Next

        Dim controller As FuseChartsController = InfrastructureSetup.GetFuseChartsController
        Dim success As Boolean = controller.LaunchFuseCharts(parentPath, licenseKey, performInstall)

        If success Then
            DoRelaunch(parentPath)
        End If
    End Sub

    Private Sub DoRelaunch(parentPath As String)
        ' Only a copy started by Bootstrap has a parent path, so a direct run skips the relaunch.
        If Not parentPath Is Nothing Then
            Dim p As New Process()
            With p.StartInfo
                .FileName = parentPath
                .Arguments = "/relaunch"
            End With
            p.Start()
        End If
    End Sub

End Module
