Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test gets an empty registry and service store of its own, in folders under the temp folder;
' the test folder, which holds the host stand-in, sc.exe, Driver\ and Controller.exe, is TargetDir.
Public MustInherit Class TestBase
    Protected Const ServiceName As String = "Tobii Eye Tracker Service"
    Protected Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "service-tests-" & Process.GetCurrentProcess().Id)
    Protected Shared ReadOnly Store As String = Path.Combine(Root, "store")
    Protected Shared ReadOnly TargetDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Environment.SetEnvironmentVariable("SERVICE_STORE", Store)
    End Sub

    Protected Sub New()
        Registry.LocalMachine.CreateSubKey("Software").DeleteSubKeyTree("Tobii", False)
        If Directory.Exists(Store) Then Directory.Delete(Store, True)
        Directory.CreateDirectory(Store)
    End Sub

    Protected Shared ReadOnly Property ServiceFile As String
        Get
            Return Path.Combine(Store, ServiceName)
        End Get
    End Property

    Protected Shared Function TETServer(Optional ByVal subKey As String = "") As RegistryKey
        Return Registry.LocalMachine.CreateSubKey("SOFTWARE\Tobii\TETServer" & If(subKey = "", "", "\" & subKey))
    End Function

    ' Runs the host stand-in as Windows Installer would; returns its exit code and what it printed.
    Protected Shared Function Host(ByVal ParamArray args() As String) As Tuple(Of Integer, String)
        Dim errors As New StringWriter()
        Dim saved As TextWriter = Console.Error
        Console.SetError(errors)
        Try
            Dim code As Integer = InstallerHost.Main({Path.Combine(TargetDir, "Service.dll")}.Concat(args).ToArray())
            Return Tuple.Create(code, errors.ToString())
        Finally
            Console.SetError(saved)
        End Try
    End Function
End Class
