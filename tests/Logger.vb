' Plugs in and pulls out the logger stand-in (stubs/libtrackstick), a folder named by TRACKSTICK_DIR.
Module Logger

    ''' <summary>
    ''' One line per point, five seconds apart: date, time, then the latitude and longitude that the
    ''' download tests decode.
    ''' </summary>
    Public ReadOnly Trip As String() = {
        "2026-12-01 10:00:00 55.6761 12.5683 35.5 12",
        "2026-12-01 10:00:05 55.6770 12.5690 40 12",
        "2026-12-01 10:00:10 55.6780 12.5700 42.5 13"}

    ''' <summary>
    ''' Each call makes a new folder and repoints TRACKSTICK_DIR, so the last plug wins; with no
    ''' points, the logger is empty.
    ''' </summary>
    Function Plug(ParamArray points As String()) As String
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "trackstick-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllLines(IO.Path.Combine(dir, "points"), points)
        IO.File.WriteAllText(IO.Path.Combine(dir, "delay"), "0")
        Environment.SetEnvironmentVariable("TRACKSTICK_DIR", dir)
        Return dir
    End Function

    Sub Unplug()
        Environment.SetEnvironmentVariable("TRACKSTICK_DIR", Nothing)
    End Sub

End Module
