' One test per task of the Excel add-in, through the add-in as the host loads it.
Imports Microsoft.Office.Interop.Excel

Public Class JobTests

    ''' <summary>
    ''' The three cell edits are joined with "|" so that each test can split them into separate
    ''' setup commands. A1 and A2 share a column and B1 sits right of A1, which the "down" and
    ''' "right" navigation tests depend on.
    ''' </summary>
    Private Const Cells As String = "set A1 Hello world|set A2 Good morning|set B1 Second column"

    ''' <summary>
    ''' Any extra setup commands (charts, text boxes, comments) are appended after the three cell
    ''' edits. Every test that expects the "_(Fusion)" copy to exist from the start goes through
    ''' here with True. Tests that call XL.Start with False either expect a task to create the copy
    ''' or build it by hand.
    ''' </summary>
    Private Shared Sub StartPair(ByVal ParamArray more() As String)
        XL.Start(True, Cells.Split("|"c).Concat(more).ToArray())
    End Sub

    ''' <summary>
    ''' The copy sits in the source book's folder, named by inserting "_(Fusion)" before the
    ''' extension. Both reference sheets must be very hidden, which Excel's own Unhide command
    ''' cannot reverse. The final check reads the file on disk, so it also proves the copy was
    ''' saved.
    ''' </summary>
    <Fact> Public Sub OpenWorkbookForTranslation()
        StartPair()
        Dim copy As String = IO.Path.Combine(IO.Path.GetDirectoryName(Book), "book_(Fusion).xlsx")
        Assert.True(IO.File.Exists(copy))
        Dim fb As Workbook = Wb("book_(Fusion).xlsx")
        Assert.Equal(XlSheetVisibility.xlSheetVeryHidden, CType(fb.Sheets("FusionRefSheet"), Worksheet).Visible)
        Assert.Equal(XlSheetVisibility.xlSheetVeryHidden, CType(fb.Sheets("FusionRefSheet1"), Worksheet).Visible)
        Assert.Equal("Hello world", Text(Fus(), "A1"))
        Assert.Contains("FusionRefSheet1", IO.File.ReadAllText(copy))
    End Sub

    ''' <summary>
    ''' The recorded call carries source text, target text, an empty field, the book name and a kind
    ''' number. The tests use 0 for cells, 1 for charts, 2 for text boxes and 3 for comments. While
    ''' the cell is open, both source and copy cells are coloured 40, and the reference read for A1
    ''' is the open cell's address.
    ''' </summary>
    <Fact> Public Sub OpenSelectedCell()
        StartPair()
        Run("select A1")
        Assert.True(Addin.PressShortcut("Alt+Home"))
        Assert.Equal({"OpenCell(Hello world|Hello world||book.xlsx|0)"}, Calls("OpenCell"))
        Assert.Equal(40, CInt(Ori().Range("A1").Interior.ColorIndex))
        Assert.Equal(40, CInt(Fus().Range("A1").Interior.ColorIndex))
        Assert.Equal("$A$1", Ref("A1"))
    End Sub

    <Fact> Public Sub OpenSelectedChart()
        StartPair("add chart D5 Sales|North|South")
        Run("select chart Chart 1")
        Assert.True(Addin.Click("Open Selection"))
        ' A chart is sent as quoted lines, each ending in a line feed. The title comes first, then
        ' six empty quoted lines, then one line per series name. Here that is "Sales", six times
        ' "", "North", "South": nine lines, with the same text as source and target.
        Dim lines As String = """Sales""" & vbLf & String.Concat(Enumerable.Repeat("""""" & vbLf, 6)) & """North""" & vbLf & """South""" & vbLf
        Assert.Equal({"OpenCell(" & lines & "|" & lines & "||book.xlsx|1)"}, Calls("OpenCell"))
        ' For a chart, the stored reference is the chart's name rather than a cell address.
        Assert.Equal("Chart 1", Ref("A1"))
    End Sub

    <Fact> Public Sub OpenSelectedTextBoxAndComment()
        StartPair("add textbox D1 Text box words", "add comment B3 A comment here")
        Run("select shape TextBox 1")
        Assert.True(Addin.Click("Open Selection"))
        ' Translating closes the text box before the comment is selected. Without this, the second
        ' open would be refused with the "Another cell is already open." message, as the
        ' refused-open test shows.
        Fusion.Server.Translate("Boîte")
        Run("select shape Comment 2")
        Assert.True(Addin.Click("Open Selection"))
        Assert.Equal({"OpenCell(Text box words|Text box words||book.xlsx|2)", "OpenCell(A comment here|A comment here||book.xlsx|3)"}, Calls("OpenCell"))
    End Sub

    ''' <summary>
    ''' Translating with "down" writes only to the copy and marks companion sheet cell A1 with
    ''' "TU1". It then opens the next cell below (A1 to A2), so the stored reference moves to
    ''' "$A$2". The copy's A1 colour returns to -4142, Excel's constant for no fill.
    ''' </summary>
    <Fact> Public Sub CloseCellWithTranslationOpensNext()
        StartPair()
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Translate("Bonjour le monde", "down")
        Assert.Equal("Bonjour le monde", Text(Fus(), "A1"))
        Assert.Equal("Hello world", Text(Ori(), "A1"))
        Assert.Equal("TU1", Text(CType(Wb("book_(Fusion).xlsx").Sheets("FusionRefSheet1"), Worksheet), "A1"))
        Assert.Equal("OpenCell(Good morning|Good morning||book.xlsx|0)", Calls("OpenCell").Last())
        Assert.Equal("$A$2", Ref("A1"))
        Assert.Equal(-4142, CInt(Fus().Range("A1").Interior.ColorIndex))
    End Sub

    ''' <summary>
    ''' The translation's lines map in order: the first line becomes the chart title and the
    ''' remaining lines become the series names. With no direction given, nothing is reopened, so
    ''' the stored reference ends empty.
    ''' </summary>
    <Fact> Public Sub CloseChartWithTranslation()
        StartPair("add chart D5 Sales|North|South")
        Run("select chart Chart 1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Translate("Ventes" & vbLf & "Nord" & vbLf & "Sud")
        Dim ch As Chart = Chart(Fus())
        Assert.Equal("Ventes", ch.ChartTitle.Text)
        Assert.Equal({"Nord", "Sud"}, CType(ch.SeriesCollection(), SeriesCollection).Cast(Of Series)().Select(Function(s) s.Name))
        Assert.Equal("Sales", Chart(Ori()).ChartTitle.Text)
        Assert.Equal("", Ref("A1"))
    End Sub

    ''' <summary>
    ''' The &lt;B&gt; tags are removed from the text and turned into formatting. Characters 1 to 5
    ''' ("Boîte") become bold, character 6 is the space, and characters 7 to 8 ("de") stay regular.
    ''' The text box's mapping is kept on the companion sheet in a shape named after the box plus
    ''' "_TBoxMapping".
    ''' </summary>
    <Fact> Public Sub CloseTextBoxWithHtml()
        StartPair("add textbox D1 Text box words")
        Run("select shape TextBox 1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Translate("<B>Boîte</B> de" & vbLf & "texte")
        Dim box As TextBox = Shape(Fus(), "TextBox 1")
        Assert.Equal("Boîte de" & vbLf & "texte", box.Text)
        Assert.Equal("Bold", box.Characters(1, 5).Font.FontStyle)
        Assert.Equal("Regular", box.Characters(7, 2).Font.FontStyle)
        Assert.Equal("TU1", CType(Wb("book_(Fusion).xlsx").Sheets("FusionRefSheet1"), Worksheet).Shapes.Item("TextBox 1_TBoxMapping").TextFrame.Characters().Text)
    End Sub

    ''' <summary>
    ''' Alt+End closes the open cell without a translation from the server, so the memory entry
    ''' stored for "Hello world" is what lands in the copy. Afterwards the reference for A1 is
    ''' empty, D1 keeps the last closed address, the source fill is cleared and no next cell is
    ''' opened.
    ''' </summary>
    <Fact> Public Sub CloseManually()
        StartPair()
        Fusion.Server.Store("Hello world", "Bonjour le monde")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Assert.True(Addin.PressShortcut("Alt+End"))
        Assert.Single(Calls("CloseCell"))
        Assert.Equal("Bonjour le monde", Text(Fus(), "A1"))
        Assert.Equal("Bonjour le monde", Fusion.Server.Memory("Hello world"))
        Assert.Equal("", Ref("A1"))
        Assert.Equal("$A$1", Ref("D1"))
        Assert.Equal(-4142, CInt(Ori().Range("A1").Interior.ColorIndex))
        Assert.Single(Calls("OpenCell"))
    End Sub

    ''' <summary>
    ''' "right" moves from A1 to B1 in the same row. B1 is opened, and the highlight is cleared from
    ''' the cell just left.
    ''' </summary>
    <Fact> Public Sub OpenNextCellFromFusion()
        StartPair()
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.NextCell("right")
        Assert.Equal("OpenCell(Second column|Second column||book.xlsx|0)", Calls("OpenCell").Last())
        Assert.Equal("$B$1", Ref("A1"))
        Assert.Equal(-4142, CInt(Fus().Range("A1").Interior.ColorIndex))
    End Sub

    ''' <summary>
    ''' Alt+Delete overwrites the manual edit in the copy with the source text and closes the cell,
    ''' so the stored reference ends empty.
    ''' </summary>
    <Fact> Public Sub RestoreSource()
        StartPair()
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Fus().Range("A1").Value = "Changed"
        Assert.True(Addin.PressShortcut("Alt+Delete"))
        Assert.Equal("Hello world", Text(Fus(), "A1"))
        Assert.Equal("", Ref("A1"))
    End Sub

    ''' <summary>
    ''' Without a pair, Analyse reports each text once. The formula in A3 is skipped, while the text
    ''' box is included with kind 2. The first field of ProcessComplete identifies the task here and
    ''' in the next tests: 1 for Analyse, 2 for Pretranslate, 3 for Cleanup. The source book ends
    ''' with its single sheet, so analysis adds no sheets to it.
    ''' </summary>
    <Fact> Public Sub Analyse()
        XL.Start(False, Cells.Split("|"c).Concat({"set A3 =1+2", "add textbox D1 Text box words"}).ToArray())
        Assert.True(Addin.Click("Analyse"))
        Assert.Equal({"AnalyseXL(" & Book & ")"}, Calls("AnalyseXL"))
        Assert.Equal({"ProcessCell(Hello world|0|1)", "ProcessCell(Good morning|0|1)", "ProcessCell(Second column|0|1)", "ProcessCell(Text box words|2|1)"}, Calls("ProcessCell"))
        Assert.Equal({"ProcessComplete(1|True|0|)"}, Calls("ProcessComplete"))
        Assert.Equal(1, Wb("book.xlsx").Sheets.Count)
    End Sub

    ''' <summary>
    ''' Only texts found in memory are replaced. A1 and the chart title change, while A2 has no
    ''' entry and keeps its source text. The source book stays untouched, and the translation is
    ''' saved into the copy on disk.
    ''' </summary>
    <Fact> Public Sub Pretranslate()
        XL.Start(False, Cells.Split("|"c).Concat({"add chart D5 Sales|North|South"}).ToArray())
        Fusion.Server.Store("Hello world", "Bonjour le monde")
        Fusion.Server.Store("Sales", "Ventes")
        Assert.True(Addin.Click("Pretranslate"))
        Assert.Equal("Bonjour le monde", Text(Fus(), "A1"))
        Assert.Equal("Good morning", Text(Fus(), "A2"))
        Assert.Equal("Ventes", Chart(Fus()).ChartTitle.Text)
        Assert.Equal("Hello world", Text(Ori(), "A1"))
        Assert.Contains("Bonjour le monde", IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(Book), "book_(Fusion).xlsx")))
        Assert.Equal({"ProcessComplete(2|True|0|)"}, Calls("ProcessComplete"))
    End Sub

    ''' <summary>
    ''' Memory is emptied after the translation is committed, so the final memory check shows
    ''' Cleanup writes the pair back from the copy. The clean file is "_clean" beside the source
    ''' book. It holds the translation and none of the reference sheets, and the CleanupCell call
    ''' carries source, target, the "TU1" marker and kind 0.
    ''' </summary>
    <Fact> Public Sub Cleanup()
        StartPair()
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Translate("Bonjour le monde", "")
        Fusion.Server.Memory.Clear()
        Run("activate book.xlsx")
        Assert.True(Addin.Click("Cleanup"))
        Dim clean As String = IO.Path.Combine(IO.Path.GetDirectoryName(Book), "book_clean.xlsx")
        Assert.True(IO.File.Exists(clean))
        Assert.DoesNotContain("FusionRefSheet", IO.File.ReadAllText(clean))
        Assert.Contains("Bonjour le monde", IO.File.ReadAllText(clean))
        Assert.Equal("Bonjour le monde", Fusion.Server.Memory("Hello world"))
        Assert.Contains("CleanupCell(Hello world|Bonjour le monde|TU1|0)", Calls("CleanupCell"))
        Assert.Equal({"ProcessComplete(3|True|0|)"}, Calls("ProcessComplete"))
    End Sub

    ''' <summary>
    ''' Both windows start minimized. Alt+Y must restore each one to normal and leave the
    ''' translation copy as the active workbook.
    ''' </summary>
    <Fact> Public Sub DisplayBookPair()
        StartPair()
        Wb("book.xlsx").Windows(1).WindowState = XlWindowState.xlMinimized
        Wb("book_(Fusion).xlsx").Windows(1).WindowState = XlWindowState.xlMinimized
        Assert.True(Addin.PressShortcut("Alt+Y"))
        Assert.Equal(XlWindowState.xlNormal, Wb("book.xlsx").Windows(1).WindowState)
        Assert.Equal(XlWindowState.xlNormal, Wb("book_(Fusion).xlsx").Windows(1).WindowState)
        Assert.Same(Wb("book_(Fusion).xlsx"), Side.App.ActiveWorkbook)
    End Sub

    ''' <summary>
    ''' Cells count 6 words (two in each of A1, A2 and B1), so the formula in A3 adds none. Chart
    ''' title and series, the text box and the comment add 3 each. Only the even-numbered entries of
    ''' the SetCountWord list are checked.
    ''' </summary>
    <Fact> Public Sub WordCount()
        XL.Start(False, Cells.Split("|"c).Concat({"set A3 =1+2", "add textbox D1 Text box words", "add comment B3 A comment here", "add chart D5 Sales|North|South"}).ToArray())
        Assert.True(Addin.Click("Word Count"))
        Assert.Equal({"CountWords(book.xlsx|1)"}, Calls("CountWords"))
        Dim counts As List(Of String) = Calls("SetCountWord")
        Assert.Equal("SetCountWord(Words in cells|6|1)", counts(0))
        Assert.Equal("SetCountWord(Words in charts|3|1)", counts(2))
        Assert.Equal("SetCountWord(Words in textboxes|3|1)", counts(4))
        Assert.Equal("SetCountWord(Words in comments|3|1)", counts(6))
        Assert.Equal("SetCountWord(Total Words|16|1)", counts(10))
    End Sub

    ''' <summary>
    ''' After the translation is committed, companion A1 holds "TU1". Clearing the mapping info
    ''' empties that marker but keeps the translated text in the copy.
    ''' </summary>
    <Fact> Public Sub ClearMappingInfo()
        StartPair()
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Translate("Bonjour", "")
        Dim companion As Worksheet = CType(Wb("book_(Fusion).xlsx").Sheets("FusionRefSheet1"), Worksheet)
        Assert.Equal("TU1", Text(companion, "A1"))
        Run("select A1")
        Assert.True(Addin.Click("Clear Mapping Info"))
        Assert.Equal("", Text(companion, "A1"))
        Assert.Equal("Bonjour", Text(Fus(), "A1"))
    End Sub

    <Fact> Public Sub Companion()
        StartPair()
        Assert.True(Addin.PressShortcut("Alt+Shift+O"))
        Assert.Equal({"Companion()"}, Calls("Companion"))
    End Sub

    <Fact> Public Sub ProfileOptions()
        XL.Start(False)
        Assert.True(Addin.Click("Profile Options"))
        Assert.Equal({"Preferences(1)"}, Calls("Preferences"))
    End Sub

    ''' <summary>
    ''' Row 2 is hidden, a hidden sheet is added, and another book is made active, so SaveAsText has
    ''' to work from the path it is given. The output starts with FF FE, the UTF-16 little-endian
    ''' byte order mark matching Encoding.Unicode. With False, the hidden row, the hidden sheet and
    ''' the formula are left out, and cells come row by row (A1, B1) before the text box. With True,
    ''' A2 and the hidden sheet's text are added, the sheet's text coming last.
    ''' </summary>
    <Fact> Public Sub SaveAsText()
        XL.Start(False, Cells.Split("|"c).Concat({"set A3 =1+2", "add textbox D1 Text box words"}).ToArray())
        Ori().Rows(2).Hidden = True
        Dim secret As Worksheet = CType(Wb("book.xlsx").Worksheets.Add(After:=Ori()), Worksheet)
        secret.Range("A1").Value = "Text on a hidden sheet"
        secret.Visible = XlSheetVisibility.xlSheetHidden
        Dim txt As String = IO.Path.ChangeExtension(Book, ".txt")
        Run("new " & IO.Path.Combine(IO.Path.GetDirectoryName(Book), "other.xlsx"))
        CType(Side.App.ActiveSheet, Worksheet).Name = "Other"
        Assert.True(Fusion.Server.SaveAsText(Book, txt, False))
        Assert.Equal({&HFF, &HFE}, IO.File.ReadAllBytes(txt).Take(2).Select(Function(b) CInt(b)))
        Assert.Equal({"Hello world", "Second column", "Text box words"}, IO.File.ReadAllLines(txt, System.Text.Encoding.Unicode))
        Assert.True(Fusion.Server.SaveAsText(Book, txt, True))
        Assert.Equal({"Hello world", "Second column", "Good morning", "Text box words", "Text on a hidden sheet"}, IO.File.ReadAllLines(txt, System.Text.Encoding.Unicode))
    End Sub

    ''' <summary>
    ''' A copy with the expected name but no reference sheets is created by hand. Whatever Alt+P
    ''' throws is recorded and ignored. What matters is that the existing copy keeps "Bonjour" and
    ''' that opening A1 then sends the source text with "Bonjour" as its target.
    ''' </summary>
    <Fact> Public Sub OpenCellInACopyWithoutReferenceSheets()
        XL.Start(False, "set A1 Hello world")
        Dim copy As String = IO.Path.Combine(IO.Path.GetDirectoryName(Book), "book_(Fusion).xlsx")
        Run("new " & copy)
        Run("set A1 Bonjour")
        Run("save")
        Run("close book_(Fusion).xlsx")
        Kit.NextFile = Book
        Record.Exception(Function() Addin.PressShortcut("Alt+P"))
        Assert.Contains("Bonjour", IO.File.ReadAllText(copy))
        Run("select A1")
        Assert.True(Addin.PressShortcut("Alt+Home"))
        Assert.Equal({"OpenCell(Hello world|Bonjour||book.xlsx|0)"}, Calls("OpenCell"))
        Assert.Equal("$A$1", Ref("A1"))
    End Sub

    ''' <summary>
    ''' With the chart open, trying to open A1 is refused with a message and the chart stays open.
    ''' The next translation therefore closes the chart: it writes "TU1" into the "Chart
    ''' 1_ChartMapping" shape and sets the chart object's colour to 2.
    ''' </summary>
    <Fact> Public Sub CloseChartAfterARefusedCellOpen()
        StartPair("add chart D5 Sales|North|South")
        Run("select chart Chart 1")
        Addin.PressShortcut("Alt+Home")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Assert.Contains(Kit.Shown, Function(s) s.StartsWith("Another cell is already open."))
        Fusion.Server.Translate("Ventes" & vbLf & "Nord" & vbLf & "Sud")
        Assert.Equal("TU1", CType(Wb("book_(Fusion).xlsx").Sheets("FusionRefSheet1"), Worksheet).Shapes.Item("Chart 1_ChartMapping").TextFrame.Characters().Text)
        Assert.Equal(2, CInt(CType(Fus().ChartObjects(1), ChartObject).Interior.ColorIndex))
    End Sub

    ''' <summary>
    ''' The comment is first shortened to "Un" and then lengthened by hand. Restoring it must give
    ''' back exactly the source text, with no characters left over from either edit.
    ''' </summary>
    <Fact> Public Sub CommentTranslatedAndRestoredKeepsNoOldText()
        StartPair("add comment B3 A comment here")
        Run("select shape Comment 1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Translate("Un")
        Assert.Equal("Un", Fus().Range("B3").Comment.Text())
        Run("select shape Comment 1")
        Addin.PressShortcut("Alt+Home")
        Fus().Range("B3").Comment.Text("A comment longer than its source")
        Assert.True(Addin.PressShortcut("Alt+Delete"))
        Assert.Equal("A comment here", Fus().Range("B3").Comment.Text())
    End Sub

    ''' <summary>
    ''' Three rounds are run: a cell, a chart and a text box. In each, a sheet is renamed so that
    ''' closing throws, the name is put back, and a second close must succeed, leaving the closed
    ''' item in D1. In the chart round, the failure comes from Translate because the copy's sheet is
    ''' the one renamed.
    ''' </summary>
    <Fact> Public Sub FailedCloseLeavesTheAddinReady()
        StartPair("add chart D5 Sales|North|South", "add textbox F1 Text box words")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Running = False
        Dim sheet As Worksheet = Ori()
        sheet.Name = "Renamed"
        Assert.ThrowsAny(Of Exception)(Function() Addin.PressShortcut("Alt+End"))
        sheet.Name = "Sheet1"
        Addin.PressShortcut("Alt+End")
        Assert.Equal("$A$1", Ref("D1"))
        Fusion.Server.Running = True
        Run("select chart Chart 1")
        Addin.PressShortcut("Alt+Home")
        sheet = Fus()
        sheet.Name = "Renamed"
        Assert.ThrowsAny(Of Exception)(Sub() Fusion.Server.Translate("Ventes"))
        sheet.Name = "Sheet1"
        Fusion.Server.Running = False
        Addin.PressShortcut("Alt+End")
        Assert.Equal("Chart 1", Ref("D1"))
        Fusion.Server.Running = True
        Run("select shape TextBox 2")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Running = False
        sheet = Ori()
        sheet.Name = "Renamed"
        Assert.ThrowsAny(Of Exception)(Function() Addin.PressShortcut("Alt+End"))
        sheet.Name = "Sheet1"
        Addin.PressShortcut("Alt+End")
        Assert.Equal("TextBox 2", Ref("D1"))
    End Sub

    ''' <summary>
    ''' The second Alt+Home and the Alt+Delete both fail because the source sheet is renamed. Each
    ''' failure must still leave ScreenUpdating switched back on.
    ''' </summary>
    <Fact> Public Sub FailedOpenOrRestoreTurnsScreenUpdatingBackOn()
        StartPair()
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Ori().Name = "Renamed"
        Assert.ThrowsAny(Of Exception)(Function() Addin.PressShortcut("Alt+Home"))
        Assert.True(Side.App.ScreenUpdating)
        Assert.ThrowsAny(Of Exception)(Function() Addin.PressShortcut("Alt+Delete"))
        Assert.True(Side.App.ScreenUpdating)
    End Sub

    ''' <summary>
    ''' The active book is not part of the open pair, so Pretranslate must act on it rather than on
    ''' the pair.
    ''' </summary>
    <Fact> Public Sub PretranslateTheActiveBookBesideAPair()
        StartPair()
        Dim other As String = IO.Path.Combine(IO.Path.GetDirectoryName(Book), "other.xlsx")
        Run("new " & other)
        Run("set A1 Other text")
        Run("save")
        Assert.True(Addin.Click("Pretranslate"))
        Assert.Equal({"PreTranslateXL(" & other & ")"}, Calls("PreTranslateXL"))
    End Sub

    ''' <summary>
    ''' A folder with the copy's name means the copy cannot be opened. Pretranslate and Cleanup each
    ''' end with False, their own number and a message, and no clean file is made. The pair's A1
    ''' also stays untranslated even though memory holds a match.
    ''' </summary>
    <Fact> Public Sub PretranslateAndCleanupEndWhenTheCopyCannotBeMade()
        StartPair()
        Fusion.Server.Store("Hello world", "Bonjour le monde")
        Dim other As String = IO.Path.Combine(IO.Path.GetDirectoryName(Book), "other.xlsx")
        IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetDirectoryName(Book), "other_(Fusion).xlsx"))
        Run("new " & other)
        Run("set A1 Other text")
        Run("save")
        Assert.True(Addin.Click("Pretranslate"))
        Assert.True(Addin.Click("Cleanup"))
        Assert.Equal("Hello world", Text(Fus(), "A1"))
        Assert.False(IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(Book), "other_clean.xlsx")))
        Assert.Equal({"ProcessComplete(2|False|123453|Cannot open the translated copy of " & other & ")",
                      "ProcessComplete(3|False|123459|Cannot open the translated copy of " & other & ")"}, Calls("ProcessComplete"))
    End Sub

    ''' <summary>
    ''' Saving another book as text must leave the existing pair usable, so opening A1 in the copy
    ''' still sends the pair's own text.
    ''' </summary>
    <Fact> Public Sub SaveAsTextOfAnotherBookKeepsThePair()
        StartPair()
        Dim other As String = IO.Path.Combine(IO.Path.GetDirectoryName(Book), "other.xlsx")
        Run("new " & other)
        Run("set A1 Other text")
        Run("save")
        Assert.True(Fusion.Server.SaveAsText(other, IO.Path.ChangeExtension(other, ".txt"), False))
        Run("activate book_(Fusion).xlsx")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Assert.Equal({"OpenCell(Hello world|Hello world||book.xlsx|0)"}, Calls("OpenCell"))
    End Sub

    <Fact> Public Sub ClosingABookDropsThePair()

        ' Once the source book is closed, opening a cell from the copy sends nothing and shows the
        ' closed-workbook message instead.
        StartPair()
        Run("new " & IO.Path.Combine(IO.Path.GetDirectoryName(Book), "other.xlsx"))
        Run("close book.xlsx")
        Run("activate book_(Fusion).xlsx")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Assert.Empty(Calls("OpenCell"))
        Assert.Contains(Kit.Shown, Function(s) s.StartsWith("The target workbook has been closed."))
    End Sub

End Class
