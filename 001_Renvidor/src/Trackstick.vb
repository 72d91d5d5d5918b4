''' <summary>
''' Wraps a native tracker-device library: it finds the first attached device and caches its serial,
''' downloads recorded data through a callback into an in-memory stream, and decodes that stream
''' into point records. The raw stream is the shared state: DownloadData or LoadData fill it,
''' SaveData writes it to a file, and GetRawData passes it to the native decoder. Most device calls
''' run init first so that the cached serial is set. The last three characters of the device name
''' hold a code that feeds an HTTP licence check and that GetNewKey writes back. CalculateRoutes
''' splits position rows into routes at time gaps, using the Haversine Distance.
''' </summary>
Public Class Trackstick

    ''' <summary>
    ''' Matches OnDataReceive and OnDataReceiveDebug, so either can be handed to
    ''' TrackStick_ReadRawData. The handler sets bWorkerCancled to True to pass a cancel request
    ''' back through the native call.
    ''' </summary>
    Delegate Sub OnDataReceiveCallBackDel(pData As IntPtr, dwCount As Integer, ByRef bWorkerCancled As Boolean)
    ''' <summary>
    ''' Empty until GetDeviceInfo runs, directly or through init. Once set, it is never refreshed,
    ''' so every later device call goes to that serial.
    ''' </summary>
    Private sSerial As String = ""

    ''' <summary>
    ''' Unmanaged buffer owned by this instance. GetRawData frees it and allocates it again on each
    ''' call.
    ''' </summary>
    Private m_PointsBuf As IntPtr
    Private m_PointsBufSize As Integer
    Private m_PointsCount As Integer

    ''' <summary>
    ''' Raw device bytes in arrival order. Downloads and LoadData only append to it and nothing
    ''' clears it, so data from several sources piles up in one buffer.
    ''' </summary>
    Private m_dataStream As New System.IO.MemoryStream
    ''' <summary>
    ''' Passed ByRef to TrackStick_ReadRawData, which fills in the byte count, and then copied out
    ''' to the caller.
    ''' </summary>
    Private dwTotalRead As Integer = 0
    Private backgroundworker As System.ComponentModel.BackgroundWorker
    Private iDataChunks As Integer

    Private iCalcDataChunks As Integer

    ''' <summary>
    ''' Last percentage sent, so progress is reported only when the rounded value changes. It is
    ''' shared by both callbacks and kept across calls.
    ''' </summary>
    Private iReportedPct As Integer = 0
    ''' <summary>
    ''' Expected download size, set by DownloadData. OnDataReceive divides by it, so DownloadData
    ''' must run before that callback is used.
    ''' </summary>
    Private iCalcDataSize As Integer = 0
    Private iDownloadedBytes As Integer = 0

    ''' <summary>
    ''' Called by the native reader once per chunk. It copies dwCount bytes from unmanaged memory,
    ''' appends them to m_dataStream and reports progress. A chunk with dwCount of zero or less only
    ''' checks for cancellation.
    ''' </summary>
    Public Sub OnDataReceive(ByVal pData As IntPtr, ByVal dwCount As Integer, ByRef bWorkerCancled As Boolean)

        Dim PartialData(dwCount) As Byte

        If dwCount > 0 Then
            Runtime.InteropServices.Marshal.Copy(pData, PartialData, 0, dwCount)
            m_dataStream.Write(PartialData, 0, dwCount)
            iDownloadedBytes = iDownloadedBytes + dwCount 'Cumulative Byte read

            ' Worked example: with iCalcDataSize of 33004 and 16502 bytes received so far,
            ' 16502/33004*100 = 50. The value can go past 100 if the device sends more than
            ' expected.
            Dim iCalcPCT As Integer = Math.Round(iDownloadedBytes / iCalcDataSize * 100)
            If iReportedPct <> iCalcPCT Then
                iReportedPct = iCalcPCT
                ' ReportProgress throws unless the worker was created with WorkerReportsProgress
                ' set to True.
                backgroundworker.ReportProgress(iReportedPct)
            End If

        End If

        ' Runs on every callback, empty chunks included, so a cancel request reaches the native
        ' reader at the next chunk.
        If backgroundworker.CancellationPending Then
            bWorkerCancled = True
        End If

    End Sub

    ''' <summary>
    ''' Chunk-based variant used by DownloadDataDebug. Progress is estimated from the number of
    ''' chunks, not bytes, and is stored but never reported, since no worker is used.
    ''' </summary>
    Public Sub OnDataReceiveDebug(ByVal pData As IntPtr, ByVal dwCount As Integer, ByRef bWorkerCancled As Boolean)

        Dim PartialData(dwCount) As Byte

        If dwCount > 0 Then
            Runtime.InteropServices.Marshal.Copy(pData, PartialData, 0, dwCount)
            m_dataStream.Write(PartialData, 0, dwCount)
            iDataChunks += 1

            ' Worked example: 1000 used points gives iCalcDataChunks = Round(1000/4.4) = 227, so
            ' the 114th chunk gives Round(50.2) = 50.
            Dim iCalcPCT As Integer = Math.Round(iDataChunks / iCalcDataChunks * 100)
            If iReportedPct <> iCalcPCT Then
                iReportedPct = iCalcPCT
            End If

        End If

    End Sub

    ''' <summary>
    ''' Two-pass decode: the first native call has a zero output pointer and only reports the point
    ''' count; the second fills a buffer sized from that count. The result is a managed copy of the
    ''' whole buffer. The stream must hold at least one byte, or indexing element 0 throws.
    ''' </summary>
    Public Function GetRawData() As Byte()

        Dim m_ByteBuffer() As Byte = m_dataStream.ToArray                   'Save Recived Data Locally
        Dim iFirstResult As Integer
        Dim iSecondResult As Integer

        Dim dwCount As Integer = 0

        ' Passing element 0 ByRef hands the native function the address of the start of the array,
        ' and BufLen gives its length.
        iFirstResult = decodePoints(m_ByteBuffer(0), m_ByteBuffer.Length, 0, dwCount) 'Execute the FIRST function with 0 value for Pointers

        ' Sized at 60 bytes per reported point; for example, 100 points need 6000 bytes. A count
        ' of zero gives a zero-byte allocation and an empty result.
        Dim dwBufSizeNeed As Integer = dwCount * 60

        ' Frees the buffer from the previous call before replacing it, so repeated calls do not
        ' leak unmanaged memory.
        If m_PointsBuf <> IntPtr.Zero Then
            Runtime.InteropServices.Marshal.FreeHGlobal(m_PointsBuf)
        End If
        m_PointsBuf = Runtime.InteropServices.Marshal.AllocHGlobal(dwBufSizeNeed)

        m_PointsBufSize = dwBufSizeNeed
        m_PointsCount = dwCount

        iSecondResult = decodePoints(m_ByteBuffer(0), m_ByteBuffer.Length, m_PointsBuf, dwCount) 'Execute the secondary Function with real pointer and lenght
        Dim m_PointsBuffer(dwBufSizeNeed - 1) As Byte
        Runtime.InteropServices.Marshal.Copy(m_PointsBuf, m_PointsBuffer, 0, dwBufSizeNeed)
        Return m_PointsBuffer

    End Function

    Public Declare Function TrackStick_GetDevicesCount Lib "libtrackstick.dll" (ByRef dwCount As Integer) As Integer
    Public Declare Function TrackStick_GetDevicesInfo Lib "libtrackstick.dll" (ByVal dwIndex As Integer, ByVal sDescription As System.Text.StringBuilder, ByVal dwDescBufLen As Integer, ByVal sSerial As System.Text.StringBuilder, ByVal dwSerialLen As Integer) As Integer

    Public Declare Function TrackStick_ReadRawData Lib "libtrackstick.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef sSerial As String, ByRef dwReaded As Integer, ByVal CallbackAddr As OnDataReceiveCallBackDel) As Integer
    Public Declare Function TrackStick_EraseDeviceData Lib "libtrackstick.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef sSerial As String) As Integer

    Public Declare Function TrackStick_DecodePoints Lib "libtrackstick.dll" (ByRef pRawData As Byte, ByVal BufLen As Integer, ByVal poutData As IntPtr, ByRef dwStoredPoints As Integer) As Integer
    Public Declare Function TrackStick_DecodeRoutes Lib "libtrackstick.dll" (ByRef pRawData As Byte, ByVal BufLen As Integer, ByVal poutData As IntPtr, ByRef dwStoredPoints As Integer) As Integer

    Public Declare Function TrackStick_GetRouteNumFromGeoPoint Lib "libtrackstick.dll" (ByRef pDecodedPoints As Byte, ByVal dwPtsCnt As Integer, ByVal lat As Double, ByVal lon As Double, ByVal deltaKM As Double, ByRef dwRouteNumber As Integer) As Integer
    Public Declare Function TrackStick_GetDevicesInfoEx Lib "libtrackstick.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef sSerial As String, ByRef dwFirmMaj As Integer, ByRef dwFirmMin As Integer, ByRef dwPtsTotal As Integer, ByRef dwPtsUsed As Integer, ByRef dwBattaryLevel As Integer, ByRef dwIsCharging As Integer) As Integer

    Public Declare Function TrackStick_GetName Lib "libtrackstick.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef sSerial As String, ByVal sName As System.Text.StringBuilder, ByVal dwNameBufLen As Integer) As Integer
    Public Declare Function TrackStick_SetName Lib "libtrackstick.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef sSerial As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef sName As String) As Integer

    Public Declare Function TrackStick_GetDateTime Lib "libtrackstick.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef sSerial As String, ByRef dwTimeType As Integer, ByRef dDateTime As Double) As Integer
    Public Declare Function TrackStick_GetTimeOffset Lib "libtrackstick.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef sSerial As String, ByRef dTimeOffset As Double) As Integer
    Public Declare Function TrackStick_SetTimeOffset Lib "libtrackstick.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef sSerial As String, ByVal dTimeOffset As Double, ByVal iAddHalfHour As Integer) As Integer

    ''' <summary>
    ''' The native result is an Integer; converting it to Boolean maps any nonzero value to True.
    ''' </summary>
    Public Function decodePoints(ByRef pRawData As Byte, ByVal BufLen As Integer, ByVal poutData As IntPtr, ByRef dwStoredPoints As Integer) As Boolean
        Return TrackStick_DecodePoints(pRawData, BufLen, poutData, dwStoredPoints)
    End Function

    ''' <summary>
    ''' Each Positions element is read as a row whose index 1 is an OLE Automation date, 2 and 3 are
    ''' latitude and longitude, and 4 is speed. A route opens at the first row with speed above 1
    ''' and closes when the gap to the previous row exceeds iWaitTime seconds. It is kept only if
    ''' its summed length is over minDistance metres. Each kept route is stored as {start time, stop
    ''' time, minutes, km, start lat, start lon, stop lat, stop lon}.
    ''' </summary>
    Private Function CalculateRoutes(Positions As Array, ByRef Routes As Object, iWaitTime As Integer) As Boolean

        Dim PositionData() As String
        Dim RouteData() As Object

        Dim TimeDiff As Double

        Dim minDistance As Integer = 100

        Dim maxRoutes As Integer = 200

        ' At most 200 routes are collected. Hitting the limit returns the full fixed-size array at
        ' once, skipping the trim at the end.
        ReDim RouteData(maxRoutes - 1)

        Dim TimeLast As Double
        Dim LatLast As Double
        Dim LonLast As Double
        Dim TimeStart As Double
        Dim LatStart As Double
        Dim LonStart As Double
        Dim TimeStop As Double
        Dim LatStop As Double
        Dim LonStop As Double
        Dim DistanceLast As Double
        Dim TimeDifference As Double

        Dim r As Integer = 0

        ReDim PositionData(6)

        For i As Integer = 0 To Positions.Length - 1
            PositionData = Positions(i)
            ' While no route is open, the row only becomes the new reference point. No distance is
            ' added until a moving row opens a route.
            If TimeStart = 0 Then
                If PositionData(4) > 1 Then 'krav om hastighed for at sætte start 1 km/t
                    TimeStart = PositionData(1)
                    LatStart = PositionData(2)
                    LonStart = PositionData(3)
                End If
                TimeLast = PositionData(1)
                LatLast = PositionData(2)
                LonLast = PositionData(3)
            Else
                ' A timestamp earlier than the previous row is clamped to the previous time, so
                ' the gap is zero and the row counts as part of the current route.
                If TimeLast > PositionData(1) Then
                    Debug.Print("Time: " & TimeLast & " > " & PositionData(1))
                    PositionData(1) = TimeLast
                End If
                TimeDifference = DateDiff(DateInterval.Second, Date.FromOADate(TimeLast), Date.FromOADate(PositionData(1)))

                If TimeDifference > iWaitTime Then 'Time between recordings > iWaitTime seconds = new route
                    TimeDiff = DateDiff(DateInterval.Minute, Date.FromOADate(TimeStart), Date.FromOADate(TimeStop))

                    ' Worked example: 1234.6 m rounds to 1235 and divides to 1.235 km. The row
                    ' that caused the split is not taken as the start of the next route; the next
                    ' row is checked for speed instead.
                    If DistanceLast > minDistance Then
                        DistanceLast = Math.Round(DistanceLast, 0) / 1000 'Konvert meter til km

                        RouteData(r) = {TimeStart, TimeStop, TimeDiff, DistanceLast, LatStart, LonStart, LatStop, LonStop}

                        r += 1

                        If r = maxRoutes Then
                            Routes = RouteData
                            Return True
                        End If

                    End If
                    TimeStart = 0
                    DistanceLast = 0
                Else
                    TimeStop = PositionData(1)
                    LatStop = PositionData(2)
                    LonStop = PositionData(3)
                    DistanceLast += Distance(LatLast, LonLast, PositionData(2), PositionData(3))
                    TimeLast = PositionData(1)
                    LatLast = PositionData(2)
                    LonLast = PositionData(3)
                End If
            End If
        Next

        ' Closes the route still open after the last row, using the same distance threshold as a
        ' split.
        If DistanceLast > minDistance Then
            DistanceLast = Math.Round(DistanceLast, 0) / 1000 'Konvert fra meter til kilometer
            RouteData(r) = {TimeStart, TimeStop, TimeDiff, DistanceLast, LatStart, LonStart, LatStop, LonStop}
            r += 1
        End If

        ' With no routes kept, r is 0 and this leaves a zero-length array rather than Nothing.
        ReDim Preserve RouteData(r - 1)
        Routes = RouteData 'Notice RouteData is now 0-based

        Return True

    End Function

    ''' <summary>
    ''' Reads the used-point count from the device to estimate the download size, then runs the
    ''' blocking native read with OnDataReceive as the per-chunk callback. It returns False at once
    ''' when the device reports no used points. The native Integer result becomes the Boolean, so
    ''' any nonzero value is True.
    ''' </summary>
    Public Function DownloadData(ByRef iTotalRead As Integer, ByRef iCalcRead As Integer, worker As System.ComponentModel.BackgroundWorker) As Boolean

        backgroundworker = worker

        Dim iResult As Integer
        Dim dwPtsTotal, dwFirmMin, dwFirmmaj, dwPtsUsed, dwDummy, dwDummy2 As Integer

        GetDevicesInfoEx(dwFirmmaj, dwFirmMin, dwPtsTotal, dwPtsUsed, dwDummy, dwDummy2)

        If dwPtsUsed = 0 Then 'No Data to download
            Return False
        End If

        ' Estimate is 33 bytes per point plus 4; for example, 1000 points gives 33004 bytes. It is
        ' returned to the caller through iCalcRead as well.
        iCalcDataSize = dwPtsUsed * 33 + 4
        iCalcRead = iCalcDataSize

        iResult = TrackStick_ReadRawData(sSerial.ToString, dwTotalRead, AddressOf OnDataReceive)
        iTotalRead = dwTotalRead

        ' Forces a final 100 percent even if the byte estimate was not reached exactly.
        backgroundworker.ReportProgress(100)

        Return iResult

    End Function

    Public Function DownloadDataDebug(ByRef iTotalRead As Integer) As Boolean

        Dim iResult As Integer
        Dim dwPtsTotal, dwFirmMin, dwFirmmaj, dwPtsUsed, dwDummy, dwDummy2 As Integer

        GetDevicesInfoEx(dwFirmmaj, dwFirmMin, dwPtsTotal, dwPtsUsed, dwDummy, dwDummy2)

        If dwPtsUsed = 0 Then 'No Data to download
            Return False
        End If

        ' Sets the chunk estimate that OnDataReceiveDebug divides by. It must be set before the
        ' read starts.
        iCalcDataChunks = Math.Round(dwPtsUsed / 4.4)

        iResult = TrackStick_ReadRawData(sSerial.ToString, dwTotalRead, AddressOf OnDataReceiveDebug)
        iTotalRead = dwTotalRead

        Return iResult

    End Function

    ''' <summary>
    ''' Always queries device index 0, the first device. The ByRef parameter sSerial hides the
    ''' field, so Me.sSerial is needed to cache the value for later calls.
    ''' </summary>
    Public Function GetDeviceInfo(ByRef sSerial As String, ByRef sDescription As String) As Boolean
        Dim dwResult As Integer
        Dim sDescriptionSb As New System.Text.StringBuilder(255)
        Dim sSerialSb As New System.Text.StringBuilder(255)

        dwResult = TrackStick_GetDevicesInfo(0, sDescriptionSb, 255, sSerialSb, 255)
        Me.sSerial = sSerialSb.ToString

        sDescription = sDescriptionSb.ToString
        sSerial = sSerialSb.ToString

        Return dwResult
    End Function

    Public Function GetDevicesCount(ByRef iCount As Integer) As Boolean
        Return TrackStick_GetDevicesCount(iCount)
    End Function

    ''' <summary>
    ''' Besides its own use, this is where DownloadData gets dwPtsUsed. If no serial can be found,
    ''' init fails silently and the call goes ahead with an empty serial.
    ''' </summary>
    Public Function GetDevicesInfoEx(ByRef dwFirmMaj As Integer, ByRef dwFirmMin As Integer, ByRef dwPtsTotal As Integer, ByRef dwPtsUsed As Integer, ByRef dwBattaryLevel As Integer, ByRef dwIsCharging As Integer) As Boolean
        init()
        Return TrackStick_GetDevicesInfoEx(sSerial, dwFirmMaj, dwFirmMin, dwPtsTotal, dwPtsUsed, dwBattaryLevel, dwIsCharging)
    End Function

    Public Function GetDevicesPtsUsed(ByRef dwPtsUsed As Integer) As Boolean
        init()
        Dim dwFirmMaj As Integer, dwFirmMin As Integer, dwBattaryLevel As Integer, dwIsCharging As Integer, dwPtsTotal As Integer
        Return TrackStick_GetDevicesInfoEx(sSerial, dwFirmMaj, dwFirmMin, dwPtsTotal, dwPtsUsed, dwBattaryLevel, dwIsCharging)
    End Function

    ''' <summary>
    ''' Always returns True with no device call.
    ''' </summary>
    Public Function Hello() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The stored name is read as 17 display characters followed by 3 code characters. Names
    ''' shorter than 20 characters are rejected. The code characters are cut out at index 17, and
    ''' the rest is trimmed of padding.
    ''' </summary>
    Public Function GetName(ByRef sDeviceName As String) As Boolean
        init()
        Dim iResult As Integer
        Dim sDeviceNameSB As New System.Text.StringBuilder(254)
        iResult = TrackStick_GetName(sSerial, sDeviceNameSB, 254)
        If sDeviceNameSB.Length < 20 Then  ' 17 char TRACKER PRO #26 + 3 chacter security "x0x0x0x" (note 2 nd digit is always "0" at least for current device
            Return False
        End If
        sDeviceNameSB.Remove(17, 3) ' Remove Security
        sDeviceName = sDeviceNameSB.ToString.Trim

        Return iResult
    End Function

    ''' <summary>
    ''' The 20-character limit matches the 17-plus-3 layout that GetName and GetSecurity expect,
    ''' which GetNewKey builds.
    ''' </summary>
    Public Function SetName(ByVal sNewDeviceName As String) As Boolean
        If sNewDeviceName.Length > 20 Then
            Return False
        End If
        init()
        Dim iResult As Integer
        iResult = TrackStick_SetName(sSerial, sNewDeviceName)
        Return iResult
    End Function

    ''' <summary>
    ''' Drops the first 17 characters of the name and turns each remaining character into its
    ''' decimal character code, with dashes after the first two. For example, "ABC" becomes
    ''' "65-66-67".
    ''' </summary>
    Public Function GetSecurity(ByRef sSecurity As String) As Boolean
        init()
        Dim iResult As Integer
        Dim sNameSB As New System.Text.StringBuilder(20)
        iResult = TrackStick_GetName(sSerial, sNameSB, 254)
        sSecurity = ""
        If sNameSB.Length < 20 Then  ' 17 char TRACKER PRO #26 + 3 chacter security "x0x0x0x" (note 2 nd digit is always "0" at least for current device
            Return False
        End If
        sNameSB.Remove(0, 17)
        For j As Integer = 0 To sNameSB.Length - 1
            sSecurity &= Asc(sNameSB(j).ToString)
            If j < 2 Then
                sSecurity += "-"
            End If
        Next

        Return iResult
    End Function

    ''' <summary>
    ''' Runs init first so the serial is set before the native erase call.
    ''' </summary>
    Public Function EraseData() As Boolean
        init()
        Return TrackStick_EraseDeviceData(sSerial)
    End Function

    ''' <summary>
    ''' Looks up the device only when no serial is cached yet. The string literals passed to the
    ''' ByRef parameters are copied into temporaries, so only the field keeps the result. With no As
    ''' clause, it returns Object.
    ''' </summary>
    Private Function init()
        If sSerial = "" Then
            If Not GetDeviceInfo("", "") Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The reply is read as "ok,&lt;date&gt;" or "err,&lt;code&gt;,&lt;date&gt;". Both forms return
    ''' True, and only the second fills iErrorNr. An empty reply, including a failed request, splits
    ''' into one empty item and returns False.
    ''' </summary>
    Public Function GetLicenceStopDate(ByRef sStopDate As String, Optional ByRef iErrorNr As Integer = Nothing) As Boolean
        Dim res As String = ""
        res = CheckLicense()
        Dim items() As String = Split(res, ",", , CompareMethod.Text)
        If items(0) = "ok" Then
            sStopDate = items(1)
            Return True
        ElseIf items(0) = "err" Then
            ' Implicit string-to-Integer conversion; a non-numeric code throws
            ' InvalidCastException.
            iErrorNr = items(1)
            sStopDate = items(2)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends the application version and the code from GetSecurity. Any request failure becomes an
    ''' empty string, which callers treat as neither "ok" nor "err".
    ''' </summary>
    Private Function CheckLicense() As String
        Dim sSecurity As String = ""
        GetSecurity(sSecurity)
        Dim res As String = ""
        Dim sQuery As String = "func=checklicense&ver=" & My.Application.Info.Version.ToString & "&security=" & sSecurity
        If APIRequest(sQuery, res) Then
            Return res
        Else
            Return ""
        End If
    End Function

    Public Function IsLicenseOk(ByRef iErrorNr As Integer, ByRef sErrorMsg As String) As Boolean
        Dim res As String = CheckLicense()
        Dim items() As String = Split(res, ",", , CompareMethod.Text)
        If items(0) = "ok" Then
            Return True
        ElseIf items(0) = "err" Then
            iErrorNr = items(1)
            sErrorMsg = items(2)
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' A reply of "ok,&lt;id&gt;,&lt;a-b-c&gt;" becomes a device name: a fixed prefix plus the id,
    ''' padded with spaces to 17 characters, then three characters built from the decimal codes.
    ''' This is the reverse of GetSecurity. The result of SetName is not checked.
    ''' </summary>
    Public Function GetNewKey(ByVal sSerial As String) As Boolean
        Dim res As String = ""
        Dim sQuery As String = "func=newlicense&serial=" & sSerial
        If Not APIRequest(sQuery, res) Then
            Return False
        End If
        Dim items() As String = Split(res, ",", , CompareMethod.Text)
        If items(0) = "ok" Then
            Dim sNotes As String = "Brimelia #" & items(1)
            While sNotes.Length < 17
                sNotes &= " "
            End While
            Dim sec() As String = Split(items(2), "-", , CompareMethod.Text) ' 49-52-55
            sNotes &= Chr(sec(0)) & Chr(sec(1)) & Chr(sec(2)) ' 1, 4, 7
            SetName(sNotes)
            Return True
        ElseIf items(0) = "err" Then
            MsgBox(items(2), MsgBoxStyle.Critical, "Brimelia")
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Posts sRequest form-encoded to the URL in application settings and returns the whole reply
    ''' body. Any exception makes it return False and leaves sResponse as it was.
    ''' </summary>
    Private Function APIRequest(ByVal sRequest As String, ByRef sResponse As String) As Boolean
        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse = Nothing
        Dim reader As System.IO.StreamReader
        Dim address As Uri
        Dim data As String
        Dim dataStream As System.IO.Stream
        Dim Encoder As System.Text.Encoding
        Try
            'Create a new WebRequest object to the specified website
            request = System.Net.WebRequest.Create(My.Settings.LicenceApiUrl)
            request.ContentType = "application/x-www-form-urlencoded" 'Set the ContentType
            ' The ASCII encoding below writes one byte per character, so the character count
            ' equals the byte count sent.
            request.ContentLength = sRequest.Length 'Set the content Length
            request.Method = "POST" 'Set the request to POST 
            request.AllowAutoRedirect = False 'Do not follow the response if Server tries to redirect
            dataStream = request.GetRequestStream() 'Get the lowlevel request stream
            Dim byteArray() As Byte = System.Text.Encoding.ASCII.GetBytes(sRequest) 'Translate the data to a array of bytes
            dataStream.Write(byteArray, 0, byteArray.Length) ' Write the request
            dataStream.Close()
            response = request.GetResponse() 'Get the response
            dataStream = response.GetResponseStream() ' Get the stream of data making up the response
            Encoder = System.Text.Encoding.GetEncoding("windows-1252") ' Brimelia API Output is encoded as windows-1252
            reader = New System.IO.StreamReader(dataStream, Encoder) 'Create a reader that we can use to easily read the data
            data = reader.ReadToEnd() ' Read the stream into a String
            reader.Close()
            dataStream.Close()
            response.Close()
        Catch ex As Exception
            Return False
        End Try
        sResponse = data
        Return True
    End Function

    ''' <summary>
    ''' Haversine distance in metres with a 6376.5 km radius. For example, 0.001 degrees of latitude
    ''' gives c ≈ 1.745e-5, which is about 111.3 m.
    ''' </summary>
    Private Function Distance(ByVal Lat1 As Double, ByVal Long1 As Double, ByVal Lat2 As Double, ByVal Long2 As Double) As Double

        Dim a As Double
        Dim c As Double
        Dim dLat As Double
        Dim dLon As Double
        Dim Lat1rad As Double
        Dim Lat2rad As Double

        Distance = Double.MinValue 'default

        'Convert from degrees to radians
        Lat1rad = Lat1 * 0.017453292519943295
        Long1 = Long1 * 0.017453292519943295
        Lat2rad = Lat2 * 0.017453292519943295
        Long2 = Long2 * 0.017453292519943295

        dLon = Long2 - Long1
        dLat = Lat2rad - Lat1rad

        'Haversine
        'used on very small distance
        'when both locations are fairly near each other
        a = (Math.Sin(dLat / 2) ^ 2) + ((Math.Cos(Lat1rad) * Math.Cos(Lat2rad)) * Math.Sin(dLon / 2) ^ 2)
        c = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))
        Distance = (6376.5 * c) * 1000

    End Function

    ''' <summary>
    ''' Writes the whole raw stream as is, replacing any existing file. The output can be read back
    ''' with LoadData.
    ''' </summary>
    Public Function SaveData(FileName As String) As Boolean


        Dim m_ByteBuffer() As Byte = m_dataStream.ToArray                   'Save Recived Data Locally
        Dim fl As New System.IO.FileStream(FileName, System.IO.FileMode.Create)
        fl.Write(m_ByteBuffer, 0, m_ByteBuffer.Length)
        fl.Close()
        fl = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Appends the file's bytes to m_dataStream without clearing it, so loading after a download
    ''' combines both. An empty file adds nothing and returns False.
    ''' </summary>
    Public Function LoadData(FileName As String) As Boolean

        Dim filesize As Long

        Dim TargetFile As New System.IO.FileInfo(FileName)
        Dim stream As System.IO.Stream = TargetFile.OpenRead()
        filesize = stream.Length
        If filesize > 0 Then
            Dim m_ByteBuffer(filesize - 1) As Byte
            stream.Read(m_ByteBuffer, 0, filesize)
            stream.Close()
            stream = Nothing
            m_dataStream.Write(m_ByteBuffer, 0, m_ByteBuffer.Length)

            Return True
        End If
        stream.Close()
        Return False
    End Function

End Class
