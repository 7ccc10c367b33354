' OfficeHost's PowerPoint: the PowerPoint stand-in's Application, its presentations, and the
' commands that make, select, type in, show and save them. In texts, \r starts a new paragraph.

Public Class PowerPointSide
    Implements IHostSide

    Private ReadOnly app As New Microsoft.Office.Interop.PowerPoint.Application

    Public ReadOnly Property ProgId As String Implements IHostSide.ProgId
        Get
            ' ADXAddinModule.Load searches the assemblies beside the program for a class deriving
            ' from ADXAddinModule with this ProgId attribute, compared without regard to case, and
            ' throws when none has it.
            Return "FusionPowerpointAddin.AddinModule"
        End Get
    End Property

    Public ReadOnly Property Application As Object Implements IHostSide.Application
        Get
            Return app
        End Get
    End Property

    Public ReadOnly Property Usage As String Implements IHostSide.Usage
        Get
            Return "new <path>           a new presentation with one slide, saved there" & vbLf &
                   "addslide | slide <n> [notes]   add a slide / show slide n (its notes page)" & vbLf &
                   "addbox <text> | notes <text>   a text box on this slide / this slide's notes" & vbLf &
                   "addtable <rows> <cols> <a|b|…>  a table; a cell text < or ^ merges it left or up" & vbLf &
                   "group <n> <n> …      group shapes (numbers or names) of this slide" & vbLf &
                   "select <shape> [start length]  a shape (name or number, notes, group/item, table/row,col) or text in it" & vbLf &
                   "type <text>          replace the selected text" & vbLf &
                   "translate <text>     the translator closes Fusion's open segment with <text>" & vbLf &
                   "companion <source> => <target> [expression] [score]   the translator picks in the Companion" & vbLf &
                   "export <presentation> <text file>   Fusion asks for the presentation's text" & vbLf &
                   "activate|close <name>, save, print"
        End Get
    End Property

    Public Sub Open(ByVal path As String) Implements IHostSide.Open
        app.Presentations.Open(path)
    End Sub

    Public Function Run(ByVal verb As String, ByVal arg As String) As Boolean Implements IHostSide.Run
        ' Only the commands that take text (addbox, notes, addtable and type) use this copy, in
        ' which a literal backslash-r becomes a carriage return; new, export, activate and close
        ' use arg unchanged, so a path such as one containing \reports keeps its backslash.
        Dim text As String = arg.Replace("\r", vbCr)
        Select Case verb
            Case "new"
                ' Slides.Add(1) inserts at position 1 of an empty presentation, so the file
                ' written by SaveAs holds exactly one slide.
                Dim p = app.Presentations.Add()
                p.Slides.Add(1)
                p.SaveAs(arg)
            Case "addslide"
                Dim w = app.ActiveWindow
                ' The slide goes at Count + 1, the end; for example, with 3 slides it gets index
                ' 4. GotoSlide then makes it current, so a following addbox or notes command lands
                ' on it through CurrentSlide.
                w.View.GotoSlide(w.Presentation.Slides.Add(w.Presentation.Slides.Count + 1).SlideIndex)
            Case "slide"
                Dim w = app.ActiveWindow
                ' "slide 2 notes" switches to Notes Page view and "slide 2" back to Normal; Val
                ' reads only the leading number, so the trailing word does not disturb the slide
                ' index.
                w.ViewType = If(arg.EndsWith("notes"), Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesPage, Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal)
                w.View.GotoSlide(CInt(Val(arg)))
            Case "addbox"
                ' Every box gets the same position and size in points; its name is printed because
                ' select and group refer to shapes by name or number.
                Dim s = CurrentSlide().Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, 50, 50, 400, 100)
                s.TextFrame.TextRange.Text = text
                Console.WriteLine(s.Name)
            Case "notes"
                ' Placeholder 2 of the notes page is the placeholder that SelectShape's "notes"
                ' path also selects and Print lists under "notes:".
                CurrentSlide().NotesPage(1).Shapes.Placeholders(2).TextFrame.TextRange.Text = text
            Case "addtable"
                ' The limit of 3 parts keeps the spaces inside the cell texts; "addtable 2 3
                ' a|b|c|d|<|^" gives rows 2, cols 3 and six cell entries.
                Dim parts = text.Split({" "c}, 3)
                Dim rows As Integer = CInt(parts(0)), cols As Integer = CInt(parts(1))
                Dim cells = If(parts.Length > 2, parts(2), "").Split("|"c)
                Dim s = CurrentSlide().Shapes.AddTable(rows, cols)
                ' Cells are filled in row order and extra entries beyond rows × cols are dropped;
                ' with no cell list there is one empty entry, which blanks cell 1,1.
                For i As Integer = 0 To Math.Min(cells.Length, rows * cols) - 1
                    ' Entry i maps to a one-based row and column; with cols = 3, entry 4 gives r =
                    ' 4 \ 3 + 1 = 2 and c = 4 Mod 3 + 1 = 2.
                    Dim r As Integer = i \ cols + 1, c As Integer = i Mod cols + 1
                    Select Case cells(i).Trim()
                        ' A "<" joins the cell to its left neighbour and a "^" joins it to the
                        ' cell above, so these marks belong after the first column and below the
                        ' first row respectively; PrintShape writes merged cells back with the
                        ' same marks.
                        Case "<" : s.Table.Cell(r, c - 1).Merge(s.Table.Cell(r, c))
                        Case "^" : s.Table.Cell(r - 1, c).Merge(s.Table.Cell(r, c))
                        Case Else : s.Table.Cell(r, c).Shape.TextFrame.TextRange.Text = cells(i).Trim()
                    End Select
                Next
                Console.WriteLine(s.Name)
            Case "group"
                ' Each argument goes through Key, so numbers act as indexes and other words as
                ' names; the group's name is printed for later select commands, in the form
                ' "group/item".
                Console.WriteLine(CurrentSlide().Shapes.Range(arg.Split(" "c).Select(AddressOf Key).ToArray()).Group().Name)
            Case "select"
                SelectShape(arg)
            Case "type"
                Dim r = app.ActiveWindow.Selection.TextRange
                r.Text = text
                ' After the selected text is replaced, an empty range just past its end is
                ' selected, so a following type inserts after what was just typed instead of
                ' replacing it.
                r.Characters(r.Length + 1, 0).Select()
            Case "translate"
                ' The raw arg is passed, not the copy with \r expanded.
                Fusion.Server.CloseOpenSegmentPP(arg)
            Case "companion"
                Dim pair = arg.Split({"=>"}, 2, StringSplitOptions.None)
                Dim words = pair(1).Trim().Split(" "c).ToList()
                Dim score As Integer = 100
                ' Trailing words are taken from the end: first a number as the score, then the
                ' word "expression". "companion Hello => Bonjour monde expression 80" gives score
                ' 80, expression True and target "Bonjour monde". The score must come last, and a
                ' target of a single word is never read as a score or flag because each check
                ' needs more than one word.
                If words.Count > 1 AndAlso IsNumeric(words.Last()) Then score = CInt(words.Last()) : words.RemoveAt(words.Count - 1)
                Dim expression As Boolean = words.Count > 1 AndAlso words.Last() = "expression"
                If expression Then words.RemoveAt(words.Count - 1)
                Fusion.Server.ReplaceFromCompanion(pair(0).Trim(), String.Join(" ", words), expression, score)
            Case "export"
                Dim files = arg.Split(" "c)
                ' The two names are split on spaces, so neither may contain one; whatever
                ' SaveAsText returns is printed.
                Console.WriteLine(Fusion.Server.SaveAsText(files(0), files(1)))
            Case "activate", "close"
                app.Presentations(arg).Windows(1).Activate()
                ' Close first activates the presentation's first window, like activate, and only
                ' then closes it.
                If verb = "close" Then app.Presentations(arg).Close()
            Case "save"
                app.ActivePresentation.Save()
            Case "print"
                For Each p In app.Presentations
                    Print(p)
                Next
            Case Else
                ' False lets Host report "unknown command" for verbs that neither Host nor this
                ' side knows.
                Return False
        End Select
        Return True
    End Function

    ''' <summary>The slide the active window shows (the slide itself in Notes Page view).</summary>
    Private Function CurrentSlide() As Microsoft.Office.Interop.PowerPoint.Slide
        Dim w = app.ActiveWindow
        ' The slide the view shows is looked up again by its SlideIndex, so the Slide object
        ' returned comes from the presentation's own Slides collection.
        Return w.Presentation.Slides(CType(w.View.Slide, Microsoft.Office.Interop.PowerPoint.Slide).SlideIndex)
    End Function

    ''' <summary>A shape's number or name, as Shapes and GroupItems take it.</summary>
    Private Shared Function Key(ByVal k As String) As Object
        ' "3" becomes the index 3 and any other text stays a name, so a shape whose name is only
        ' digits cannot be reached by name.
        Return If(IsNumeric(k), CObj(CInt(k)), k)
    End Function

    ''' <summary>select notes | shape | group/item | table/row,col, then optionally start and length in its text.</summary>
    Private Sub SelectShape(ByVal arg As String)
        ' Only the first space-separated word names the shape, so a name containing spaces has to
        ' be given by its number.
        Dim parts = arg.Split(" "c)
        Dim path = parts(0).Split("/"c)
        Dim w = app.ActiveWindow
        Dim s As Microsoft.Office.Interop.PowerPoint.Shape
        Dim cell As Microsoft.Office.Interop.PowerPoint.Cell = Nothing
        If path(0) = "notes" Then
            s = CurrentSlide().NotesPage(1).Shapes.Placeholders(2)
        Else
            ' Any path other than "notes" starts from a shape of the current slide, given by
            ' number or name.
            s = CurrentSlide().Shapes(Key(path(0)))
        End If
        ' A comma in the second part selects a table cell ("2/1,3" is row 1, column 3 of shape 2);
        ' without a comma the part is a group item ("3/2").
        If path.Length > 1 AndAlso path(1).Contains(",") Then
            Dim rc = path(1).Split(","c)
            cell = s.Table.Cell(CInt(rc(0)), CInt(rc(1)))
            s = cell.Shape
        ElseIf path.Length > 1 Then
            s = s.GroupItems(Key(path(1)))
        End If
        ' Start and length are both needed; "select 2 5" with only a start selects the whole
        ' shape. "select notes 1 10" selects 10 characters of the notes, starting at the first.
        If parts.Length >= 3 Then
            s.TextFrame.TextRange.Characters(CInt(parts(1)), CInt(parts(2))).Select()
        ElseIf cell IsNot Nothing Then
            ' A table cell without a text range is selected as a cell, not through its inner
            ' shape.
            cell.Select()
        Else
            s.Select()
        End If
    End Sub

    Private Shared Function Shown(ByVal t As String) As String
        ' The inverse of Run's \r escape, with vertical tabs shown as \v as well, so each text
        ' prints on one line.
        Return t.Replace(vbCr, "\r").Replace(vbVerticalTab, "\v")
    End Function

    Private Shared Function TagList(ByVal t As Microsoft.Office.Interop.PowerPoint.Tags) As String
        If t.Count = 0 Then Return ""
        ' A tag named FUSIONTAG{ID} with value 7 prints as "ID=7"; with no tags the result is
        ' empty, so nothing follows the name.
        Return "  {" & String.Join(", ", Enumerable.Range(1, t.Count).Select(Function(i) t.Name(i).Replace("FUSIONTAG", "").Trim("{"c, "}"c) & "=" & t.Value(i))) & "}"
    End Function

    Private Sub Print(ByVal p As Microsoft.Office.Interop.PowerPoint.Presentation)
        ' "(active)" depends only on the presentation's first window.
        Console.WriteLine("== " & p.Name & If(p.Windows.Count > 0 AndAlso p.Windows(1).Active = Microsoft.Office.Core.MsoTriState.msoTrue, " (active)", "") & TagList(p.Tags))
        For Each sl As Microsoft.Office.Interop.PowerPoint.Slide In p.Slides
            Console.WriteLine(" slide " & sl.SlideIndex & TagList(sl.Tags))
            For Each s As Microsoft.Office.Interop.PowerPoint.Shape In sl.Shapes
                PrintShape(s, "  ")
            Next
            For Each s As Microsoft.Office.Interop.PowerPoint.Shape In sl.NotesPage(1).Shapes
                ' Only notes-page shapes that have a text frame are listed.
                If s.HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue Then Console.WriteLine("  notes: " & Shown(s.TextFrame.TextRange.Text) & TagList(s.Tags))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Text frames are checked first, then tables, then groups, whose items recurse with two more
    ''' spaces of indent; any other shape prints nothing.
    ''' </summary>
    Private Sub PrintShape(ByVal s As Microsoft.Office.Interop.PowerPoint.Shape, ByVal indent As String)
        If s.HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue Then
            Console.WriteLine(indent & s.Name & ": " & Shown(s.TextFrame.TextRange.Text) & TagList(s.Tags))
        ElseIf s.HasTable = Microsoft.Office.Core.MsoTriState.msoTrue Then
            Console.WriteLine(indent & s.Name & TagList(s.Tags))
            Dim t = s.Table
            For r As Integer = 1 To t.Rows.Count
                Console.WriteLine(indent & "  | " & String.Join(" | ", Enumerable.Range(1, t.Columns.Count).Select(
                    Function(c) If(c > 1 AndAlso t.Cell(r, c).Shape Is t.Cell(r, c - 1).Shape, "<", If(r > 1 AndAlso t.Cell(r, c).Shape Is t.Cell(r - 1, c).Shape, "^", Shown(t.Cell(r, c).Shape.TextFrame.TextRange.Text))))))
            Next
        ElseIf s.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
            Console.WriteLine(indent & s.Name & TagList(s.Tags))
            For Each it As Microsoft.Office.Interop.PowerPoint.Shape In s.GroupItems
                PrintShape(it, indent & "  ")
            Next
        End If
    End Sub
End Class
