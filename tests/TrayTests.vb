''' <summary>
''' Exercises tray-side paths of the one shared program. The exit test runs the exit steps, then
''' starts again with a new host `hs` so that `InitIO` reads the written INI files, and restores the
''' first host afterward. The other tests check that `SetInternalValue` applies only WEBCONTROL keys
''' of the program's own INI file, and that tray selections 1 to 4 reach the shell call.
''' </summary>
Public Class TrayTests
    Inherits ProgramTests

    Public Sub New(ByVal oFixture As ProgramFixture)
        MyBase.New(oFixture)
    End Sub

    <Fact>
    Public Sub Exit_SavesSensorsAndTheIniForTheNextStart()
        With SensorDictionary(XmlKey & "03")
            .Name = "Garage"
            .Accept(0) = True
            .Value(0) = "55.5"
            .Calibration(CHANNEL_BIAS) = "0.3"
        End With
        ' TraySelection(5)'s steps up to End.
        hs.HideTray()
        gShutdown = True
        SaveSensors()
        ' Flushed so that the new host, which reads from disk, finds the saved values.
        hs.FlushIniCache()
        ' The next start: a host that reads the written INI files, and InitIO.
        Dim oHost As xapHTTPTray.Application = hs
        ' A fresh host has none of the old host's cached settings, so `InitIO` can only get the
        ' values from the written files.
        hs = New xapHTTPTray.Application
        Try
            InitIO(0)
            With SensorDictionary(XmlKey & "03")
                Assert.Equal("Garage", .Name)
                Assert.True(.Accept(0))
                Assert.Equal("55.5", .Value(0))
                Assert.Equal("0.3", .Calibration(CHANNEL_BIAS))
            End With
            ' 40 sensors for each of the two hosts, so reloading into the same dictionary adds no
            ' duplicates.
            Assert.Equal(80, SensorDictionary.Count)
        Finally
            ' Back to the first host and a normal load, so later tests in the shared program see
            ' the usual state.
            gShutdown = False
            hs = oHost
            InitIO(0)
        End Try
    End Sub

    <Fact>
    Public Sub SetInternalValue_AppliesWebcontrolKeysOfItsOwnFileOnly()
        ' Kept so the file is left as it was.
        Dim sBefore As String = hs.GetIniSetting("WEBCONTROL", "MinimumHumidity", "", "xapmcsWebControl.ini")
        hs.SaveINISetting("WEBCONTROL", "MinimumHumidity", "33", "xapmcsWebControl.ini")
        Try
            ' Saving through the host already applies the value to `MinimumHumidity`.
            Assert.Equal(33, MinimumHumidity)
            ' A value that differs from 33 makes any application visible.
            MinimumHumidity = 5
            ' Wrong section, then wrong file: neither call may change the value.
            oProgram.Form.SetInternalValue("OTHER", "MinimumHumidity", "33", "xapmcsWebControl.ini")
            oProgram.Form.SetInternalValue("WEBCONTROL", "MinimumHumidity", "33", "other.ini")
            Assert.Equal(5, MinimumHumidity)
            ' Section and file name match without regard to case.
            oProgram.Form.SetInternalValue("webcontrol", "MinimumHumidity", "33", "XAPMCSWEBCONTROL.INI")
            Assert.Equal(33, MinimumHumidity)
        Finally
            hs.SaveINISetting("WEBCONTROL", "MinimumHumidity", sBefore, "xapmcsWebControl.ini")
        End Try
    End Sub

    <Fact>
    Public Sub TrayPages_ReachShellExecute()
        For Each iLine As Short In {1S, 2S, 3S, 4S}
            ' A copy made for each pass, so the lambda gets this pass's value.
            Dim iSelection As Short = iLine
            ' The `DllNotFoundException` is taken as the sign that the selection got as far as the
            ' shell call.
            Assert.Throws(Of DllNotFoundException)(Sub() oProgram.Form.TraySelection(iSelection))
        Next
    End Sub

End Class
