''' <summary>
''' Drives the form Main end to end. Window.Start runs the test server and shows the form, Logger
''' plugs in a logger folder, and each test's Boxes closes and records every message box. Upload
''' fills in account 1001 and clicks Upload, and each test then waits for a button text or a box.
''' UploadCount, the number of files the server has stored, is taken before and after each test to
''' tell whether anything was sent.
''' </summary>
Public Class UploadTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own list of boxes.
    ''' </summary>
    Private ReadOnly boxes As New Boxes

    Public Sub Dispose() Implements IDisposable.Dispose
        boxes.Dispose()
        Logger.Unplug()
    End Sub

    Private Function Upload(password As String) As Renvidor.Main
        Dim f = Window.Start()
        f.TbUsername.Text = "1001"
        f.TbPassword.Text = password
        f.UploadBtn.PerformClick()
        Return f
    End Function

    <Fact>
    Public Sub UploadSendsTheTripsErasesTheLoggerAndAfslutCloses()
        Dim dir = Logger.Plug(Logger.Trip)
        Dim before = Window.UploadCount()
        Dim f = Window.Start()
        f.TbUsername.Text = "1001"
        f.TbPassword.Text = "hemmelig"
        ' Enter pressed a second time while the logger is checked
        Dim secondEnter = f.BeginInvoke(New MethodInvoker(Sub() Window.Raise(f.TbPassword, "OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Enter)))))
        Window.Raise(f.TbPassword, "OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Enter)))
        Window.WaitFor(Function() f.UploadBtn.Text = "Afslut")
        ' Waits for the queued press to finish and rethrows anything it threw.
        f.EndInvoke(secondEnter)
        Assert.Equal("Overførslen er fuldført", f.TbStatus.Text)
        Assert.True(f.SeRuterLink.Visible)
        Assert.Equal(" 100%", f.labelBattaryLevel.Text)
        Assert.Equal(before + 1, Window.UploadCount())
        ' Takes the newest upload as the greatest file path; the first point's latitude sits at
        ' offset 8.
        Dim uploaded = IO.File.ReadAllBytes(IO.Directory.GetFiles(IO.Path.Combine(Window.Uploads, "1001")).Max())
        Assert.Equal(3, uploaded.Length \ 60)
        Assert.Equal(55.6761, BitConverter.ToDouble(uploaded, 8))
        ' Erasing after the upload leaves the points file empty.
        Assert.Equal("", IO.File.ReadAllText(IO.Path.Combine(dir, "points")))
        Assert.Empty(boxes.Shown)

        ' Once the button reads Afslut, a click closes the form.
        f.UploadBtn.PerformClick()
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub WrongPasswordUploadsNothing()
        Logger.Plug(Logger.Trip)
        Dim before = Window.UploadCount()
        Using f = Upload("forkert")
            Window.WaitFor(Function() boxes.Shown.Count > 0)
            Assert.Equal({"Brugernavn eller password forkert"}, boxes.Shown)
            Assert.Equal(before, Window.UploadCount())
            Assert.Equal("Upload", f.UploadBtn.Text)
        End Using
    End Sub

    <Fact>
    Public Sub NoLoggerIsShown()
        Logger.Unplug()
        Using f = Upload("hemmelig")
            Window.WaitFor(Function() boxes.Shown.Count > 0)
            Assert.Equal({"Ingen trackstick tilsluttet"}, boxes.Shown)
            Assert.False(f.BatteriBar.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyLoggerGivesTheDownloadError()
        Logger.Plug()
        Dim before = Window.UploadCount()
        Using f = Upload("hemmelig")
            Window.WaitFor(Function() boxes.Shown.Count > 0)
            Assert.Equal({"Fejl under Download af data, kan skyldes tom enhed"}, boxes.Shown)
            Assert.Equal(before, Window.UploadCount())
        End Using
    End Sub

    <Fact>
    Public Sub AnnullereCancelsTheDownload()
        ' Ten points with a longer delay keep the download running long enough to click Annullere.
        Dim dir = Logger.Plug(Enumerable.Repeat(Logger.Trip(0), 10).ToArray())
        IO.File.WriteAllText(IO.Path.Combine(dir, "delay"), "300")
        Dim before = Window.UploadCount()
        Using f = Upload("hemmelig")
            Window.WaitFor(Function() f.UploadBtn.Text = "Annullere")
            f.UploadBtn.PerformClick()
            Assert.Equal("Upload", f.UploadBtn.Text)
            Window.WaitFor(Function() boxes.Shown.Count > 0)
            Assert.Equal({"Fejl under Download af data"}, boxes.Shown)
            Assert.Equal(before, Window.UploadCount())
            ' All ten points remain, so the cancelled run erased nothing.
            Assert.Equal(10, IO.File.ReadAllLines(IO.Path.Combine(dir, "points")).Length)
        End Using
    End Sub

    <Fact>
    Public Sub UploadForAnUnknownUserIsRefused()
        Using f = Window.Start()
            ' User 999 is not in the accounts file, so the server answers unknown user and the
            ' call returns False.
            Assert.False(f.uploadDataNew(999, {1, 2, 3}))
        End Using
    End Sub

    <Fact>
    Public Sub SeRuterOpensTheRoutesInTheBrowser()
        Dim log = IO.Path.GetTempFileName()
        Environment.SetEnvironmentVariable("BROWSER_LOG", log)
        ' The source tree is four folders up from the test output; putting stubs/browser first on
        ' PATH lets its browser be found first.
        Dim stubs = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/browser"))
        Environment.SetEnvironmentVariable("PATH", stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        Using f = Window.Start()
            Window.Raise(f.SeRuterLink, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(f.SeRuterLink.Links(0)))
            Window.WaitFor(Function() IO.File.ReadAllText(log).StartsWith("https://login.tripservice.example"))
        End Using
    End Sub

End Class
