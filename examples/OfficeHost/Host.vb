' OfficeHost: does the Office host's part for one of the three add-ins, and no more.
'   OfficeHost excel|word|powerpoint [document ...]
' It creates the host stand-in's Application, opens the documents, loads the add-in by its ProgId
' as Office would, connects it (and the Fusion stand-in to it), then reads commands from standard
' input, one a line (see Usage). Message boxes are printed and answered from the next input line
' when that line names one of their buttons; otherwise the first button is pressed.
Imports System.Windows.Forms
Imports AddinExpress.MSO

''' <summary>What one Office program does for the host: its application, its documents and the
''' commands that act on them (select, type, print, save, and the translator's close).</summary>
Public Interface IHostSide
    ReadOnly Property ProgId As String
    ReadOnly Property Application As Object
    Sub Open(ByVal path As String)
    ''' <summary>Runs one host command; False when the verb is not this host's.</summary>
    Function Run(ByVal verb As String, ByVal arg As String) As Boolean
    ReadOnly Property Usage As String
End Interface

Public Module Host

    Public Addin As ADXAddinModule
    Public Side As IHostSide
    Private ReadOnly pending As New Queue(Of String)
    Private input As IO.TextReader = Console.In

    Public Const Usage As String =
        "click <caption>      click a toolbar, menu or ribbon button" & vbLf &
        "key <keys>           press a keyboard shortcut, e.g. key Alt+Home" & vbLf &
        "keydown <vk> [ctrl]  a key goes down (virtual key code), for OnKeyDown" & vbLf &
        "answer <path>        the file the next file dialog returns" & vbLf &
        "fusion memory|calls  what the Fusion stand-in holds or received" & vbLf &
        "fusion store <source> => <target>   put a pair in Fusion's memory" & vbLf &
        "fusion stop|start    Fusion not running / running" & vbLf &
        "quit                 unload the add-in and end"

    ''' <summary>Creates the host side for a kind of host: the class &lt;kind&gt;Side.</summary>
    Public Function CreateSide(ByVal kind As String) As IHostSide
        Dim t As Type = Type.GetType("OfficeHost." & kind & "Side", False, True)
        If t Is Nothing Then Throw New ArgumentException("Unknown host: " & kind)
        Return CType(Activator.CreateInstance(t), IHostSide)
    End Function

    ''' <summary>Loads the side's add-in by its ProgId into the side's application, as Office
    ''' does, and lets the Fusion stand-in call it back.</summary>
    Public Function Connect(ByVal aSide As IHostSide) As ADXAddinModule
        Side = aSide
        Addin = ADXAddinModule.Load(aSide.ProgId, aSide.Application)
        Fusion.Server.Client = Addin
        Return Addin
    End Function

    ''' <summary>Who answers message boxes: given the text and the button captions, the caption
    ''' to press. OfficeHost asks its input; tests set their own.</summary>
    Public Answer As Func(Of String, String(), String) = AddressOf AnswerFromInput

    Private ReadOnly watcher As New Timer With {.Interval = 50}

    ''' <summary>Starts answering message boxes shown on this thread.</summary>
    Public Sub WatchDialogs()
        RemoveHandler watcher.Tick, AddressOf AnswerDialogs
        AddHandler watcher.Tick, AddressOf AnswerDialogs
        watcher.Start()
    End Sub

    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.GetType().FullName.EndsWith("MessageBoxForm") Then Continue For
            Dim textField = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim text As String = CStr(textField?.GetValue(f))
            Dim buttons = f.Controls.OfType(Of Button)().OrderBy(Function(b) b.Left).ToList()
            Dim choice As String = Answer(text, buttons.Select(Function(b) b.Text).ToArray())
            Dim pick = If(buttons.FirstOrDefault(Function(b) String.Equals(b.Text, choice, StringComparison.OrdinalIgnoreCase)), buttons.FirstOrDefault())
            If pick IsNot Nothing Then pick.PerformClick() Else f.Close()
        Next
    End Sub

    Private Function AnswerFromInput(ByVal text As String, ByVal buttons As String()) As String
        Console.WriteLine("[message] " & text.Replace(vbCr, "").Replace(vbLf, " ") & " [" & String.Join("/", buttons) & "]")
        Dim line As String = NextLine()
        If line IsNot Nothing AndAlso buttons.Contains(line.Trim(), StringComparer.OrdinalIgnoreCase) Then Return line.Trim()
        If line IsNot Nothing Then pending.Enqueue(line)
        Return buttons.FirstOrDefault()
    End Function

    Private Function NextLine() As String
        If pending.Count > 0 Then Return pending.Dequeue()
        Return input.ReadLine()
    End Function

    Public Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: OfficeHost excel|word|powerpoint [document ...]")
            Return 2
        End If
        Dim aSide As IHostSide = CreateSide(args(0))
        For Each doc As String In args.Skip(1)
            aSide.Open(doc)
        Next
        Dim nextFile As String = Nothing
        Microsoft.Office.Core.FileDialog.Chooser = Function(d)
                                                       Dim f As String = nextFile
                                                       nextFile = Nothing
                                                       Console.WriteLine("[dialog] " & d.Title & ": " & If(f, "(cancelled)"))
                                                       Return f
                                                   End Function
        WatchDialogs()
        Connect(aSide)
        Console.WriteLine("OfficeHost: " & aSide.ProgId & " loaded. Commands:" & vbLf & Usage & vbLf & aSide.Usage)
        Do
            Dim line As String = NextLine()
            If line Is Nothing Then Exit Do
            line = line.Trim()
            If line = "" OrElse line.StartsWith("#") Then Continue Do
            Dim sp As Integer = line.IndexOf(" "c)
            Dim verb As String = If(sp < 0, line, line.Substring(0, sp)).ToLowerInvariant()
            Dim arg As String = If(sp < 0, "", line.Substring(sp + 1).Trim())
            Console.WriteLine("> " & line)
            Try
                Select Case verb
                    Case "quit", "exit" : Exit Do
                    Case "click" : If Not Addin.Click(arg) Then Console.WriteLine("no button: " & arg)
                    Case "key" : If Not Addin.PressShortcut(arg) Then Console.WriteLine("no shortcut: " & arg)
                    Case "keydown"
                        Dim parts = arg.Split(" "c)
                        Console.WriteLine(If(Addin.KeyDown(CInt(parts(0)), parts.Contains("ctrl")), "handled", "passed"))
                    Case "answer" : nextFile = arg
                    Case "fusion" : RunFusion(arg)
                    Case Else
                        If Not aSide.Run(verb, arg) Then Console.WriteLine("unknown command: " & verb)
                End Select
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
            Application.DoEvents()
        Loop
        Addin.Unload()
        Return 0
    End Function

    Private Sub RunFusion(ByVal arg As String)
        Select Case arg.Split(" "c)(0).ToLowerInvariant()
            Case "memory"
                For Each p In Fusion.Server.Memory
                    Console.WriteLine(p.Key & " => " & p.Value)
                Next
            Case "calls"
                For Each c In Fusion.Server.Received
                    Console.WriteLine(c)
                Next
            Case "store"
                Dim pair = arg.Substring(6).Split(New String() {"=>"}, StringSplitOptions.None)
                Fusion.Server.Store(pair(0).Trim(), pair(1).Trim())
            Case "stop" : Fusion.Server.Running = False
            Case "start" : Fusion.Server.Running = True
        End Select
    End Sub

End Module
