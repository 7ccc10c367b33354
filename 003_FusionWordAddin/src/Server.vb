Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices


Public Module Server

    Public FusionServer

    Public Const FusionServerName = "Fusion.Server"


    ''' <summary>
    ''' On Error Resume Next makes a failed lookup leave FusionServer as Nothing instead of raising,
    ''' so callers must test the result for Nothing.
    ''' </summary>
    Public Function GetFusionServerNoCreate()
        ' check to see if Fusion is running
        On Error Resume Next
        ' A failed lookup must not leave the server found last time.
        FusionServer = Nothing
        ' With the path omitted, GetObject only attaches to an instance that is already running.
        ' When there is none, error 429 is raised and swallowed here, and no server is made. Any
        ' other error means the running instance could not be looked up this way; the path form
        ' is tried then.
        FusionServer = GetObject(, FusionServerName)
        If FusionServer Is Nothing And Err.Number <> 429 Then
            Err.Clear()
            FusionServer = GetObject("", FusionServerName)
        End If
        Return FusionServer
    End Function

    Public Function GetFusionServer()
        ' verify Fusion server is running
        On Error Resume Next
        FusionServer = GetObject("", FusionServerName)
        If FusionServer Is Nothing Then
            FusionServer = CreateObject(FusionServerName)
        End If
        Return FusionServer
    End Function

    Public Sub CloseFusionServer()
        ' release the server object
        FusionServer = Nothing
    End Sub

    ''' <summary>
    ''' Returns True when a server object was obtained. Unless Silent is set, a message box is shown
    ''' when it was not.
    ''' </summary>
    Public Function IsFusionRunning(Optional ByVal Silent As Boolean = False) As Boolean
        Dim lfusionrunning As Boolean = False
        ' see if fusion is running.
        ' return true if it is, false if not.  Get object return "nothing" if not running
        FusionServer = GetFusionServerNoCreate()
        If FusionServer Is Nothing Then
            ' skip
        Else
            lfusionrunning = True
            GoTo IsFusionRunningEnd
        End If
        If Not Silent Then
            MsgBox("Fusion Translate not runnning!" & vbNewLine & vbNewLine & "Fusion can be launched from the Windows Start Menu or " & vbNewLine & "from the desktop shortcut if one was created during installation.", vbInformation)
        End If
IsFusionRunningEnd:
        Return lfusionrunning
    End Function

End Module
