Imports System.Configuration.Install
Imports System.Reflection
Imports Xunit

' The registry upgrade that the install's commit runs, from the /InterfaceVersion it is given.
Public Class UpgradeTests
    Inherits TestBase

    Private Shared ReadOnly MapParams As Byte() = {8, 0, 0, 0, 2, 0, 0, 0, 84, 1, 0, 0, 19, 1, 0, 0, 71, 9, 0, 0, 130, 0, 0, 0, 100, 0, 0, 0, 81, 0, 0, 0, 28, 0, 0, 0}

    ''' <summary>
    ''' Builds a fresh ServiceInstaller with its own InstallContext carrying TargetDir and Config,
    ''' then calls the private instance method HandleRegistryUpgrade through reflection with the
    ''' version string. Any exception it throws reaches the test wrapped in a
    ''' TargetInvocationException.
    ''' </summary>
    Private Shared Sub Upgrade(ByVal fromVersion As String, Optional ByVal config As String = "Tobiix50")
        Dim installer As New ServiceInstaller()
        installer.Context = New InstallContext()
        installer.Context.Parameters("TargetDir") = TargetDir
        installer.Context.Parameters("Config") = config
        GetType(ServiceInstaller).GetMethod("HandleRegistryUpgrade", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(installer, {fromVersion})
    End Sub

    ''' <summary>
    ''' TETServer creates the subkey named by the hardware number if it is absent, so a missing key
    ''' or value reads back as Nothing rather than throwing.
    ''' </summary>
    Private Shared Function Value(ByVal hardware As Integer, ByVal name As String) As Object
        Return TETServer(hardware.ToString()).GetValue(name)
    End Function

    <Fact>
    Public Sub S2_FirstInstallWritesTheDefaultsOfAllSixProducts()
        ' An empty version stands for a first install.
        Upgrade("")

        Assert.Equal("321", TETServer().GetValue("InterfaceVersion"))
        ' Config 4 matches the default "Tobiix50" parameter, since hardware 4 is named "Tobii x50"
        ' below.
        Assert.Equal(4, TETServer().GetValue("Config"))
        Dim names As String() = {"Tobii ET17", "Tobii 1750A", "Tobii 1750", "Tobii x50", "Tobii 2150", "MyTobii"}
        Dim gains As Integer() = {10, 20, 40, 40, 45, 40}
        Dim shutters As Integer() = {19, 11, 9, 9, 9, 9}
        ' Hardware numbers 1 to 6 index the arrays at hardware - 1; for example, hardware 5
        ' expects "Tobii 2150", gain 45 and shutter 9.
        For hardware As Integer = 1 To 6
            Assert.Equal(hardware, Value(hardware, "System"))
            Assert.Equal(names(hardware - 1), Value(hardware, "SystemName"))
            Assert.Equal(gains(hardware - 1), Value(hardware, "CameraGain"))
            Assert.Equal(shutters(hardware - 1), Value(hardware, "CameraShutter"))
            Assert.Equal(0, Value(hardware, "Mode"))
            Assert.Equal(MapParams, Value(hardware, "MapParams"))
        Next
    End Sub

    <Fact>
    Public Sub S2_AnUnknownVersionOrConfigOnlyFillsWhatIsMissing()
        TETServer().SetValue("Config", 3)
        TETServer("4").SetValue("CameraGain", 25)
        TETServer("5").SetValue("Custom", 1)

        ' Neither "#999" nor "Tobii9999" is recognised, so values already set must survive
        ' untouched.
        Upgrade("#999", "Tobii9999")

        Assert.Equal(3, TETServer().GetValue("Config"))
        Assert.Equal(25, Value(4, "CameraGain"))
        ' Key 4 had only CameraGain, so the missing shutter is filled with the x50 default of 9.
        Assert.Equal(9, Value(4, "CameraShutter"))
        Assert.Equal(1, Value(5, "Custom"))
        Assert.Equal("321", TETServer().GetValue("InterfaceVersion"))
    End Sub

    <Fact>
    Public Sub S2_From315TheET17ValuesMoveWhenTrackMethodIs0AndTheRootValuesGo()
        ' Each pass resets the root values and deletes key 1, so the second pass starts clean.
        ' Passing False means the delete does not throw when the key is missing.
        For Each trackMethod As Integer In {0, 1}
            TETServer().SetValue("TrackMethod", trackMethod)
            TETServer().SetValue("CameraGain", 12)
            TETServer().SetValue("CameraShutter", 13)
            TETServer().SetValue("HardwareCalibPath", "c:\calib")
            TETServer().SetValue("DebugDumpImageWhenNotFound", 1)
            TETServer().DeleteSubKeyTree("1", False)

            Upgrade("#315")

            ' With TrackMethod 1, nothing is moved, and key 1 gets the ET17 defaults of 10 and 19.
            Assert.Equal(If(trackMethod = 0, 12, 10), Value(1, "CameraGain"))
            Assert.Equal(If(trackMethod = 0, 13, 19), Value(1, "CameraShutter"))
            Assert.Equal(1, Value(1, "System"))
            For Each name As String In {"TrackMethod", "CameraGain", "CameraShutter", "HardwareCalibPath", "DebugDumpImageWhenNotFound"}
                Assert.Null(TETServer().GetValue(name))
            Next
        Next
    End Sub

    <Fact>
    Public Sub S2_From316And317OnlyTheOldDefaultGainBecomes40()
        TETServer("3").SetValue("CameraGain", 25)
        TETServer("4").SetValue("CameraGain", 30)
        ' Under #316, key 3's gain of 25 becomes 40, while key 4's gain of 30 is kept.
        Upgrade("#316")
        Assert.Equal(40, Value(3, "CameraGain"))
        Assert.Equal(30, Value(4, "CameraGain"))

        TETServer("3").SetValue("CameraGain", 25)
        TETServer("4").SetValue("CameraGain", 45)
        ' Under #317, it is key 4's gain of 45 that becomes 40, and key 3's gain of 25 is now left
        ' alone.
        Upgrade("#317")
        Assert.Equal(25, Value(3, "CameraGain"))
        Assert.Equal(40, Value(4, "CameraGain"))
    End Sub

    <Fact>
    Public Sub S2_From318HardwareCalibPathGoesModeIsSetAndClipOn50IsRenamed()
        TETServer("4").SetValue("HardwareCalibPath", "c:\calib")
        TETServer("4").SetValue("SystemName", "Tobii ClipOn 50")
        TETServer("3").SetValue("Mode", 2)

        ' The version is given without the leading '#', yet the 318 steps are still asserted to
        ' run.
        Upgrade("318")

        Assert.Null(Value(4, "HardwareCalibPath"))
        Assert.Equal("Tobii x50", Value(4, "SystemName"))
        Assert.Equal(0, Value(4, "Mode"))
        ' Mode is only written where it is missing, so key 3's existing 2 stays.
        Assert.Equal(2, Value(3, "Mode"))
    End Sub

    <Fact>
    Public Sub S2_From319Keys5And6AreRemadeAndMapParamsAddedWhereMissing()
        TETServer("5").SetValue("Custom", 1)
        TETServer("6").SetValue("CameraGain", 99)
        TETServer("2").SetValue("MapParams", New Byte() {1, 2, 3})

        ' Keys 5 and 6 are rebuilt from defaults, so Custom disappears and gain 99 becomes
        ' MyTobii's 40. MapParams is added only where it is absent, so key 2's bytes stay.
        Upgrade("#319")

        Assert.Null(Value(5, "Custom"))
        Assert.Equal(40, Value(6, "CameraGain"))
        Assert.Equal(New Byte() {1, 2, 3}, Value(2, "MapParams"))
        Assert.Equal(MapParams, Value(4, "MapParams"))
    End Sub

    <Fact>
    Public Sub S2_From320TheOldDefaultShuttersAreLowered()
        TETServer("2").SetValue("CameraShutter", 16)
        TETServer("3").SetValue("CameraShutter", 14)
        TETServer("4").SetValue("CameraShutter", 15)

        ' The shutter is lowered only from each key's old value: 16 becomes 11 on key 2 and 14
        ' becomes 9 on key 3. Key 4's 15 is not an old value there, so it stays.
        Upgrade("#320")

        Assert.Equal(11, Value(2, "CameraShutter"))
        Assert.Equal(9, Value(3, "CameraShutter"))
        Assert.Equal(15, Value(4, "CameraShutter"))
    End Sub
End Class
