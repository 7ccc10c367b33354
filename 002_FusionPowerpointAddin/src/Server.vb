Module Server
    Public FusionServer As Object
    Public Const FusionServerName As String = "Fusion.Server"

    Public Function GetFusionServerNoCreate() As Object
        ' Errors are swallowed, so callers must check the result for Nothing.
        On Error Resume Next
        ' A failed lookup must not leave the server found last time.
        FusionServer = Nothing
        FusionServer = GetObject(, FusionServerName)
        ' Error 429 means no instance is running, so none is made. Any other error means the
        ' running instance could not be looked up this way, so a second lookup is tried.
        If FusionServer Is Nothing And Err.Number <> 429 Then
            Err.Clear()
            FusionServer = GetObject("", FusionServerName)
            ' ignore any errors
        End If
        Return FusionServer
    End Function

    Public Function GetFusionServer() As Object
        On Error Resume Next
        FusionServer = GetObject(, FusionServerName)
        If FusionServer Is Nothing Or Err.Number = 429 Then
            Err.Clear()
            FusionServer = GetObject("", FusionServerName)
        End If

        ' CreateObject is the last resort and runs only when both lookups left Nothing or raised
        ' 429.
        If FusionServer Is Nothing Or Err.Number = 429 Then
            Err.Clear()
            FusionServer = CreateObject(FusionServerName)
        End If
        Return FusionServer
    End Function

    Public Sub CloseFusionServer()
        FusionServer = Nothing
    End Sub

    ' test whether the fusion server can be got; if not, tell the user to launch it.
    Function IsFusionRunning(Optional Silent As Boolean = False) As Boolean
        Dim IsRunning As Boolean = False
        ' This overwrites the shared FusionServer field.
        FusionServer = GetFusionServerNoCreate()
        If FusionServer Is Nothing = True Then
            ' go on (not running)
        Else
            IsRunning = True
            GoTo gtExitFunction
        End If

        ' tell the user to start fusion.
        If Silent = False Then MsgBox("Fusion is not runnning!" & vbCrLf & "Launch Fusion from your start menu or the desktop shortcut.", MsgBoxStyle.Exclamation, Title:="Fusion Information Message")

gtExitFunction:
        Return IsRunning
    End Function

End Module
