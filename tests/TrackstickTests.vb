''' <summary>
''' Checks the Trackstick class against the logger folder that Logger.Plug sets up, making a new
''' Trackstick after each change so nothing read earlier is reused. Dispose unplugs, so no test
''' hands its logger to the next. The licence test also starts the test server through
''' Window.Server, whose licence address answers every call with a refusal.
''' </summary>
Public Class TrackstickTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Logger.Unplug()
    End Sub

    <Fact>
    Public Sub PluggedInLoggerGivesCountInfoAndBatteryAndNoneWithout()
        Dim dir = Logger.Plug(Logger.Trip)
        IO.File.WriteAllText(IO.Path.Combine(dir, "battery"), "4")
        Dim track As New Trackstick
        Dim count, maj, min, total, used, battery, charging As Integer
        Dim serial = "", description = ""
        Assert.True(track.GetDevicesCount(count))
        Assert.Equal(1, count)
        Assert.True(track.GetDeviceInfo(serial, description))
        Assert.Equal("TS000001", serial)
        Assert.True(track.GetDevicesInfoEx(maj, min, total, used, battery, charging))
        Assert.Equal(3, used)
        Assert.Equal(4, battery)

        Logger.Unplug()
        track = New Trackstick
        track.GetDevicesCount(count)
        Assert.Equal(0, count)
        Assert.False(track.GetDevicesInfoEx(maj, min, total, used, battery, charging))
    End Sub

    <Fact>
    Public Sub DownloadReadsEveryPointAndDecodesThem()
        Logger.Plug(Logger.Trip)
        Dim track As New Trackstick
        Dim read, expected As Integer
        Assert.True(track.DownloadData(read, expected, New ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}))
        ' Three points at 33 bytes each plus 4 gives the 103 bytes expected and read.
        Assert.Equal(3 * 33 + 4, expected)
        Assert.Equal(expected, read)
        Dim points = track.GetRawData()
        ' Decoded data holds 60 bytes per point. The second point starts at offset 60, with its
        ' date as an OLE Automation double there, latitude at 68 and longitude at 76.
        Assert.Equal(3, points.Length \ 60)
        ' Compared to six decimal places rather than exactly.
        Assert.Equal(New Date(2026, 12, 1, 10, 0, 5).ToOADate(), BitConverter.ToDouble(points, 60), 6)
        Assert.Equal(55.677, BitConverter.ToDouble(points, 68))
        Assert.Equal(12.569, BitConverter.ToDouble(points, 76))

        ' An empty logger makes the download fail.
        Logger.Plug()
        Assert.False(New Trackstick().DownloadData(read, expected, New ComponentModel.BackgroundWorker))
    End Sub

    <Fact>
    Public Sub DownloadDataDebugReadsEveryPoint()
        Logger.Plug(Logger.Trip)
        Dim read As Integer
        Assert.True(New Trackstick().DownloadDataDebug(read))
        Assert.Equal(3 * 33 + 4, read)
    End Sub

    <Fact>
    Public Sub EraseDataEmptiesTheLogger()
        Logger.Plug(Logger.Trip)
        Dim used As Integer
        Assert.True(New Trackstick().EraseData())
        Assert.True(New Trackstick().GetDevicesPtsUsed(used))
        Assert.Equal(0, used)
    End Sub

    <Fact>
    Public Sub SetNameThenGetNameAndSecurity()
        Logger.Plug()
        Dim track As New Trackstick
        Dim name = "", security = ""
        ' Before any SetName on this empty logger, GetName fails.
        Assert.False(track.GetName(name))
        Assert.True(track.SetName("Brimelia #42     147"))
        Assert.True(track.GetName(name))
        Assert.Equal("Brimelia #42", name)
        Assert.True(track.GetSecurity(security))
        Assert.Equal("49-52-55", security)
        ' This 22-character string is refused, where the 20-character one above was accepted.
        Assert.False(track.SetName("Brimelia #42      1478"))
    End Sub

    <Fact>
    Public Sub SavedDataLoadsIntoANewTrackstick()
        Logger.Plug(Logger.Trip)
        Dim track As New Trackstick
        Dim read As Integer
        track.DownloadDataDebug(read)
        Dim file = IO.Path.GetTempFileName()
        Assert.True(track.SaveData(file))
        ' The saved file holds the 103 raw bytes, not the decoded form of 60 bytes per point, and
        ' loading it decodes to the same data.
        Assert.Equal(3L * 33 + 4, New IO.FileInfo(file).Length)
        Dim loaded As New Trackstick
        Assert.True(loaded.LoadData(file))
        Assert.Equal(track.GetRawData(), loaded.GetRawData())
    End Sub

    <Fact>
    Public Sub LicenceCallsComeBackRefused()
        Window.Server()
        Logger.Plug()
        Dim track As New Trackstick
        Dim number As Integer, message = "", stopDate = ""
        Assert.False(track.IsLicenseOk(number, message))
        Assert.Equal(403, number)
        Assert.Equal("Licensen er afvist", message)
        ' Reset so that the 403 checked next must come from GetLicenceStopDate, which reports
        ' success even though the licence was refused.
        number = 0
        Assert.True(track.GetLicenceStopDate(stopDate, number))
        Assert.Equal(403, number)
        ' GetNewKey shows the server's refusal text in a message box, which Boxes closes and
        ' records.
        Using boxes As New Boxes
            Assert.False(track.GetNewKey("TS000001"))
            Assert.Equal({"Licensen er afvist"}, boxes.Shown)
        End Using
    End Sub

End Class
