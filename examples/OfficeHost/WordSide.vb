' OfficeHost's Word side: the Word stand-in's application, its documents, and the commands that
' make, select, type, print, save and close them, and play the translator in Fusion.
Imports Word = Microsoft.Office.Interop.Word

Public Class WordSide
    Implements IHostSide

    Private ReadOnly app As New Word.Application
    ''' <summary>
    ''' The status bar text last printed; Run prints the status bar only when it differs from this
    ''' after a command it handled.
    ''' </summary>
    Private lastStatus As String = ""

    Public ReadOnly Property ProgId As String Implements IHostSide.ProgId
        Get
            Return "FusionWordAddin.AddinModule"
        End Get
    End Property

    Public ReadOnly Property Application As Object Implements IHostSide.Application
        Get
            Return app
        End Get
    End Property

    Public ReadOnly Property Usage As String Implements IHostSide.Usage
        Get
            Return "new [path]           a new document (saved later to path)" & vbLf &
                   "text <paragraph>     append a paragraph to the active document" & vbLf &
                   "select <start> [end] | find <text>   put the selection on a position / the first match" & vbLf &
                   "type <text>          type at the selection" & vbLf &
                   "field <code>|<result>, link <address>|<text>, picture <name>, footnote <text>   insert at the selection" & vbLf &
                   "activate <name>, close <name>, save [path], print" & vbLf &
                   "translate <text>     the translator closes Fusion's open segment with that translation" & vbLf &
                   "pick <score> <text>  the translator picks a Companion result"
        End Get
    End Property

    Public Sub Open(ByVal path As String) Implements IHostSide.Open
        app.Documents.Open(path)
    End Sub

    Public Function Run(ByVal verb As String, ByVal arg As String) As Boolean Implements IHostSide.Run
        ' With no document open, sel is Nothing, so select, type, field, link, picture and
        ' footnote need an open document.
        Dim sel = If(app.Documents.Count > 0, app.Selection, Nothing)
        ' Splits on the first "|" only: "field PAGE|3" gives code PAGE and result 3, and a result
        ' may itself contain "|".
        Dim two = arg.Split({"|"c}, 2)
        Select Case verb
            Case "new"
                Dim d = app.Documents.Add()
                If arg <> "" Then d.FullName = IO.Path.GetFullPath(arg)
            Case "text"
                Dim d = app.ActiveDocument
                ' The insertion point is just before the document's final paragraph mark.
                Dim r = d.Range(d.Content.End - 1, d.Content.End - 1)
                ' A document holding only its final mark (End = 1) gets no break, so the first
                ' paragraph starts at 0; otherwise a carriage return starts a new paragraph.
                If d.Content.End > 1 Then r.InsertAfter(vbCr)
                r.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                r.InsertAfter(arg)
                r.Style = "Default Paragraph Font"
                ' The new text's character style and direct font formatting are reset, so it does
                ' not take on formatting from the text before it.
                r.Font.Reset()
            Case "select"
                Dim p = arg.Split(" "c)
                ' "select 5" places a collapsed selection at 5, and "select 5 9" selects from 5 to
                ' 9.
                sel.SetRange(CInt(p(0)), CInt(If(p.Length > 1, p(1), p(0))))
            Case "find"
                Dim r = app.ActiveDocument.Content
                ' Find runs over a range of the whole content; when it succeeds the range becomes
                ' the first match, and that range is selected.
                If r.Find.Execute(FindText:=arg) Then r.Select() Else Console.WriteLine("not found: " & arg)
            Case "type" : sel.TypeText(arg)
            Case "field" : Field(sel, two(0), If(two.Length > 1, two(1), ""))
            ' The field code is HYPERLINK with the address in quotes; when no text is given, the
            ' address is shown as the result.
            Case "link" : Field(sel, "HYPERLINK """ & two(0) & """", If(two.Length > 1, two(1), two(0)))
            Case "picture" : app.ActiveDocument.InlineShapes.AddPicture(arg, Range:=sel.Range)
            Case "footnote" : app.ActiveDocument.Footnotes.Add(sel.Range, Text:=arg)
            Case "activate" : app.Documents(arg).Activate()
            Case "close" : app.Documents(arg).Close()
            Case "save"
                If arg = "" Then app.ActiveDocument.Save() Else app.ActiveDocument.SaveAs(arg)
                Console.WriteLine("saved " & app.ActiveDocument.FullName)
            Case "print" : Print()
            Case "translate" : Fusion.Server.EnterTranslation(arg)
            Case "pick"
                Dim p = arg.Split({" "c}, 2)
                Fusion.Server.PickCompanion(p(1), CInt(p(0)))
            Case Else
                Return False
        End Select
        ' Checked only after a handled verb, because unknown verbs return before this point.
        If app.StatusBar <> lastStatus Then
            lastStatus = app.StatusBar
            Console.WriteLine("[status] " & lastStatus)
        End If
        Return True
    End Function

    Private Shared Sub Field(ByVal sel As Word.Selection, ByVal code As String, ByVal result As String)
        ' Types the code and the result between the three marks that Visible shows as « | ».
        sel.TypeText(ChrW(19) & code & ChrW(20) & result & ChrW(21))
    End Sub

    ''' <summary>Fields, pictures and footnote marks as readable marks.</summary>
    Private Shared Function Visible(ByVal s As String) As String
        ' Print passes every piece of document text through this, so the output stays on one line
        ' per item.
        Return s.Replace(ChrW(19), "«").Replace(ChrW(20), "|").Replace(ChrW(21), "»").Replace(ChrW(1), "{pic}").Replace(ChrW(2), "{fn}").Replace(vbCr, "¶")
    End Function

    ''' <summary>The active document: its paragraphs, then the hidden text, the character style runs,
    ''' the bookmarks, the footnotes and the selection.</summary>
    Private Sub Print()
        Dim d = app.ActiveDocument
        Console.WriteLine(d.Name & If(d.Saved, "", " (changed)") & ", " & app.Documents.Count & " document(s)")
        Dim n = 0
        For Each p As Word.Paragraph In d.Paragraphs
            n += 1
            ' Paragraphs are numbered from 1, and their closing carriage returns are trimmed.
            Console.WriteLine(n & "| " & Visible(p.Range.Text.TrimEnd(vbCr.ToCharArray())))
        Next
        Dim hidden As New List(Of String), styles As New List(Of String)
        Dim runStart = 0, runKey = ""
        Dim text = d.Content.Text
        ' The loop runs one past the last character with an empty key, which forces the final run
        ' out. Each character's key is "hidden" or empty, a slash, and then its style, with Normal
        ' left empty.
        For i = 0 To text.Length
            Dim key = ""
            If i < text.Length Then
                Dim c = d.Range(i, i + 1)
                Dim st = CType(c.Style, Word.Style).NameLocal
                key = If(c.Font.Hidden <> 0, "hidden", "") & "/" & If(st = "Normal", "", st)
            End If
            If key <> runKey Then
                ' Runs whose key is "/" (plain Normal text) are skipped. For "ab" with only b
                ' hidden, the keys are "/" and "hidden/", and the output is: hidden "b".
                If runKey <> "/" AndAlso runKey <> "" Then styles.Add(runKey.Trim("/"c) & " """ & Visible(text.Substring(runStart, i - runStart)) & """")
                runStart = i : runKey = key
            End If
        Next
        If styles.Count > 0 Then Console.WriteLine("runs: " & String.Join(", ", styles))
        For Each b As Word.Bookmark In d.Bookmarks
            Console.WriteLine("bookmark " & b.Name & " " & b.Start & "-" & b.End & " """ & Visible(b.Range.Text) & """")
        Next
        For Each f As Word.Footnote In d.Footnotes
            ' Each footnote is shown by its number, the position of its reference mark and its
            ' text.
            Console.WriteLine("footnote " & f.Index & " at " & f.Reference.Start & ": " & Visible(f.Range.Text))
        Next
        Dim sel = app.Selection
        Console.WriteLine("selection " & sel.Start & "-" & sel.End & " """ & Visible(sel.Text) & """")
    End Sub
End Class
