Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Covers the installer from the command line through the Host helper and checks the service file,
''' the TETServer registry key and the Controller window; Item1 of a Host result is the exit code
''' and Item2 holds the output text.
''' </summary>
Public Class InstallerTests
    Inherits TestBase

    ''' <summary>
    ''' Polls for a window titled exactly "Tobii Controller" up to 150 times, 100 ms apart (about 15
    ''' seconds), and returns True once its presence equals found.
    ''' </summary>
    Private Shared Function WaitForWindow(ByVal installer As ServiceInstaller, ByVal found As Boolean) As Boolean
        For i As Integer = 1 To 150
            If (installer.FindWindow(Nothing, "Tobii Controller") <> 0) = found Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    <Fact>
    Public Sub S1_InstallCreatesAndStartsTheServiceUpgradesTheRegistryAndStartsTheController()
        ' "#318" loses its prefix, so the registry steps 318 to 321 all run, and Config Tobiix50
        ' maps to hw_x50, which is 4.
        Dim result = Host("/TargetDir=" & TargetDir, "/ServiceExecName=TETServer.exe", "/ServiceDesc=Eye Tracker Server",
                          "/Config=Tobiix50", "/InterfaceVersion=#318", "/StartOption=auto")

        Assert.Equal(0, result.Item1)
        Dim service As String() = File.ReadAllLines(ServiceFile)
        Assert.Contains("Status=Running", service)
        Assert.Contains("StartType=auto", service)
        Assert.Contains("BinPath=""" & TargetDir & "TETServer.exe""", service)
        Assert.Contains("Description=Eye Tracker Server", service)
        Assert.Equal("321", TETServer().GetValue("InterfaceVersion"))
        Assert.Equal(4, TETServer().GetValue("Config"))
        ' The 321 step writes System into subkeys "1" to "6" where it is missing, with each value
        ' equal to its subkey number.
        For hardware As Integer = 1 To 6
            Assert.Equal(hardware, TETServer(hardware.ToString()).GetValue("System"))
        Next

        ' The installer started the Controller; it goes again when asked to close, as before an uninstall.
        Dim installer As New ServiceInstaller()
        Assert.True(WaitForWindow(installer, True), "Controller.exe did not start")
        installer.CloseProgramOld("Tobii Controller")
        Assert.True(WaitForWindow(installer, False), "Controller.exe did not quit")
    End Sub

    <Fact>
    Public Sub S1_WithoutStartOptionTheServiceStaysStoppedOnDemand()
        Dim installer As New ServiceInstaller()
        ' With no StartOption, UseStartOptions sets demand start and does not start the service.
        ' With no InterfaceVersion, the migration goes straight to 321.
        Dim result = Host("/TargetDir=" & TargetDir, "/ServiceExecName=TETServer.exe", "/ServiceDesc=Eye Tracker Server", "/Config=Tobii1750A")
        ' The commit step still launches Controller.exe, so the test closes its window again.
        WaitForWindow(installer, True)
        installer.CloseProgramOld("Tobii Controller")
        WaitForWindow(installer, False)

        Assert.Equal(0, result.Item1)
        Assert.Contains("Status=Stopped", File.ReadAllLines(ServiceFile))
        Assert.Contains("StartType=demand", File.ReadAllLines(ServiceFile))
        Assert.Equal(2, TETServer().GetValue("Config"))
    End Sub

    <Fact>
    Public Sub S3_UninstallStopsAndDeletesTheService()
        ' Seeds a running, auto-start service, so the uninstall has to stop it before deleting it.
        File.WriteAllLines(ServiceFile, {"Status=Running", "StartType=auto"})

        Dim result = Host("/u", "/TargetDir=" & TargetDir)

        Assert.Equal(0, result.Item1)
        Assert.False(File.Exists(ServiceFile))
    End Sub

    <Fact>
    Public Sub S4_WithoutTargetDirOrServiceNamesTheInstallFails()
        ' A missing TargetDir fails in BeforeInstall. A missing ServiceExecName gets past that
        ' check and fails later in InstallService.
        Dim noTargetDir = Host("/ServiceExecName=TETServer.exe", "/ServiceDesc=Eye Tracker Server")
        Dim noExecName = Host("/TargetDir=" & TargetDir, "/ServiceDesc=Eye Tracker Server")

        Assert.Equal(1, noTargetDir.Item1)
        Assert.Contains(ServiceInstaller.ExceptionMessageArguments, noTargetDir.Item2)
        Assert.Equal(1, noExecName.Item1)
        Assert.Contains(ServiceInstaller.ExceptionMessageArguments, noExecName.Item2)
        Assert.False(File.Exists(ServiceFile))
    End Sub

    Private Class ControllerWindow
        Inherits Form
        ''' <summary>
        ''' Records every message number before default handling, so the test can see which ones
        ''' arrived.
        ''' </summary>
        Public Messages As New List(Of Integer)

        Protected Overrides Sub WndProc(ByRef m As Message)
            Messages.Add(m.Msg)
            MyBase.WndProc(m)
        End Sub
    End Class

    <Fact>
    Public Sub CloseProgramOldSendsMessage16ToTheWindowWithThatCaption()
        Dim window As New ControllerWindow()
        window.Text = "Tobii Controller"
        ' Reading Handle creates the window, so FindWindow can find it by its caption.
        Dim handle As IntPtr = window.Handle

        Call New ServiceInstaller().CloseProgramOld("Tobii Controller")
        ' Pumps messages up to 50 times, 100 ms apart, until 16 (WM_CLOSE) has been recorded.
        For i As Integer = 1 To 50
            Application.DoEvents()
            If window.Messages.Contains(16) Then Exit For
            Thread.Sleep(100)
        Next

        Assert.Contains(16, window.Messages)
        window.Dispose()
    End Sub
End Class
