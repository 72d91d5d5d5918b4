' Starts the server stand-in (stubs/TripServer) in this process, points Renvidor's settings at it,
' and drives the form Main as a user would. Account 1001 with password "hemmelig" is known to it.
Module Window

    Public ReadOnly Uploads As String = Path.Combine(Path.GetTempPath(), "uploads-" & Guid.NewGuid().ToString("N"))
    Private url As String

    Sub Server()
        If url IsNot Nothing Then Return
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        url = "http://127.0.0.1:" & CType(free.LocalEndpoint, Net.IPEndPoint).Port & "/"
        free.Stop()
        Dim accounts = Path.GetTempFileName()
        File.WriteAllText(accounts, "1001 hemmelig" & vbLf)
        Dim thread As New Threading.Thread(Sub() TripServer.Server.Main({url, accounts, Uploads})) With {.IsBackground = True}
        thread.Start()
        Global.Renvidor.My.MySettings.Default("TrackstickApiUrl") = url & "api/trackstick/"
        Global.Renvidor.My.MySettings.Default("ConnectionCheckUrl") = url
        Global.Renvidor.My.MySettings.Default("LicenceApiUrl") = url & "api/uploader/index.php"
        WaitFor(Function() New Global.Renvidor.Main().IsConnectionAvailable())
    End Sub

    ' The form Main as the program creates and shows it, with the program's synchronization context.
    Function Start() As Global.Renvidor.Main
        Server()
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim f = Global.Renvidor.My.MyProject.Forms.Main
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Function UploadCount() As Integer
        Return If(Directory.Exists(Uploads), Directory.GetFiles(Uploads, "*", SearchOption.AllDirectories).Length, 0)
    End Function

    Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline = Date.Now.AddSeconds(30)
        While Not condition() AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(condition(), "timed out")
    End Sub

    ' Calls a control's protected On... method, as a key press or a click does.
    Sub Raise(control As Control, method As String, e As EventArgs)
        control.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {e})
    End Sub

End Module

' Dismisses each message box that opens, from any thread, and keeps its text.
Class Boxes
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly dismissed As New HashSet(Of Form)
    Private ReadOnly timer As Threading.Timer

    Public Sub New()
        ' Windows Forms sets itself up on this thread first: set up from two threads at once, it can fail.
        Application.DoEvents()
        timer = New Threading.Timer(AddressOf Dismiss, Nothing, 100, 100)
    End Sub

    Private Sub Dismiss(state As Object)
        SyncLock Shown
            Try
                For Each box In Application.OpenForms.Cast(Of Form).ToArray()
                    If box.GetType().Name = "MessageBoxForm" AndAlso dismissed.Add(box) Then
                        Shown.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                        box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
                    End If
                Next
            Catch ex As InvalidOperationException ' the forms changed while read: the next tick reads them again
            End Try
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub

End Class
