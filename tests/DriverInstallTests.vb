''' <summary>
''' Runs the driver installer against a new temporary setup folder whose name contains a space, with
''' DRIVER_STORE pointed at a store folder inside it. When both .inf files are in the drivers
''' subfolder, each is copied into the store unchanged and no message box appears. When neither is
''' there, one box appears for each driver and the store ends up missing or empty. Dispose deletes
''' the whole setup folder, store included.
''' </summary>
Public Class DriverInstallTests
    Implements IDisposable

    Private ReadOnly setup As String = Path.Combine(Path.GetTempPath(), "setup " & Guid.NewGuid().ToString("N"))
    Private ReadOnly store As String = Path.Combine(setup, "store")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(setup, "drivers"))
        Environment.SetEnvironmentVariable("DRIVER_STORE", store)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(setup, True)
    End Sub

    ' The setup folder as arguments, split at its space as an unquoted command line splits it.
    Private Function Arguments() As String()
        ' A path such as /tmp/setup abc gives the two arguments /tmp/setup and abc/.
        Return (setup & "/").Split(" "c)
    End Function

    <Fact>
    Public Sub InstallsBothDrivers()
        File.WriteAllText(Path.Combine(setup, "drivers", "ftdiport.inf"), "[Version] port")
        File.WriteAllText(Path.Combine(setup, "drivers", "ftdibus.inf"), "[Version] bus")
        Using boxes As New Boxes
            DriverInstall.Module1.Main(Arguments())
            Assert.Empty(boxes.Shown)
        End Using
        Assert.Equal("[Version] port", File.ReadAllText(Path.Combine(store, "ftdiport.inf")))
        Assert.Equal("[Version] bus", File.ReadAllText(Path.Combine(store, "ftdibus.inf")))
    End Sub

    <Fact>
    Public Sub MissingDriversShowAnErrorForEach()
        Using boxes As New Boxes
            DriverInstall.Module1.Main(Arguments())
            Assert.Equal({"Could not install the device driver for Trackstick Mini (ftdiport)",
                          "Could not install the device driver for Trackstick Mini (ftdibus)"}, boxes.Shown)
        End Using
        Assert.False(Directory.Exists(store) AndAlso Directory.GetFiles(store).Any())
    End Sub

End Class
