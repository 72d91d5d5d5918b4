Imports Renvidor.Trackstick
Imports System.Net
Imports System.IO

Public Class Main
    Private bDownloadDataDone As Boolean = False
    Private bTracksticPresent As Boolean = False
    Private baRawData As Byte() 'Byte array var statisk. så den kan tilhøre flere metoder og eventhandlers

    Private iUserId As Integer

    Private Sub UploadBtn_Click(sender As Object, e As EventArgs) Handles UploadBtn.Click
        '--- Vis ure tegn ---
        Cursor.Current = Cursors.WaitCursor


        '--- Først hvis den siger afbryd 

        If UploadBtn.Text = "Afslut" Then
            Me.Close()
            Exit Sub
        End If

        '--- Annullerer download
        If BackgroundWorker1.IsBusy Then
            BackgroundWorker1.CancelAsync()
            UploadBtn.Text = "Upload"
            bDownloadDataDone = False
            Exit Sub
        End If

        '--- Trackstick kontrolleres allerede
        If CheckBatteryWorker.IsBusy Then
            Exit Sub
        End If

        '--- Start download
        bDownloadDataDone = False

        '--- Kontrollere internet forbindelse
        ProgressBar1.Visible = True
        ProgressBar1.Value = 12
        TbStatus.Text = "Kontrollere internet forbindelse"
        If Not (IsConnectionAvailable()) Then
            MsgBox("Ingen forbindelse til internettet", MsgBoxStyle.Critical, "Brimelia")
            Exit Sub
        End If
        '----------------------------------------------------


        '--- Kontrollere Trackstick ---
        ProgressBar1.Value = 25
        TbStatus.Text = "Kontrollere Trackstick"
        CheckBatteryWorker.RunWorkerAsync()
        While (CheckBatteryWorker.IsBusy)
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        End While

        '--- Skift cursor
        Cursor.Current = Cursors.Default

        '--- Hvis trackstick ikke er tilsluttet så stop
        If Not bTracksticPresent Then
            Exit Sub
        End If

        '--- Kontrollere brugernavn ---
        ProgressBar1.Value = 50
        TbStatus.Text = "Kontrollere Brugernavn og Password"
        iUserId = CheckAuth()

        If iUserId = 0 Then
            MsgBox("Brugernavn eller password forkert", MsgBoxStyle.Critical, "Brimelia")
            Exit Sub
        End If

        ProgressBar1.Value = 60
        UploadBtn.Text = "Annullere"
        TbStatus.Text = "Henter Data... Vent venligst"
        Cursor.Current = Cursors.WaitCursor

        If BackgroundWorker1.IsBusy Then
        Else
            BackgroundWorker1.RunWorkerAsync()
        End If

    End Sub


    


    Public Function uploadDataNew(ByVal iUserId As Integer, ByVal data As Byte()) As Boolean
        Try
            Dim boundary As String = "---------------------------41184676334"

            Dim request As WebRequest = WebRequest.Create(My.Settings.TrackstickApiUrl & "uploaddata.php")
            request.Method = "POST"
            request.ContentType = "multipart/form-data; boundary=" + boundary


            ' Create the header for the file
            Dim tmpString As String = ""
            tmpString += ("-----------------------------41184676334" + vbCrLf)
            tmpString += ("Content-Disposition: form-data; name=""u""" + vbCrLf)
            tmpString += vbCrLf
            tmpString += (iUserId.ToString() + vbCrLf)
            tmpString += "-----------------------------41184676334" + vbCrLf
            tmpString += "Content-Disposition: form-data; name=""d""; filename=""GrandCanyon.jpg""" + vbCrLf
            tmpString += "Content-Type: image/jpeg" + vbCrLf
            tmpString += vbCrLf

            Dim headerBuffer As Byte() = System.Text.Encoding.UTF8.GetBytes(tmpString)

                ' Create the footer
            tmpString = ""
            tmpString += (vbCrLf)
            tmpString += ("-----------------------------41184676334--" + vbCrLf)
            Dim footerBuffer As Byte() = System.Text.Encoding.UTF8.GetBytes(tmpString)

            ' Create the total buffer
            Dim buffer As Byte() = New Byte(headerBuffer.Length + footerBuffer.Length + data.Length - 1) {}
            ' Copy header, file and footer to buffer
            headerBuffer.CopyTo(buffer, 0)
            data.CopyTo(buffer, headerBuffer.Length)
            footerBuffer.CopyTo(buffer, headerBuffer.Length + data.Length)

            ' We need to count how many bytes we're sending.
            request.ContentLength = buffer.Length

            Dim requestStream As Stream
            requestStream = request.GetRequestStream

            ' Send the data
            requestStream.Write(buffer, 0, buffer.Length)
            requestStream.Close()

            Dim response As WebResponse = request.GetResponse
            Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)
            requestStream = response.GetResponseStream()

            Dim reader As New StreamReader(requestStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            reader.Close()
            requestStream.Close()
            response.Close()

            If responseFromServer = "ok" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function


    Public Function uploadData(ByVal iUserId As Integer, ByVal data As Byte()) As Boolean
        Try
            Dim request As WebRequest = WebRequest.Create(My.Settings.TrackstickApiUrl & "uploaddata.php")
            ' Set the Method property of the request to POST.
            request.Method = "POST"
            ' Convert string to byte data. 
            Dim strData As String = "u=" + iUserId.ToString() + "&d="

            Dim byteArrayDataSet As Byte() = System.Text.Encoding.UTF8.GetBytes(strData)


          
            Dim newData(0 To byteArrayDataSet.Length + data.Length - 1) As Byte
            byteArrayDataSet.CopyTo(newData, 0)
            data.CopyTo(newData, byteArrayDataSet.Length)

            ' Set the ContentType property of the WebRequest.
            request.ContentType = "application/x-www-form-urlencoded"
            ' Set the ContentLength property of the WebRequest.
            request.ContentLength = newData.Length
            ' Get the request stream.
            Dim dataStream As Stream = request.GetRequestStream
            ' Write the data to the request stream.
            dataStream.Write(newData, 0, newData.Length)
            ' Close the Stream object.
            dataStream.Close()
            ' Get the response.
            Dim response As WebResponse = request.GetResponse
            ' Display the status.
            Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)
            ' Get the stream containing content returned by the server.
            dataStream = response.GetResponseStream
            ' Open the stream using a StreamReader for easy access.
            Dim reader As New StreamReader(dataStream)
            ' Read the content.
            Dim responseFromServer As String = reader.ReadToEnd
            ' Clean up the streams.
            reader.Close()
            dataStream.Close()
            response.Close()

            If responseFromServer = "Ok" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    '--- Vi checker at brugernavn og password stemmer overens
    Public Function CheckAuth() As Integer
        Try
            Dim request As WebRequest = WebRequest.Create(My.Settings.TrackstickApiUrl & "auth.php")
            ' Set the Method property of the request to POST.
            request.Method = "POST"
            ' Convert string to byte data.
            Dim strData As String = "u=" + Uri.EscapeDataString(TbUsername.Text) + "&p=" + Uri.EscapeDataString(TbPassword.Text)
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(strData)

            ' Set the ContentType property of the WebRequest.
            request.ContentType = "application/x-www-form-urlencoded"
            ' Set the ContentLength property of the WebRequest.
            request.ContentLength = byteArray.Length
            ' Get the request stream.
            Dim dataStream As Stream = request.GetRequestStream
            ' Write the data to the request stream.
            dataStream.Write(byteArray, 0, byteArray.Length)
            ' Close the Stream object.
            dataStream.Close()
            ' Get the response.
            Dim response As WebResponse = request.GetResponse
            ' Display the status.
            Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)
            ' Get the stream containing content returned by the server.
            dataStream = response.GetResponseStream
            ' Open the stream using a StreamReader for easy access.
            Dim reader As New StreamReader(dataStream)
            ' Read the content.
            Dim responseFromServer As String = reader.ReadToEnd
            ' Clean up the streams.
            reader.Close()
            dataStream.Close()
            response.Close()

            If responseFromServer = "Ok" Then
                Return Convert.ToInt32(TbUsername.Text.Trim())
            Else
                Return 0
            End If

        Catch ex As Exception
            Return 0
        End Try

    End Function

    '--- Tjekker om der er forbindelse til internettet
    Function IsConnectionAvailable() As Boolean

        ' Resolve the remote URL
        Dim objUrl As New Uri(My.Settings.ConnectionCheckUrl)

        ' Create a new WebRequest object to the mentioned URL.

        Dim objWebReq As WebRequest = WebRequest.Create(objUrl)

        Dim objResp As WebResponse
        Try
            ' Attempt to get a response from the server
            objResp = objWebReq.GetResponse()
            objResp.Close()
            objWebReq = Nothing
            Return True
        Catch ex As Exception
            objWebReq = Nothing
            Return False
        End Try
    End Function

    '--- Gøre programmet klar til at modtage input fra brugeren (cursor)
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Show()
        TbUsername.Focus()
    End Sub

    '--- Downloader data i background
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        '--- Først kontrollere for trackstick

        Dim track As Trackstick
        track = New Trackstick

        '--- Hvis ingen trackstick, så fortrydere
        Dim bRet As Boolean = False
        Dim iCount As Integer = 0
        bRet = track.GetDevicesCount(iCount)
        If Not bRet Or iCount = 0 Then
            MsgBox("Indsæt Trackstick i computeren, eller fejl på enhed", MsgBoxStyle.Critical, "Brimelia")
            e.Result = "Error"
            Exit Sub
        End If

        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        '--- Start download af data i byte array arg, sidste parameter er udførelsesfremgang
        Cursor.Current = Cursors.WaitCursor
        Dim iDownloaded As Integer
        Dim iDownloadLength As Integer
        bRet = track.DownloadData(iDownloaded, iDownloadLength, worker)

        '--- Skulle der ske fejl så stop
        If Not bRet Then
            MsgBox("Fejl under Download af data, kan skyldes tom enhed", MsgBoxStyle.Critical, "Brimelia")
            e.Result = "Error"
            Exit Sub
        End If

        '--- Notice our percentage
        Dim dProcentage As Double = iDownloaded / iDownloadLength

        '--- Download gennemført, men der kom en fejl minimum skal readAtOnce være imøde kommende
        If (dProcentage < 0.9) Then
            MsgBox("Fejl under Download af data", MsgBoxStyle.Critical, "Brimelia")
            e.Result = "Error"
            Exit Sub
        End If

        '--- Henter raw byte array i den statiske array
        baRawData = track.GetRawData()
        e.Result = "Ok"
        Cursor.Current = Cursors.Default
    End Sub

    '--- Download er fuldført.
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted

        '--- Hvis download fejler, er der allerede vist fejlbesked
        If e.Result = "Error" Then
            bDownloadDataDone = False
            Exit Sub
        End If

        '--- Download sket med succes
        bDownloadDataDone = True

        '--- Upload data
        Dim bRet As Boolean
        bRet = uploadDataNew(iUserId, baRawData)

        If Not bRet Then
            MsgBox("Problemer med at uploade data", MsgBoxStyle.Critical, "Brimelia")
            UploadBtn.Text = "Upload"
            Exit Sub
        End If

        '--- Opdatere bar
        ProgressBar1.Value = 100
        ProgressBar1.Hide()

        '--- Slette data i trackstick
        Dim track As Trackstick
        track = New Trackstick

        track.EraseData()

        '--- Vis fuldført
        TbStatus.Text = "Overførslen er fuldført"
        SeRuterLink.Visible = True

        UploadBtn.Text = "Afslut"

        'Vigtig tingen, den skjuler form og viser den igen
        Application.DoEvents()

    End Sub

    '--- Opdatere fremgangsbar
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        ProgressBar1.Value = e.ProgressPercentage
    End Sub

    '--- Onkeypress for at starte uploader baseret på tast "enter"
    Private Sub TbPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TbPassword.KeyPress
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
            UploadBtn.PerformClick()
        End If
    End Sub

    '--- Check trackstick mens der downloades
    Private Sub CheckBatteryWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles CheckBatteryWorker.DoWork
        Dim track As Trackstick
        track = New Trackstick


        '--- Først trackstick info
        Dim bRet As Boolean
        Dim iFirmMaj As Integer
        Dim iFirmMin As Integer
        Dim iPtsTotal As Integer
        Dim iPtsUsed As Integer
        Dim iBattery As Integer
        Dim iIsCharging As Integer
        bRet = track.GetDevicesInfoEx(iFirmMaj, iFirmMin, iPtsTotal, iPtsUsed, iBattery, iIsCharging)
        If bRet Then
            e.Result = Str(iBattery)
        Else
            MsgBox("Ingen trackstick tilsluttet", MsgBoxStyle.Critical, "Brimelia")
            e.Result = "Error"
            Exit Sub
        End If

        Threading.Thread.Sleep(1000)
    End Sub

    '--- Opdatere resultat efter batteridøger check
    Private Sub CheckBatteryWorker_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles CheckBatteryWorker.RunWorkerCompleted
        '--- Ingen trackstick .. fortryd ...
        If e.Result = "Error" Then
            Exit Sub
        End If

        '--- Trackstick i port klar til download
        bTracksticPresent = True
        Dim iBatteri As Integer
        iBatteri = e.Result

        '--- Set status
        Label3.Visible = True
        Label4.Visible = True
        BatteriBar.Visible = True
        labelBattaryLevel.Text = Str((iBatteri + 1) * 10) & "%"
        BatteriBar.Maximum = 100
        BatteriBar.Value = (iBatteri + 1) * 10
        labelBattaryCharged.Text = "Ja"
    End Sub

    '--- Hvis man klikker på link så åbner vi en browser
    Private Sub SeRuterLink_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles SeRuterLink.LinkClicked
        Dim url As String = "https://login.tripservice.example"
        System.Diagnostics.Process.Start(url)
    End Sub

End Class
