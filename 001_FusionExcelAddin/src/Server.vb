Option Strict Off
Option Explicit On


Public Module Server
    Public Const FusionServerName As String = "Fusion.Server"
    Public FusionServer As Object 'Fusion.Server

    Public Function GetFusionServerNoCreate() As Object
        On Error Resume Next
        ' A failed lookup must not leave the server found last time.
        FusionServer = Nothing
        ' Errors are suppressed, so callers must test the result. Error 429 means no instance is
        ' running, so none is made; after any other error the running server is looked up by path.
        FusionServer = GetObject(vbNullString, FusionServerName)
        If FusionServer Is Nothing And Err.Number <> 429 Then
            Err.Clear()
            FusionServer = GetObject("", FusionServerName)
        End If
        GetFusionServerNoCreate = FusionServer
    End Function

    Public Function GetFusionServer() As Object
        On Error Resume Next
        FusionServer = GetObject(vbNullString, FusionServerName)
        If FusionServer Is Nothing Or Err.Number = 429 Then
            Err.Clear()
            FusionServer = GetObject("", FusionServerName)
        End If
        If FusionServer Is Nothing Then
            ' Only this variant falls back to creating a new server object.
            FusionServer = CreateObject(FusionServerName)
        End If
        GetFusionServer = FusionServer
    End Function
    Public Sub CloseFusionServer()
        FusionServer = Nothing
    End Sub
    ''' <summary>
    ''' Returns True when a server object is obtained. Otherwise it warns the user, unless silent is
    ''' set.
    ''' </summary>
    Public Function IsFusionRunning(Optional ByVal silent As Boolean = False) As Boolean
        IsFusionRunning = False
        FusionServer = GetFusionServerNoCreate()
        If FusionServer Is Nothing Then
            'The Fusion Server could not be found
        Else
            IsFusionRunning = True
            Exit Function
        End If
        If silent = False Then
            MsgBox(msgFusionNotRunning, MsgBoxStyle.Exclamation, titleFusionExclamation)
        End If
    End Function

End Module
