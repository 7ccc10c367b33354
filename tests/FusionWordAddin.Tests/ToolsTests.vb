' Fusion's windows, the batch jobs, word count, fix document, shutdown.
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' The batch jobs here run on a file saved by StartSaved, because Pretranslate and Cleanup save
''' under a name derived from the document's own.
''' </summary>
Public Class ToolsTests
    Private app As Word.Application
    Private Const Cat As String = "The cat sat on the mat."

    ''' <summary>Starts Word on P1 and P2, saved as a file in a new folder.</summary>
    Private Function StartSaved(ByVal ParamArray paragraphs() As String) As AddinExpress.MSO.ADXAddinModule
        ' An empty ParamArray falls back to P1 and P2.
        Dim m = StartWord(app, 0, If(paragraphs.Length > 0, paragraphs, {P1, P2}))
        ' Each test saves into a new temp folder, so files from different tests never share a
        ' folder.
        app.ActiveDocument.SaveAs(IO.Path.Combine(Kit.TempDir(), "doc.doc"))
        Return m
    End Function

    <Fact> Public Sub ProfileOptions_OpensPreferences()
        Assert.True(StartWord(app, 0, P1).Click("Profile Options"))
        Assert.Contains("Preferences(0)", Fusion.Server.Received)
    End Sub

    <Fact> Public Sub ShowFusion_ActivatesFusion()
        Assert.True(StartWord(app, 0, P1).Click("Show Fusion"))
        Assert.Contains("Activate()", Fusion.Server.Received)
    End Sub

    <Fact> Public Sub Analyse_SendsEverySegmentLeavesDocument()
        StartSaved().Click("Analyse")
        ' The five segments arrive in document order, P1 then P2, and the document text is left as
        ' it was.
        Assert.Equal({Cat, "It was a sunny day.", "Birds sang.", "Mr. Smith came home.", "He was tired."}, Fusion.Server.Analysed)
        Assert.Equal({"1 done"}, Fusion.Server.Completed)
        Assert.Equal(P1 & vbCr & P2 & vbCr, Text(app))
    End Sub

    <Fact> Public Sub Pretranslate_TagsAndSavesUnderSaveAsName()
        Dim m = StartSaved()
        Dim d = app.ActiveDocument
        ' The picture goes in after "The " and the footnote mark after "cat", so the first
        ' sentence grows from 23 to 25 characters, which Range(0, 25) stores as the source.
        d.InlineShapes.AddPicture("cat.png", Range:=d.Range(4, 4))
        d.Footnotes.Add(d.Range(8, 8), Text:="A note.")
        d.Save()
        Dim original As String = d.FullName
        Fusion.Server.Store(d.Range(0, 25).Text, "Le " & ChrW(1) & "chat" & ChrW(2) & ".")
        m.Click("Pretranslate")
        ' The new file is in the same folder, with "_(Fusion)" added before the extension.
        Dim saved As String = IO.Path.Combine(IO.Path.GetDirectoryName(original), "doc_(Fusion).doc")
        Assert.Equal(saved, app.ActiveDocument.FullName)
        Assert.StartsWith("{0>The " & ChrW(1) & "cat{1><1} sat on the mat.<}100{>Le " & ChrW(1) & "chat{1>" & ChrW(2) & "<1}.<0} It was a sunny day.", Text(app))
        ' Reading both files shows the translation is written to the new file only.
        Assert.Contains("chat", IO.File.ReadAllText(saved))
        Assert.DoesNotContain("chat", IO.File.ReadAllText(original))
        ' Word reports True as -1, and position 3 is the first source character after {0>.
        Assert.Equal(-1, app.ActiveDocument.Range(3, 4).Font.Hidden)
        Assert.Equal(2, app.ActiveDocument.InlineShapes.Count)
        ' The picture and the footnote are in the translation, and Cleanup keeps them.
        m.Click("Cleanup")
        Assert.Equal(1, app.ActiveDocument.InlineShapes.Count)
        Assert.Equal(1, app.ActiveDocument.Footnotes.Count)
    End Sub

    <Fact> Public Sub QuickPretranslate_TagsInPlace()
        Dim m = StartSaved()
        Fusion.Server.Store("He was tired.", "Il était fatigué.")
        Assert.True(m.PressShortcut("Alt+Q"))
        Assert.EndsWith("Mr. Smith came home. {0>He was tired.<}100{>Il était fatigué.<0}" & vbCr, Text(app))
        ' Quick Pretranslate leaves the document unsaved.
        Assert.False(app.ActiveDocument.Saved)
        Assert.Equal({"2 done"}, Fusion.Server.Completed)
    End Sub

    <Fact> Public Sub Cleanup_RemovesTagsKeepsTargetAndSaves()
        Dim m = StartSaved("{0>" & Cat & "<}100{>Le chat{1><1}.<0} It was a sunny day.", P2)
        ' 3 + 23 + 7 + 7 + 3 = 43 characters precede this point in the target, so the footnote
        ' mark lands between {1> and <1}.
        app.ActiveDocument.Footnotes.Add(app.ActiveDocument.Range(43, 43), Text:="A note.")
        app.ActiveDocument.Save()
        m.Click("Cleanup")
        ' Only the target is kept, with the footnote mark freed of its tags, while the memory
        ' keeps the tagged pair.
        Assert.Equal("Le chat" & ChrW(2) & ". It was a sunny day." & vbCr & P2 & vbCr, Text(app))
        Assert.Equal(1, app.ActiveDocument.Footnotes.Count)
        Assert.EndsWith("doc_(Fusion).doc", app.ActiveDocument.FullName)
        Assert.True(app.ActiveDocument.Saved)
        Assert.Equal("Le chat{1>" & ChrW(2) & "<1}.", Fusion.Server.Memory(Cat))
    End Sub

    <Fact> Public Sub Cleanup_KeepSourceWithBreaks_AndGuardTagsGo()
        Dim m = StartSaved("{0>" & Cat & "<}100{>Le chat.<0} It was a sunny day.", "{0>" & P2 & "<}80{>Il.<0}")
        Fusion.Server.KeepSource = True : Fusion.Server.SourceBreak = True : Fusion.Server.TargetBreak = True
        app.ActiveDocument.Range(3, 3 + Cat.Length).Font.Hidden = True
        ' 45 to 64 is "It was a sunny day." after the closed segment and its space, so Cleanup
        ' must also remove the guard tags.
        app.Selection.SetRange(45, 64)
        m.PressShortcut("Alt+G")
        app.ActiveDocument.Save()
        m.Click("Cleanup")
        ' With KeepSource and both breaks on, each segment becomes source, vbCr, target, vbCr, and
        ' the guarded sentence keeps its leading space.
        Assert.Equal(Cat & vbCr & "Le chat." & vbCr & " It was a sunny day." & vbCr & P2 & vbCr & "Il." & vbCr & vbCr, Text(app))
        ' The source that was hidden before Cleanup comes back visible.
        Assert.Equal(0, app.ActiveDocument.Range(0, Cat.Length).Font.Hidden)
    End Sub

    <Fact> Public Sub WordCount_SendsCountPerStory()
        StartWord(app, 0, P1, P2).Click("Word Count")
        ' P1 has 6 + 5 + 2 words and P2 has 4 + 3, giving 20.
        Assert.Equal(20, Fusion.Server.WordCounts("Main Text"))
        Assert.Equal(20, Fusion.Server.WordCounts("Total"))
    End Sub

    <Fact> Public Sub FixDocument_ClosesSegmentLeftOpen()
        ' The tags are split over separate paragraphs, as an open segment leaves them, and Fix
        ' Document joins them back without storing the pair.
        Dim m = StartWord(app, 0, "{0>", Cat, "<}0{>", "Le chat.", "<0}", " It was a sunny day.", P2)
        Assert.True(m.Click("Fix Document"))
        Assert.StartsWith("{0>" & Cat & "<}0{>Le chat.<0} It was a sunny day." & vbCr, Text(app))
        Assert.Empty(Fusion.Server.Memory)
    End Sub

    <Fact> Public Sub Shutdown_ReleasesSegmentRange()
        Dim m = StartWord(app, 0, P1)
        m.PressShortcut("Ctrl+Alt+Home")
        ' SegmentRange is set while a segment is open, and Unload releases it.
        Assert.NotNull(FusionWordAddin.Main.SegmentRange)
        m.Unload()
        Assert.Null(FusionWordAddin.Main.SegmentRange)
    End Sub
End Class
