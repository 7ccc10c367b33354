' The rules and error paths the Excel jobs rest on: what is refused and with which message, the
' walk to the next cell, merged cells, closing without Fusion.
Imports Microsoft.Office.Interop.Excel

Public Class RuleTests

    ''' <summary>
    ''' Counts the shown messages that begin with the given text, so a message with more words after
    ''' its fixed opening still counts, and a count of 1 proves a refusal was shown once and not
    ''' once per press.
    ''' </summary>
    Private Shared Function ShownStarting(ByVal text As String) As Integer
        Return Kit.Shown.Where(Function(s) s.StartsWith(text)).Count()
    End Function

    ''' <summary>
    ''' Alt+P is pressed twice: first on a plain file named "notes", which has no Excel extension,
    ''' then on the book, which now holds a sheet with the reserved name; each press must be refused
    ''' with its own message.
    ''' </summary>
    <Fact> Public Sub OpenForTranslationRefusesNoExcelFileAndReservedSheet()
        XL.Start(False, "set A1 Hello")
        ' The sheet is added before the save, so the reserved name is in the file on disk that
        ' Alt+P reads.
        CType(Side.App.ActiveWorkbook.Sheets.Add(), Worksheet).Name = "FusionRefSheet"
        Run("save")
        Dim other As String = IO.Path.Combine(IO.Path.GetDirectoryName(Book), "notes")
        IO.File.WriteAllText(other, "plain")
        ' Kit.NextFile is the file the add-in's file dialog hands back on the next Alt+P.
        Kit.NextFile = other
        Addin.PressShortcut("Alt+P")
        Kit.NextFile = Book
        Addin.PressShortcut("Alt+P")
        Assert.Equal(1, ShownStarting("The file you selected cannot be translated with Fusion."))
        Assert.Equal(1, ShownStarting("A worksheet in this workbook uses the name reserved for Fusion."))
        ' No book_(Fusion).xlsx beside the book shows the reserved-sheet check runs before any
        ' copy is written.
        Assert.False(IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(Book), "book_(Fusion).xlsx")))
    End Sub

    ''' <summary>
    ''' A formula cell (A2) and an empty cell (C7) get the same refusal, hence the count of 2 with
    ''' no OpenCell sent. A1 then opens once, and a second Alt+Home while it is open is refused.
    ''' </summary>
    <Fact> Public Sub OpenSelectionRefusesFormulaEmptyAndSecondCell()
        XL.Start(True, "set A1 Hello world", "set A2 =1+2")
        Run("select A2")
        Addin.PressShortcut("Alt+Home")
        Run("select C7")
        Addin.PressShortcut("Alt+Home")
        Assert.Equal(2, ShownStarting("The current cell in not valid."))
        Assert.Empty(Calls("OpenCell"))
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Addin.PressShortcut("Alt+Home")
        Assert.Equal(1, ShownStarting("Another cell is already open."))
        ' A single OpenCell shows the second press on A1 never reached Fusion.
        Assert.Single(Calls("OpenCell"))
    End Sub

    ''' <summary>
    ''' With one cell open, each batch job is refused with a message naming that job, and none of
    ''' AnalyseXL, PreTranslateXL or CleanupXL is sent.
    ''' </summary>
    <Fact> Public Sub BatchJobsRefusedWhileACellIsOpen()
        XL.Start(True, "set A1 Hello world")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Addin.Click("Analyse")
        Addin.Click("Pretranslate")
        Addin.Click("Cleanup")
        Assert.Equal(1, ShownStarting("A cell is currently open for translation." & vbCrLf & "Please close the cell before launching the Analyse function."))
        Assert.Equal(1, ShownStarting("A cell is currently open for translation." & vbCrLf & "Please close the cell before launching the Pretranslate function."))
        Assert.Equal(1, ShownStarting("A cell is currently open for translation." & vbCrLf & "Please close the cell before launching the Cleanup function."))
        Assert.Empty(Calls("AnalyseXL").Concat(Calls("PreTranslateXL")).Concat(Calls("CleanupXL")))
    End Sub

    ''' <summary>
    ''' Start already opened the pair, so the copy exists and Pretranslate asks before overwriting
    ''' it. A queued "No" stops the job before PreTranslateXL is sent; "Yes" lets it write the
    ''' stored translation into A1 of the copy.
    ''' </summary>
    <Fact> Public Sub PretranslateOfAPairAsksBeforeOverwriting()
        XL.Start(True, "set A1 Hello world")
        Fusion.Server.Store("Hello world", "Bonjour")
        ' Kit.Replies holds the answers to the add-in's next questions, taken in order.
        Kit.Replies.Enqueue("No")
        Addin.Click("Pretranslate")
        Assert.Equal(1, ShownStarting("A translated document already exists for the file."))
        Assert.Empty(Calls("PreTranslateXL"))
        Kit.Replies.Enqueue("Yes")
        Addin.Click("Pretranslate")
        Assert.Equal("Bonjour", Text(Fus(), "A1"))
    End Sub

    ''' <summary>
    ''' Translating with "down" closes A1 and walks down column A. A2 is a formula and A3 is empty,
    ''' so A4 opens and its address lands in the reference cell. B4 is in another column and is
    ''' never visited. Below A4 nothing is valid, so the walk stops with a message and clears the
    ''' reference, yet A4's translation is still written.
    ''' </summary>
    <Fact> Public Sub NextCellSkipsFormulaAndEmptyAndStopsAtTheEdge()
        XL.Start(True, "set A1 Hello world", "set A2 =1+2", "set A4 Last words", "set B4 x")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Translate("Bonjour", "down")
        Assert.Equal("$A$4", Ref("A1"))
        Fusion.Server.Translate("Derniers mots", "down")
        Assert.Equal(1, ShownStarting("There are no valid cells lower in the column."))
        Assert.Equal("", Ref("A1"))
        Assert.Equal("Derniers mots", Text(Fus(), "A4"))
        ' Only A1 and A4 were opened.
        Assert.Equal(2, Calls("OpenCell").Count)
    End Sub

    ''' <summary>
    ''' A1:B1 is merged before the save, so the copy keeps the merge. Opening A1 records both cells
    ''' of the merge area in G1 and H1 of the reference sheet. The translation goes into A1 with its
    ''' trailing space trimmed, the two cells are merged again, and "down" opens A2.
    ''' </summary>
    <Fact> Public Sub MergedCellIsPastedIntoItsFirstCellAndMergedAgain()
        XL.Start(False, "set A1 Merged title", "set A2 Below")
        CType(Side.App.ActiveSheet, Worksheet).Range("A1:B1").Merge()
        Run("save")
        Kit.NextFile = Book
        Addin.PressShortcut("Alt+P")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Assert.Equal("$A$1", Ref("G1"))
        Assert.Equal("$B$1", Ref("H1"))
        Fusion.Server.Translate("Titre fusionné ", "down")
        Assert.Equal("Titre fusionné", Text(Fus(), "A1"))
        Assert.Equal("$A$1:$B$1", Fus().Range("A1").MergeArea.Address)
        Assert.Equal("OpenCell(Below|Below||book.xlsx|0)", Calls("OpenCell").Last())
    End Sub

    ''' <summary>
    ''' With Fusion stopped, Close shows a warning and sends no CloseCell. It still clears the
    ''' reference cell and resets the interior colour index of A1 in the copy.
    ''' </summary>
    <Fact> Public Sub CloseWithoutFusionClosesLocally()
        XL.Start(True, "set A1 Hello world")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Fusion.Server.Running = False
        Addin.Click("Close")
        Assert.Equal(1, ShownStarting("Fusion Translate is not running!"))
        Assert.Empty(Calls("CloseCell"))
        Assert.Equal("", Ref("A1"))
        Assert.Equal(-4142, CInt(Fus().Range("A1").Interior.ColorIndex))
    End Sub

    ''' <summary>
    ''' Fusion's RestoreSource writes the source text back over the edited cell of the copy. After
    ''' that no cell is open, so the ribbon's Restore Source is refused.
    ''' </summary>
    <Fact> Public Sub RestoreFromFusionAndWithNothingOpen()
        XL.Start(True, "set A1 Hello world")
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Fus().Range("A1").Value = "Changed"
        Fusion.Server.RestoreSource()
        Assert.Equal("Hello world", Text(Fus(), "A1"))
        Addin.Click("Restore Source")
        Assert.Equal(1, ShownStarting("No cell is currently open. Cannot Restore Source!"))
    End Sub

    ''' <summary>
    ''' Row 1 of the copy is hidden and Fusion is set to skip hidden content, so opening A1 is
    ''' refused before OpenCell is sent.
    ''' </summary>
    <Fact> Public Sub HiddenSelectionRefusedWhenFusionSkipsHidden()
        XL.Start(True, "set A1 Hello world")
        Fus().Rows(1).Hidden = True
        Fusion.Server.SkipHidden = True
        Run("select A1")
        Addin.PressShortcut("Alt+Home")
        Assert.Equal(1, ShownStarting("The selected element is hidden."))
        Assert.Empty(Calls("OpenCell"))
    End Sub

    ''' <summary>
    ''' A hidden worksheet and a hidden chart sheet follow Sheet1. With SkipHidden on, Analyse
    ''' processes only Sheet1's cell. With it off, Pretranslate translates the hidden chart's title
    ''' and the chart sheet stays hidden in the copy. Each of the three jobs ends with one
    ''' ProcessComplete, numbered 1 to 3 in the order the jobs ran.
    ''' </summary>
    <Fact> Public Sub BatchJobsSkipOrRevealHiddenSheets()
        XL.Start(False, "set A1 Hello world")
        Dim hidden As Worksheet = CType(Wb("book.xlsx").Worksheets.Add(After:=Ori()), Worksheet)
        hidden.Range("A1").Value = "Hidden words"
        hidden.Visible = XlSheetVisibility.xlSheetHidden
        Dim sheet As Chart = CType(Wb("book.xlsx").Charts.Add(After:=hidden), Chart)
        sheet.HasTitle = True
        sheet.ChartTitle.Text = "Hidden chart"
        sheet.Visible = XlSheetVisibility.xlSheetHidden
        Run("save")
        Fusion.Server.SkipHidden = True
        Addin.Click("Analyse")
        Assert.Equal({"ProcessCell(Hello world|0|1)"}, Calls("ProcessCell"))
        Fusion.Server.SkipHidden = False
        Fusion.Server.Store("Hidden chart", "Graphique")
        Addin.Click("Pretranslate")
        Dim copy As Chart = CType(Wb("book_(Fusion).xlsx").Charts("Chart1"), Chart)
        Assert.Equal("Graphique", copy.ChartTitle.Text)
        Assert.Equal(XlSheetVisibility.xlSheetHidden, copy.Visible)
        ' Cleanup is started with the original book active.
        Run("activate book.xlsx")
        Addin.Click("Cleanup")
        Assert.Equal({"ProcessComplete(1|True|0|)", "ProcessComplete(2|True|0|)", "ProcessComplete(3|True|0|)"}, Calls("ProcessComplete"))
        Assert.Contains("CleanupCell(""Hidden chart""", Calls("CleanupCell").Last())
    End Sub

    ''' <summary>
    ''' The second chart loses its title before the save. Word Count must still report the chart
    ''' words, and opening that chart sends an OpenCell whose text begins with an empty quoted title
    ''' and a line feed.
    ''' </summary>
    <Fact> Public Sub ChartWithoutTitleAfterATitledOne()
        XL.Start(False, "add chart D5 Sales|North", "add chart D15 Plan|South")
        CType(Ori().ChartObjects(2), ChartObject).Chart.HasTitle = False
        Run("save")
        Kit.NextFile = Book
        Addin.PressShortcut("Alt+P")
        Addin.Click("Word Count")
        Assert.Contains("SetCountWord(Words in charts|3|1)", Calls("SetCountWord"))
        Run("select chart Chart 2")
        Addin.Click("Open Selection")
        Assert.StartsWith("OpenCell(""""" & vbLf, Calls("OpenCell").Single())
    End Sub

    <Fact> Public Sub ClearMappingOfTextBoxAndComment()
        XL.Start(True, "add textbox D1 Text box words", "add comment B3 A comment here")
        Dim companion As Worksheet = CType(Wb("book_(Fusion).xlsx").Sheets("FusionRefSheet1"), Worksheet)
        For Each name In {"TextBox 1", "Comment 2"}
            Run("select shape " & name)
            Addin.Click("Open Selection")
            Fusion.Server.Translate("Traduit")
        Next
        Assert.NotEqual("", Shape(companion, "Comment 2_CommentMapping").Text)
        For Each name In {"TextBox 1", "Comment 2"}
            Run("select shape " & name)
            Addin.Click("Clear Mapping Info")
        Next
        Assert.Equal("", Shape(companion, "TextBox 1_TBoxMapping").Text)
        Assert.Equal("", Shape(companion, "Comment 2_CommentMapping").Text)
    End Sub

    <Fact> Public Sub CleanupReportsAFailedSave()
        XL.Start(True, "set A1 Hello world")
        ' A folder named book_clean.xlsx takes the path the cleaned book would be saved to.
        ' Cleanup's only ProcessComplete must then report False with a nonzero error number.
        IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetDirectoryName(Book), "book_clean.xlsx"))
        Run("activate book.xlsx")
        Addin.Click("Cleanup")
        Assert.StartsWith("ProcessComplete(3|False|123459|", Calls("ProcessComplete").Single())
    End Sub

End Class
