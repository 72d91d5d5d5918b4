''' <summary>
''' Registers two FTDI driver INF files, ftdiport.inf and then ftdibus.inf, with Windows through the
''' setupapi function SetupCopyOEMInf. The INF folder comes from the command-line arguments, and
''' each failed copy is reported in its own message box.
''' </summary>
Module Module1

    Private Declare Function SetupCopyOEMInf Lib "setupapi.dll" Alias "SetupCopyOEMInfA" (ByVal SourceInfFileName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal OEMSourceMediaLocation As String, ByVal OEMSourceMediaType As Long, ByVal CopyStyle As Long, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal DestinationInfFileName As String, ByVal DestinationInfFileNameSize As Long, ByRef RequiredSize As Long, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal DestinationInfFileNameComponent As String) As Boolean


    Sub Main(ByVal args As String())

        Dim rv As Boolean
        Dim doLog As Boolean = False

        Dim workingDir As String = ""

        ' With no arguments the INF names stay relative, so they resolve against the current
        ' directory.
        If args.Length = 0 Then
            workingDir = ""
        Else
            ' Arguments are rejoined with spaces, so a path split at its spaces is rebuilt:
            ' "C:\My" and "Tools\" give "C:\My Tools\drivers\". The argument must end in a
            ' backslash.
            workingDir = Join(args, " ") & "drivers\"
        End If

        rv = SetupCopyOEMInf(workingDir & "ftdiport.inf", Nothing, 1, 0, Nothing, 0, 0, Nothing)
        If rv = False Then
            MsgBox("Could not install the device driver for Trackstick Mini (ftdiport)", MsgBoxStyle.Critical)
        ElseIf doLog = True Then
            MsgBox("Driver installed")
        End If

        ' This runs whatever the first call returned.
        rv = SetupCopyOEMInf(workingDir & "ftdibus.inf", Nothing, 1, 0, Nothing, 0, 0, Nothing)
        If rv = False Then
            MsgBox("Could not install the device driver for Trackstick Mini (ftdibus)", MsgBoxStyle.Critical)
        ElseIf doLog = True Then
            MsgBox("Driver installed")
        End If
    End Sub

End Module
