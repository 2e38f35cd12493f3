' Runs as an installer component that stops and deletes an existing Windows service, registers the
' new one with sc.exe, migrates per-hardware settings in the local-machine registry and applies a
' start mode. The framework raises BeforeInstall, AfterInstall and Committed in that order. The
' handlers close running programs and call RemoveService, then InstallService, then
' HandleRegistryUpgrade, UseStartOptions and a launch of the controller executable.
' BeforeUninstall repeats only the close-and-remove step. Every path and choice comes from
' Context.Parameters, and TargetDir is used as a prefix that must end with a path separator
' because file names are appended to it directly.
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.Diagnostics.EventLog
Imports System.Configuration.Install
Imports Microsoft.Win32
''' <summary>
''' RunInstallerAttribute(True) lets install tools and setup custom actions discover and run this
''' Installer subclass.
''' </summary>
<System.ComponentModel.RunInstallerAttribute(True)> Public Class ServiceInstaller
    Inherits System.Configuration.Install.Installer

#Region " Windows code "

#Region "API declarations"
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    ''' <summary>
    ''' OpenSCManager, OpenService, DeleteService and CloseServiceHandle are called only from
    ''' UnInstallService, which treats a returned value of zero as failure.
    ''' </summary>
    Private Declare Function OpenSCManager Lib "advapi32.dll" Alias "OpenSCManagerA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpMachineName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpDatabaseName As String, ByVal dwDesiredAccess As Integer) As Integer
    Private Declare Function OpenService Lib "advapi32.dll" Alias "OpenServiceA" (ByVal hSCManager As Integer, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As Integer
    Private Declare Function DeleteService Lib "advapi32.dll" (ByVal hService As Integer) As Integer
    Private Declare Function CloseServiceHandle Lib "advapi32.dll" (ByVal hSCObject As Integer) As Integer
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Long)
    Private Declare Function GetLastError Lib "kernel32" () As Integer
#End Region

#Region "Public Constants"
    ''' <summary>
    ''' CloseProgramOld sends this message to ask a top-level window to close.
    ''' </summary>
    Public Const WM_CLOSE As Integer = &H10
#End Region

#Region "Local Constants"
    ''' <summary>
    ''' RemoveService reuses this controller, setting its ServiceName to the found service before
    ''' reading Status or calling Stop and WaitForStatus, so that assignment must come first.
    ''' </summary>
    Friend WithEvents ServiceController1 As System.ServiceProcess.ServiceController
    ''' <summary>
    ''' Used for lookup, for every sc.exe command and for deletion; because it contains spaces,
    ''' every sc.exe command line wraps it in quotes.
    ''' </summary>
    Const TobiiServiceName = "Tobii Eye Tracker Service" 'This name would appear in Services (Start--> Control Panel-->Administrative Tools-->Services)
    ''' <summary>
    ''' Seconds: RemoveService builds New TimeSpan(0, 0, 12) from it for each wait on the Stopped
    ''' status.
    ''' </summary>
    Public Const WaitForStopTimeout As Long = 12
    ''' <summary>
    ''' Message of every InstallException raised when a required Context parameter is empty.
    ''' </summary>
    Public Const ExceptionMessageArguments As String = "Install helper did not get any valid arguments."

    'This constants definitions are matching the Tobii Config Enum:eTobiiET,eTobii1750A,eTobii1750B,eTobiix50,eTobii2150,eTobiiMyTobii
    Const hw_ET17 = 1
    ''' <summary>
    ''' These numbers serve both as the names of the hardware subkeys under the master key and as
    ''' the value written to Config; for example, hw_x50 = 4 means subkey "4".
    ''' </summary>
    Const hw_1750A = 2
    Const hw_1750B = 3
    Const hw_x50 = 4
    Const hw_ClipOn5 = 5 '(cant be used because it will crash TET)
    Const hw_2150 = 5
    Const hw_MyTobii = 6
#End Region

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Only ServiceController1 is created here; Context parameters are read later, inside the
    ''' installer event handlers.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Designer
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is disposed only on an explicit Dispose call with disposing True, while the
        ' base installer is disposed in both cases.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceController1 = New System.ServiceProcess.ServiceController

    End Sub

#End Region

#Region "Handle Windows Service"
    'Removes service if exist.
    Private Sub RemoveService()
        'Delete existing service if exists
        Dim i As Long
        ' Scans all installed services for a ServiceName equal to the constant and handles only
        ' the first match, after which Exit For ends the scan. Whatever the stop attempt gives,
        ' the server processes are then killed and the service is deleted, so a service that
        ' ignores Stop is still removed.
        Dim strStatus As String
        Dim sServiceName As String
        sServiceName = TobiiServiceName
        Dim services As ServiceProcess.ServiceController() = ServiceProcess.ServiceController.GetServices
        For i = 0 To services.Length - 1
            If services(i).ServiceName = sServiceName Then
                Log("Found Service")
                ServiceController1.ServiceName = sServiceName
                strStatus = ServiceController1.Status.ToString
                Log("Got State: " & strStatus)
                ' Running, paused and start, pause or continue pending states get a Stop request
                ' followed by a wait. StopPending only waits, and Stopped needs nothing.
                Select Case ServiceController1.Status
                    'TET server is running stop it and service will timeout, catch the timeout and let installer take over...
                    Case ServiceProcess.ServiceControllerStatus.ContinuePending, _
                         ServiceProcess.ServiceControllerStatus.Paused, ServiceProcess.ServiceControllerStatus.PausePending, ServiceProcess.ServiceControllerStatus.StartPending, ServiceProcess.ServiceControllerStatus.Running

                        Try
                            Log("Stopping service...")
                            ServiceController1.Stop()
                            Log("Waitforstatus...")

                            ' Waits at most WaitForStopTimeout seconds (12). On a timeout,
                            ' System.ServiceProcess.TimeoutException is caught and logged so that
                            ' removal goes on. Any other exception, such as Stop refusing a
                            ' service that cannot be stopped, is logged by the next Catch.
                            ServiceController1.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, New TimeSpan(0, 0, WaitForStopTimeout))
                            Log("...Waitforstatus")
                        Catch ex As ServiceProcess.TimeoutException
                            Log("Got timeout exception. Termination will be forced.")
                        Catch ex As Exception
                            Log("Got an exception from Waitforstatus: " + ex.Message)
                        End Try
                    Case ServiceProcess.ServiceControllerStatus.StopPending
                        Try
                            Log("Waitforstatus...")
                            ServiceController1.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, New TimeSpan(0, 0, WaitForStopTimeout))
                            Log("...Waitforstatus")
                        Catch ex As ServiceProcess.TimeoutException
                            Log("Got timeout exception. Termination will be forced.")
                        Catch ex As Exception
                            Log("Got a misc exception from Waitforstatus: " + ex.Message)
                        End Try
                    Case ServiceProcess.ServiceControllerStatus.Stopped
                        'Good...
                End Select

                ' Runs after every branch of the Select, so processes still alive after a timeout
                ' are ended with Process.Kill before the service entry is deleted.
                KillProcess("TETServer") 'mainly for the rare case where an old TETSERVER was runned manually.
                Log("Uninstall begin...")
                ' UnInstallService reports its failures only through Log.
                UnInstallService(sServiceName)
                Log("...Uninstall done.")
                Exit For
            End If
        Next

    End Sub


    'InstallService enables to run a system cmd String with the appropriate arguments
    Private Sub InstallService()
        ' Registers the service from three Context parameters: TargetDir, ServiceExecName and
        ' ServiceDesc. If any of them is empty, InstallException is thrown out of the AfterInstall
        ' handler and no sc.exe command runs.
        Dim TargetServiceName, TargetExecName, TargetDir, TargetServiceDesc As String
        TargetDir = Context.Parameters("TargetDir")
        TargetExecName = Context.Parameters("ServiceExecName")
        TargetServiceDesc = Context.Parameters("ServiceDesc")
        TargetServiceName = TobiiServiceName
        ' TargetServiceName is the constant service name, so only the three parameters can make this
        ' check fail.
        If TargetDir = "" Or TargetServiceName = "" Or TargetExecName = "" Or TargetServiceDesc = "" Then
            Throw New System.Configuration.Install.InstallException(ExceptionMessageArguments)
        Else
            'Try to connect to sc.exe in TargetDir and pass it arguments. Both paths are quoted, the
            'binpath inside its argument too, because TargetDir may contain spaces.
            Shell(Chr(34) & TargetDir & "sc.exe" & Chr(34) & " create " & Chr(34) & TargetServiceName & Chr(34) & " binpath= " & Chr(34) & "\" & Chr(34) & TargetDir & TargetExecName & "\" & Chr(34) & Chr(34), AppWinStyle.Hide, True, 10000)
            ' For TargetDir C:\App\ and ServiceExecName svc.exe, the create command above reads
            ' "C:\App\sc.exe" create "NAME" binpath= "\"C:\App\svc.exe\"". Both commands run
            ' hidden and wait up to 10000 ms, and their exit codes are not checked, so a failing
            ' sc.exe call does not stop the install.
            Shell(Chr(34) & TargetDir & "sc.exe" & Chr(34) & " description " & Chr(34) & TargetServiceName & Chr(34) & " " & Chr(34) & TargetServiceDesc & Chr(34), AppWinStyle.Hide, True, 10000)
        End If
    End Sub
#End Region

#Region "Installer Event Handlers"
    'Handles tasks to be done before starting with install 
    Private Sub ServiceInstaller_BeforeInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.BeforeInstall
        ' Only TargetDir is required here, and an empty one raises InstallException before
        ' anything is closed or removed. The steps then run in a fixed order: ask programs to
        ' close, stop and delete any old service, and finally run the driver updater on the .inf
        ' file in the Driver subfolder.
        Dim TargetDir As String
        TargetDir = Context.Parameters("TargetDir")
        Log("ServiceInstaller_BeforeInstall")
        If TargetDir = "" Then
            Throw New System.Configuration.Install.InstallException(ExceptionMessageArguments)
        Else
            'Kill running TET Server and Controller
            CloseProgram("mmc")
            ' CloseProgram only asks each mmc process to close its main window and does not wait
            ' for it. CloseProgramOld sends WM_CLOSE to a window found by its exact title.
            CloseProgramOld("Tobii Controller")

            'Remove existing TET Server service if it exists
            RemoveService()

            ' The updater's result is not checked; if it runs longer than 60000 ms, Shell returns
            ' and the install goes on.
            Shell(Chr(34) & TargetDir & "Driver\UpdateDriver.exe" & Chr(34) & " " & Chr(34) & TargetDir & "Driver\bcam.inf" & Chr(34), AppWinStyle.Hide, True, 60000)
        End If
    End Sub

    ''' <summary>
    ''' Ends every process with this name (given without ".exe") at once. Kill does not wait for the
    ''' process to exit, and exceptions from Kill are not caught here.
    ''' </summary>
    Public Sub KillProcess(ByVal ProcessName As String)
        Dim p As System.Diagnostics.Process
        For Each p In Process.GetProcessesByName(ProcessName)
            p.Kill()

        Next
    End Sub

    ''' <summary>
    ''' CloseMainWindow only posts a close request to each process's main window; processes without
    ''' a window are left as they are.
    ''' </summary>
    Public Sub CloseProgram(ByVal ProcessName As String)
        Dim p As System.Diagnostics.Process
        For Each p In Process.GetProcessesByName(ProcessName)
            p.CloseMainWindow()
        Next
    End Sub

    ''' <summary>
    ''' FindWindow gets a null class name, so it matches by title alone. The loop sends WM_CLOSE and
    ''' looks again until no such window is found or 11 messages have been sent: after the 11th send
    ''' loopCount is 11, and the test loopCount &gt; 10 exits.
    ''' </summary>
    Public Sub CloseProgramOld(ByVal Caption As String)
        'Close TET within winapps. Currently Blocking...
        On Error GoTo ErrHandler
        Dim prog_handle As Integer, loopCount As Long
        loopCount = 0
        prog_handle = FindWindow(vbNullString, Caption)
        While prog_handle <> 0
            Log("Closing the Controller application.")
            SendMessage(prog_handle, WM_CLOSE, 0, 0)
            prog_handle = FindWindow(vbNullString, Caption)
            loopCount = loopCount + 1
            If loopCount > 10 Then
                Exit Sub
            End If
        End While
        Exit Sub
' Resume Next goes on with the statement after the one that failed, so an error is logged and the
' loop continues.
ErrHandler:
        Log("Got error " + Err.Description + " when closing " + Caption)
        Err.Clear()
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs the same close-and-remove steps as BeforeInstall but checks no Context parameter, so it
    ''' works even when no parameters are passed.
    ''' </summary>
    Private Sub ServiceInstaller_BeforeUninstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.BeforeUninstall
        Log("ServiceInstaller_BeforeUninstall")
        'Kill running TET Server and Controller
        CloseProgram("mmc")
        CloseProgramOld("Tobii Controller")

        'Remove existing TET Server service if it exists
        RemoveService()
    End Sub

    ''' <summary>
    ''' Only registers the service here; its start mode and registry settings are applied later, in
    ''' Committed.
    ''' </summary>
    Private Sub ServiceInstaller_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterInstall
        Log("ServiceInstaller_AfterInstall")
        InstallService()
    End Sub

    ''' <summary>
    ''' The registry is migrated before UseStartOptions may start the service, so a service started
    ''' in auto mode reads the upgraded settings. The controller is launched last.
    ''' </summary>
    Private Sub ServiceInstaller_Committed(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.Committed
        Dim TargetDir As String
        TargetDir = Context.Parameters("TargetDir")
        Log("ServiceInstaller_Committed")

        ' InterfaceVersion carries the version to upgrade from, such as "#318";
        ' HandleRegistryUpgrade strips the leading # itself.
        HandleRegistryUpgrade(Context.Parameters("InterfaceVersion"))
        UseStartOptions()
        ' The controller is launched without waiting, so the commit step does not block on it. The
        ' path is quoted because TargetDir may contain spaces.
        Shell(Chr(34) & TargetDir & "Controller.exe" & Chr(34), AppWinStyle.MinimizedFocus, False)
    End Sub




    ''' <summary>
    ''' An empty StartOption sets the service to demand start. Any non-empty value, whatever its
    ''' text, sets auto start and starts the service at once. The InstallException thrown for an
    ''' empty TargetDir is caught by On Error GoTo ErrHandler in this same procedure and only
    ''' logged, so it does not fail the commit.
    ''' </summary>
    Private Sub UseStartOptions()
        On Error GoTo ErrHandler
        Dim TargetServiceName, TargetDir, NewStartOption As String
        NewStartOption = Context.Parameters("StartOption")
        TargetDir = Context.Parameters("TargetDir")
        TargetServiceName = TobiiServiceName
        If TargetDir = "" Or TargetServiceName = "" Then
            Throw New System.Configuration.Install.InstallException(ExceptionMessageArguments)
        Else
            'Try to connect to sc.exe in TargetDir and pass it arguments.
            If NewStartOption = "" Then 'We need to decide what is desired in terms of start option.
                Log("Got start option manual")
                Shell(Chr(34) & TargetDir & "sc.exe" & Chr(34) & " config " & Chr(34) & TargetServiceName & Chr(34) & " start= demand", AppWinStyle.Hide, True, 10000)
            Else
                Log("Got start option auto")
                Shell(Chr(34) & TargetDir & "sc.exe" & Chr(34) & " config " & Chr(34) & TargetServiceName & Chr(34) & " start= auto", AppWinStyle.Hide, True, 10000)
                Log("Starting the service")
                Shell(Chr(34) & TargetDir & "sc.exe" & Chr(34) & " start " & Chr(34) & TargetServiceName & Chr(34) & " ", AppWinStyle.Hide, True, 10000)
            End If
        End If
        Exit Sub

ErrHandler:
        Log("UseStartOptions: Err: " & Err.Number & " Desc: " & Err.Description)

    End Sub

#End Region

#Region "Windows Install Helper Utilities"

    ''' <summary>
    ''' Migrates settings under the master key one version at a time: each case applies its change
    ''' and then calls itself with the next version, so every path ends in case "321". That case
    ''' fills in missing defaults and writes InterfaceVersion and Config. For example, "#315" runs
    ''' the 315, 316, 317, 318, 319, 320 and 321 steps in turn, while "", "314" and any unknown text
    ''' go straight to 321.
    ''' </summary>
    Private Sub HandleRegistryUpgrade(ByVal FromVersion As String)
        Dim TargetDir As String 'variable that hold path to installion directory upon Service_AfterInstall event.
        Dim ConfigString As String
        TargetDir = Context.Parameters("TargetDir")
        ConfigString = Context.Parameters("Config")
        Dim HardwareSelected As Object    'Config value
        Dim SystemValue As Object    'Config value
        Dim Mode As Object, C As Long
        On Error GoTo ErrHandler
        Dim str() As String
        Dim s As String
        Dim reg As RegistryKey, reg17 As RegistryKey, reg1750A As RegistryKey, reg1750B As RegistryKey, regX50 As RegistryKey
        Dim reg2150 As RegistryKey
        Dim regMyTobii As RegistryKey
        Dim Val As Object
        Dim CameraGain As Object
        Dim CameraShutter As Object
        Dim CameraBrightness As Object
        Dim CameraFlip As Object
        Dim SystemName As Object
        ' 36 bytes, written as a binary MapParams value to any hardware subkey that lacks one, in
        ' the 319 and 321 steps.
        Dim MapParams(35) As Byte 'preffered camera mapping.
        MapParams(0) = 8
        MapParams(1) = 0
        MapParams(2) = 0
        MapParams(3) = 0
        MapParams(4) = 2
        MapParams(5) = 0
        MapParams(6) = 0
        MapParams(7) = 0
        MapParams(8) = 84
        MapParams(9) = 1
        MapParams(10) = 0
        MapParams(11) = 0
        MapParams(12) = 19
        MapParams(13) = 1
        MapParams(14) = 0
        MapParams(15) = 0
        MapParams(16) = 71
        MapParams(17) = 9
        MapParams(18) = 0
        MapParams(19) = 0
        MapParams(20) = 130
        MapParams(21) = 0
        MapParams(22) = 0
        MapParams(23) = 0
        MapParams(24) = 100
        MapParams(25) = 0
        MapParams(26) = 0
        MapParams(27) = 0
        MapParams(28) = 81
        MapParams(29) = 0
        MapParams(30) = 0
        MapParams(31) = 0
        MapParams(32) = 28
        MapParams(33) = 0
        MapParams(34) = 0
        MapParams(35) = 0
        Dim TETProductKey As RegistryKey
        Const TETMasterKey = "SOFTWARE\Tobii\TETServer"

        ' From here on, a failing statement is skipped and the next one runs. For example,
        ' DeleteValue on a missing value throws, yet the deletions after it still happen.
        On Error Resume Next   ' we will handle err in this procedure.
        Log("Config=" + ConfigString)

        ' Open registry for this version
        TETProductKey = Registry.LocalMachine.CreateSubKey(TETMasterKey) 'we use create subkey as it creates if not there.
        ' CreateSubKey opens each hardware subkey for writing and creates it when absent, so later
        ' steps can set values without checking that the key exists. Each recursive call opens its
        ' own set of these handles.
        reg17 = Registry.LocalMachine.CreateSubKey(TETMasterKey & "\" & hw_ET17)
        reg1750A = Registry.LocalMachine.CreateSubKey(TETMasterKey & "\" & hw_1750A)
        reg1750B = Registry.LocalMachine.CreateSubKey(TETMasterKey & "\" & hw_1750B)
        regX50 = Registry.LocalMachine.CreateSubKey(TETMasterKey & "\" & hw_x50)
        reg2150 = Registry.LocalMachine.CreateSubKey(TETMasterKey & "\" & hw_2150)
        regMyTobii = Registry.LocalMachine.CreateSubKey(TETMasterKey & "\" & hw_MyTobii)

        ' "#320" becomes "320". A value without # is used unchanged, and an empty one stays empty
        ' and selects the first-installation case.
        If FromVersion = "" Or Left(FromVersion, 1) <> "#" Then
            'Handle no InterfaceVersion value property before version 3.2
        Else 'Remove version prefix character "#"
            FromVersion = Right(FromVersion, Len(FromVersion) - 1)
        End If
        Log("FromVer: " & FromVersion)

        'Check that we got a target dir
        If TargetDir = "" Then
            Throw New System.Configuration.Install.InstallException(ExceptionMessageArguments)
        End If

        Select Case FromVersion
            Case "" '1.0.0.0 first installation
                Log("First installation")
                ' The keys opened by this call stay open until the inner call returns, and then
                ' this level's CleanUp closes them.
                HandleRegistryUpgrade("321")

            Case "314" 'Upgrade from unmanaged installation (version 314 was the first managed installer version
                Log("Upgrade from unmanaged installation")
                HandleRegistryUpgrade("321")

            Case "315" 'Upgrade from first managed installation
                Log("Upgrade from first managed installation")

                'handle ET17-->CameraGain move
                Val = TETProductKey.GetValue("TrackMethod")
                ' Values are copied to subkey 1 only when TrackMethod exists and equals 0. The
                ' top-level values are deleted below in every case, so for any other track method
                ' they are discarded.
                If Not (Val Is Nothing) Then
                    If Val = 0 Then 'ET17
                        reg = reg17
                        reg.SetValue("System", 1)
                        reg.SetValue("CameraGain", TETProductKey.GetValue("CameraGain"))
                        reg.SetValue("CameraShutter", TETProductKey.GetValue("CameraShutter"))
                        reg.SetValue("CameraBrightness", TETProductKey.GetValue("CameraBrightness"))
                        reg.SetValue("CameraFlip", TETProductKey.GetValue("CameraFlip"))
                        reg.SetValue("HardwareCalibPath", TETProductKey.GetValue("HardwareCalibPath"))
                    End If
                End If
                'Delete all values
                TETProductKey.DeleteValue("TrackMethod")
                TETProductKey.DeleteValue("CameraGain")
                TETProductKey.DeleteValue("CameraShutter")
                TETProductKey.DeleteValue("CameraBrightness")
                TETProductKey.DeleteValue("CameraFlip")
                TETProductKey.DeleteValue("HardwareCalibPath")
                TETProductKey.DeleteValue("DebugDumpImageWhenNotFound")

                HandleRegistryUpgrade("316")

            Case "316"  'Upgrade from 316
                'Fix camera gain for some models
                If reg1750B.GetValue("CameraGain") = 25 Then reg1750B.SetValue("CameraGain", 45)
                ' Gains are rewritten only when they still hold the old default. Here 25 becomes
                ' 45, and the 317 step then turns 45 into 40, so an untouched 25 ends at 40 while
                ' a value of 30 is left alone.
                If regX50.GetValue("CameraGain") = 25 Then regX50.SetValue("CameraGain", 45)

                HandleRegistryUpgrade("317")

            Case "317" 'Upgrade from 317
                'Remove regX50 from prev "80" settings (80 was regX50..changed for unknown reason when regX50 was added)
                'ClipOn5 (80) (not in use should be deleted this key.)

                Registry.LocalMachine.DeleteSubKeyTree(TETMasterKey & "\" & hw_ClipOn5) 'Delete clipon5 registry values from version <=317 (was never used.)
                If reg1750B.GetValue("CameraGain") = 45 Then reg1750B.SetValue("CameraGain", 40)
                If regX50.GetValue("CameraGain") = 45 Then regX50.SetValue("CameraGain", 40)

                HandleRegistryUpgrade("318")


            Case "318" 'Upgrade from 318
                ' 1. Remove HardwareCalibPath from registry.
                'Set defaults for mode
                str = TETProductKey.GetSubKeyNames
                ' Covers every subkey under the master key, not only the six known ones. Each is
                ' opened for writing, loses HardwareCalibPath, gets Mode 0 if it has none, and has
                ' one old SystemName text replaced.
                For Each s In str
                    reg = TETProductKey.OpenSubKey(s, True)
                    reg.DeleteValue("HardwareCalibPath")
                    If reg.GetValue("Mode") Is Nothing Then reg.SetValue("Mode", 0)
                    If reg.GetValue("SystemName") = "Tobii ClipOn 50" Then
                        reg.SetValue("SystemName", "Tobii x50")
                    End If
                    ' Closed on each pass because reg is reassigned on the next pass.
                    reg.Close()
                Next


                HandleRegistryUpgrade("319")


            Case "319" 'Upgrade from 319
                'Insert MapParams
                Registry.LocalMachine.DeleteSubKeyTree(TETMasterKey & "\" & hw_2150)
                ' Together with the line above, this removes both subtrees with all their values.
                ' The next recursive call recreates them empty through CreateSubKey, and the 321
                ' step fills in their defaults.
                Registry.LocalMachine.DeleteSubKeyTree(TETMasterKey & "\" & hw_MyTobii)
                str = TETProductKey.GetSubKeyNames
                For Each s In str
                    reg = TETProductKey.OpenSubKey(s, True)
                    If reg.GetValue("MapParams") Is Nothing Then reg.SetValue("MapParams", MapParams)
                    reg.Close()
                Next


                HandleRegistryUpgrade("320")

            Case "320" 'Upgrade from 320
                'change 1750A shutter from 16 to 11.
                'change 1750 & x50 shutter from 14 to 9
                If reg1750A.GetValue("CameraShutter") = 16 Then reg1750A.SetValue("CameraShutter", 11)
                ' As with gains, only the old default is changed: a reg1750B key with
                ' CameraShutter 14 gets 9, while a 12 stays 12.
                If reg1750B.GetValue("CameraShutter") = 14 Then reg1750B.SetValue("CameraShutter", 9)
                If regX50.GetValue("CameraShutter") = 14 Then regX50.SetValue("CameraShutter", 9)
                If reg2150.GetValue("CameraShutter") = 14 Then reg2150.SetValue("CameraShutter", 9)
                If regMyTobii.GetValue("CameraShutter") = 14 Then regMyTobii.SetValue("CameraShutter", 9)

                HandleRegistryUpgrade("321")

            Case "321" 'Upgrade from 321
                Log("Writing registry values version 321")
                ' Each pass picks one subkey through the hw_ constants, loads that hardware's
                ' defaults and writes only the values that are missing. An existing CameraGain of
                ' 35 is kept, while a key with no CameraGain gets its default.
                For C = 1 To 6
                    Select Case C
                        Case hw_ET17
                            reg = reg17
                            SystemValue = 1
                            CameraGain = 10
                            CameraShutter = 19
                            CameraBrightness = 0
                            CameraFlip = 0
                            SystemName = "Tobii ET17"
                            Mode = 0
                        Case hw_1750A
                            reg = reg1750A
                            SystemValue = 2
                            CameraGain = 20
                            CameraShutter = 11
                            CameraBrightness = 0
                            CameraFlip = 0
                            SystemName = "Tobii 1750A"
                            Mode = 0
                        Case hw_1750B
                            reg = reg1750B
                            SystemValue = 3
                            CameraGain = 40
                            CameraShutter = 9
                            CameraBrightness = 0
                            CameraFlip = 0
                            SystemName = "Tobii 1750"
                            Mode = 0
                        Case hw_x50
                            reg = regX50
                            SystemValue = 4
                            CameraGain = 40
                            CameraShutter = 9
                            CameraBrightness = 0
                            CameraFlip = 0
                            SystemName = "Tobii x50"
                            Mode = 0
                        Case hw_2150
                            reg = reg2150
                            SystemValue = 5
                            CameraGain = 45
                            CameraShutter = 9
                            CameraBrightness = 0
                            CameraFlip = 0
                            SystemName = "Tobii 2150"
                            Mode = 0
                        Case hw_MyTobii
                            reg = regMyTobii
                            SystemValue = 6
                            CameraGain = 40
                            CameraShutter = 9
                            CameraBrightness = 0
                            CameraFlip = 0
                            SystemName = "MyTobii"
                            Mode = 0
                    End Select
                    If reg.GetValue("System") Is Nothing Then reg.SetValue("System", SystemValue)
                    If reg.GetValue("SystemName") Is Nothing Then reg.SetValue("SystemName", SystemName)
                    If reg.GetValue("CameraGain") Is Nothing Then reg.SetValue("CameraGain", CameraGain)
                    If reg.GetValue("CameraShutter") Is Nothing Then reg.SetValue("CameraShutter", CameraShutter)
                    If reg.GetValue("CameraBrightness") Is Nothing Then reg.SetValue("CameraBrightness", CameraBrightness)
                    If reg.GetValue("CameraFlip") Is Nothing Then reg.SetValue("CameraFlip", CameraFlip)
                    If reg.GetValue("Mode") Is Nothing Then reg.SetValue("Mode", Mode)
                    If reg.GetValue("MapParams") Is Nothing Then reg.SetValue("MapParams", MapParams)
                Next

                ' CLng gives a 64-bit Long, and RegistryKey.SetValue without a value kind stores
                ' integral types other than Int32 as strings, so this writes the text "321".
                TETProductKey.SetValue("InterfaceVersion", CLng("321"))
                ' Maps the Config parameter text to a hardware number; the x50 text, for instance,
                ' gives hw_x50 = 4. Text that matches none of the six cases leaves
                ' HardwareSelected at Nothing.
                Select Case ConfigString
                    Case "TobiiET17"
                        HardwareSelected = hw_ET17
                    Case "Tobii1750A"
                        HardwareSelected = hw_1750A
                    Case "Tobii1750B"
                        HardwareSelected = hw_1750B
                    Case "Tobiix50"
                        HardwareSelected = hw_x50
                    Case "Tobii2150"
                        HardwareSelected = hw_2150
                    Case "TobiiMyTobii"
                        HardwareSelected = hw_MyTobii
                End Select
                'write proper config.
                TETProductKey.SetValue("Config", HardwareSelected)
                Log("Done upgrading registry")


            Case Else               ' Unknown version
                Log("Unknown version")
                HandleRegistryUpgrade("321")

        End Select

        ' Jumps past ErrHandler so that the error log line runs only after an error jump.
        GoTo CleanUp

ErrHandler:
        Log("HandleRegistryUpdate: Err: " & Err.Number & " Desc: " & Err.Description)

CleanUp:
        ' Reached on both paths. Each recursive level closes the keys it opened itself, after its
        ' inner call has returned.
        reg = Nothing
        TETProductKey.Close()
        reg17.Close()
        reg1750A.Close()
        reg1750B.Close()
        regX50.Close()
        reg2150.Close()
        regMyTobii.Close()
    End Sub

    ''' <summary>
    ''' Appends one line to a fixed log file. Any error jumps to the label at the end and returns
    ''' silently, so a missing folder only drops the message and callers never see an exception.
    ''' </summary>
    Private Sub Log(ByVal str As String)
        On Error GoTo ErrHandlerIgnore
        ' Uses the fixed file number 1 and closes it straight after writing, so no other file may
        ' be open under number 1 while Log runs.
        FileOpen(1, "c:\temp\tobii\tetserverinstall.log", OpenMode.Append) 'Open file.

        ' PrintLine puts the current time, the literal "Service" and the message into separate
        ' print zones on one line.
        PrintLine(1, System.DateTime.Now, "Service", str) ' Write line to file.
        FileClose(1)
ErrHandlerIgnore:
    End Sub

    Private Sub ServiceController1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

#End Region

#Region "Windows function UninstallService"
    ''' <summary>
    ''' Deletes the named service through the service control manager, asking for write access on
    ''' the manager and delete access on the service. Each failure is logged with its Win32 error
    ''' code and nothing is thrown. Every handle that was opened is closed before returning.
    ''' </summary>
    Private Sub UnInstallService(ByVal ServiceName As String)
        Dim lngReturnValue, lngSvc, lngSCM As Integer
        Const DELETE_ACCESS = &H10000
        Const GENERIC_WRITE = &H40000000
        Dim lngErr As Integer

        ' Open the service control manager
        ' Setting these two params to vbnullstring is the same as passing ByVal 0&
        lngSCM = OpenSCManager(vbNullString, vbNullString, GENERIC_WRITE)
        If lngSCM <> 0 Then
            lngSvc = OpenService(lngSCM, ServiceName, DELETE_ACCESS)
            If lngSvc <> 0 Then
                'delete the service
                lngReturnValue = DeleteService(lngSvc)
                'If there was an error, trap it
                If lngReturnValue = 0 Then
                    ' The error code is read right after DeleteService, before CloseServiceHandle
                    ' can overwrite it.
                    lngErr = Marshal.GetLastWin32Error()
                    Log("Could not delete service, reason " & lngErr)
                End If
                ' DeleteService only marks the service for deletion; the entry is removed once its
                ' open handles are closed, and both handles are closed here.
                CloseServiceHandle(lngSvc)    ' Close the service handle
                CloseServiceHandle(lngSCM)    ' Close the service control manager
            Else        'OpenService failed
                lngErr = Marshal.GetLastWin32Error()
                If lngErr <> 1060 Then 'This error occurs when there is no service installed with this name (probably already removed...)
                    Log("Could not open service, reason " & lngErr)
                End If
                CloseServiceHandle(lngSCM)
            End If
        Else
            Log("Failed to open Service Manager, reason " & Marshal.GetLastWin32Error())
        End If
    End Sub
#End Region

End Class
