' Review, expand/shrink, restore, copy, move object, fuzzy, Companion, new translation.
Imports Word = Microsoft.Office.Interop.Word

Public Class EditTests
    Private app As Word.Application

    ''' <summary>
    ''' Opened returns "source|target". Alt+C closes the segment and gives the source the review
    ''' style. Alt+R from the start of the document reopens it for review. Alt+End returns the tag
    ''' style.
    ''' </summary>
    <Fact> Public Sub Review_MarksAndReopensForReview()
        Dim m = StartWord(app, 0, P1, P2)
        m.PressShortcut("Ctrl+Alt+Home")
        app.Selection.TypeText("Le chat.")
        Assert.True(m.PressShortcut("Alt+C"))
        Assert.Equal("fusionSegmentForReview", CType(app.ActiveDocument.Range(0, 3).Style, Word.Style).NameLocal)
        app.Selection.SetRange(0, 0)
        Assert.True(m.PressShortcut("Alt+R"))
        Assert.Equal(Cat & "|Le chat.", Opened(app))
        m.PressShortcut("Alt+End")
        Assert.Equal(FusionWordAddin.Styles.TagStyle, CType(app.ActiveDocument.Range(0, 3).Style, Word.Style).NameLocal)
        ' Review commands that close nothing leave the next close plain.
        Assert.True(m.PressShortcut("Alt+C"))
        Assert.True(m.PressShortcut("Alt+Shift+Down"))
        app.Selection.TypeText("Il faisait beau.")
        m.PressShortcut("Alt+End")
        app.Selection.SetRange(0, 0)
        m.PressShortcut("Alt+R")
        ' Once a plain close follows, Alt+R finds no segment marked for review and shows its
        ' message once.
        Assert.Equal(FusionWordAddin.Main.msgNoSegmentForReview, Kit.Shown.Single())
    End Sub

    ''' <summary>
    ''' Alt+NumPad+ joins the next sentence to the open segment and Alt+NumPad- takes it off again.
    ''' At one sentence, a further Alt+NumPad- changes nothing.
    ''' </summary>
    <Fact> Public Sub ExpandAndShrink_ResizeTheOpenSegment()
        Dim m = StartWord(app, 0, P1, P2)
        m.PressShortcut("Ctrl+Alt+Home")
        Assert.True(m.PressShortcut("Alt+NumPad+"))
        Assert.Equal(Cat & " It was a sunny day.|", Opened(app))
        Assert.True(m.PressShortcut("Alt+NumPad-"))
        Assert.Equal(Cat & "|", Opened(app))
        m.PressShortcut("Alt+NumPad-")
        Assert.Equal(Cat & "|", Opened(app))
    End Sub

    ''' <summary>
    ''' After Alt+Del the document is again exactly the two paragraphs, and the otTU bookmark is
    ''' gone.
    ''' </summary>
    <Fact> Public Sub RestoreSource_PutsTheTextBack()
        Dim m = StartWord(app, 0, P1, P2)
        m.PressShortcut("Ctrl+Alt+Home")
        app.Selection.TypeText("Le chat.")
        Assert.True(m.PressShortcut("Alt+Del"))
        Assert.Equal(P1 & vbCr & P2 & vbCr, Text(app))
        Assert.False(app.ActiveDocument.Bookmarks.Exists("otTU"))
    End Sub

    ''' <summary>
    ''' The footnote reference at 7 becomes the {1&gt;&lt;1} tag at 7 in the source. The stored
    ''' translation's ChrW(2) becomes {1&gt;…&lt;1} in the target, and the reference moves inside
    ''' otTarget. Alt+Del puts it back at 7. In the second pass the target tags are renumbered 2, so
    ''' the reference goes to the source end, 23.
    ''' </summary>
    <Fact> Public Sub Footnote_MovesToTheTranslationAndBackOnRestore()
        Dim m = StartWord(app, 0, P1)
        Dim d = app.ActiveDocument
        d.Footnotes.Add(d.Range(7, 7), Text:="A note.")
        app.Selection.SetRange(0, 0)
        Fusion.Server.Store(d.Range(0, 24).Text, "Le chat" & ChrW(2) & " était là.")
        m.PressShortcut("Alt+Home")
        Assert.Equal(Cat.Insert(7, "{1><1}") & "|Le chat{1>" & ChrW(2) & "<1} était là.", Opened(app))
        Assert.True(d.Footnotes(1).Reference.InRange(d.Bookmarks.Item("otTarget").Range))
        m.PressShortcut("Alt+Del")
        Assert.Equal(7, d.Footnotes(1).Reference.Start)
        Assert.Equal(P1.Insert(7, ChrW(2)) & vbCr, Text(app))
        ' A target tag with no source tag of its number puts the footnote at the source's end.
        app.Selection.SetRange(0, 0)
        m.PressShortcut("Alt+Home")
        For Each t In {"{1>", "<1}"}
            Dim tag = d.Bookmarks.Item("otTarget").Range
            tag.Find.Execute(FindText:=t)
            tag.Text = t.Replace("1", "2")
        Next
        Assert.True(m.PressShortcut("Alt+Del"))
        Assert.Equal(P1.Insert(23, ChrW(2)) & vbCr, Text(app))
        Assert.Equal(23, d.Footnotes(1).Reference.Start)
    End Sub

    <Fact> Public Sub CopySource_FillsTheTarget()
        Dim m = StartWord(app, 0, P1)
        m.PressShortcut("Ctrl+Alt+Home")
        ' Alt+Ins copies the source into the empty target.
        Assert.True(m.PressShortcut("Alt+Ins"))
        Assert.Equal(Cat & "|" & Cat, Opened(app))
    End Sub

    <Fact> Public Sub CopyFieldAndObject_FromTheSource()
        Dim m = StartWord(app, 4, "See page now. Fine.")
        app.Selection.TypeText(ChrW(19) & "PAGE" & ChrW(20) & "7" & ChrW(21) & " ")
        app.ActiveDocument.InlineShapes.AddPicture("cat.png", Range:=app.ActiveDocument.Range(0, 0))
        app.Selection.SetRange(0, 0)
        m.PressShortcut("Ctrl+Alt+Home")
        ' Alt+Shift+L and Alt+Shift+Y each copy from the source into the target, after which the
        ' otTU range counts two fields and two inline shapes.
        Assert.True(m.PressShortcut("Alt+Shift+L"))
        Assert.True(m.PressShortcut("Alt+Shift+Y"))
        Dim target = app.ActiveDocument.Bookmarks.Item("otTU").Range
        Assert.Equal(2, target.Fields.Count)
        Assert.Equal(2, target.InlineShapes.Count)
        m.PressShortcut("Alt+Shift+H")
        ' The source has no hyperlink, so Alt+Shift+H only writes this to the status bar.
        Assert.Equal("No more hyperlinks to copy in the source segment!", app.StatusBar)
    End Sub

    <Fact> Public Sub MoveObject_CopiesTheTaggedObject()
        Dim m = StartWord(app, 0, "Object {1>here<1} is tagged. The end.")
        m.PressShortcut("Ctrl+Alt+Home")
        ' Alt+1 copies object 1, with its tags, into the target. Alt+2 finds no object 2 and
        ' reports it in the status bar.
        Assert.True(m.PressShortcut("Alt+1"))
        Assert.Equal("Object {1>here<1} is tagged.|{1>here<1}", Opened(app))
        m.PressShortcut("Alt+2")
        Assert.Equal("Cannot find object  2 in the source segment!", app.StatusBar)
    End Sub

    ''' <summary>
    ''' Alt+NumPad* fills the first two sentences with their exact stored matches at score 100. It
    ''' stops open at "Birds sang.", whose target comes from the stored "Birds sing.".
    ''' </summary>
    <Fact> Public Sub TranslateToFuzzy_StopsAtTheFirstFuzzyMatch()
        Dim m = StartWord(app, 0, P1, P2)
        Fusion.Server.Store(Cat, "Le chat.")
        Fusion.Server.Store("It was a sunny day.", "Il faisait beau.")
        Fusion.Server.Store("Birds sing.", "Les oiseaux chantent.")
        Assert.True(m.PressShortcut("Alt+NumPad*"))
        Assert.Equal("Birds sang.|Les oiseaux chantent.", Opened(app))
        Assert.StartsWith("{0>" & Cat & "<}100{>Le chat.<0} {0>It was a sunny day.<}100{>Il faisait beau.<0}", Text(app))
    End Sub

    <Fact> Public Sub SearchInCompanion_SendsTheWordAndShowsCompanion()
        Dim m = StartWord(app, 5, P1)
        ' Ctrl+Alt+H sends the word at the cursor, trailing space included, then shows Companion.
        Assert.True(m.PressShortcut("Ctrl+Alt+H"))
        Assert.Equal({"SearchInCompanion(cat )", "Companion()"}, Fusion.Server.Received)
    End Sub

    <Fact> Public Sub Companion_IsShown()
        Dim m = StartWord(app, 0, P1)
        Assert.True(m.Click("Companion"))
        Assert.Equal({"Companion()"}, Fusion.Server.Received)
    End Sub

    <Fact> Public Sub AddAsNewTranslation_StoresAndKeepsTheSegmentOpen()
        Dim m = StartWord(app, 0, P1)
        m.PressShortcut("Ctrl+Alt+Home")
        app.Selection.TypeText("Le chat.")
        ' Alt+Shift+N sends CloseSegment with True and stores the pair in memory, yet the segment
        ' stays open with its target.
        Assert.True(m.PressShortcut("Alt+Shift+N"))
        Assert.Contains("CloseSegment(" & Cat & "|Le chat.|" & app.ActiveDocument.Name & "|True)", Fusion.Server.Received)
        Assert.Equal("Le chat.", Fusion.Server.Memory(Cat))
        Assert.Equal(Cat & "|Le chat.", Opened(app))
    End Sub

    <Fact> Public Sub ReplaceFromCompanion_PutsThePickedResult()
        Dim m = StartWord(app, 0, P1)
        m.PressShortcut("Ctrl+Alt+Home")
        app.Selection.TypeText("Un chat.")
        ' The picked result replaces the typed target, and its score of 80 is written into the
        ' markers.
        Fusion.Server.PickCompanion("Le chat assis.", 80)
        Assert.Equal(Cat & "|Le chat assis.", Opened(app))
        Assert.Contains("<}80{>", Text(app))
    End Sub
End Class
