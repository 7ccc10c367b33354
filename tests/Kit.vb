' Test kit, linked into each test project: starts an add-in in its host stand-in the way
' OfficeHost does, with a fresh Fusion stand-in, and answers the message boxes it shows.
Imports AddinExpress.MSO

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module Kit
    ''' <summary>Texts of the message boxes shown since Start, oldest first.</summary>
    Public ReadOnly Shown As New List(Of String)
    ''' <summary>Buttons to press, in order; when empty the first button is pressed.</summary>
    Public ReadOnly Replies As New Queue(Of String)
    ''' <summary>The file the next file dialog returns.</summary>
    Public NextFile As String

    Public Function Start(ByVal side As OfficeHost.IHostSide) As ADXAddinModule
        Fusion.Server.Reset()
        Shown.Clear()
        Replies.Clear()
        NextFile = Nothing
        Microsoft.Office.Core.FileDialog.Chooser = Function(d) NextFile
        OfficeHost.Host.Answer = Function(text, buttons)
                                     Shown.Add(text)
                                     Return If(Replies.Count > 0, Replies.Dequeue(), buttons(0))
                                 End Function
        OfficeHost.Host.WatchDialogs()
        Return OfficeHost.Host.Connect(side)
    End Function

    ''' <summary>A new empty folder for a test's files.</summary>
    Public Function TempDir() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "fusiontest_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function
End Module
