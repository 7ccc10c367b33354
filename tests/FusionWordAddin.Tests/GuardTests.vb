' Guard / unguard / unguard all, and the guard rules the segment walk rests on.
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Each test starts from StartGuarded, so the offsets below count from a first paragraph that
''' already has "It was a sunny day." inside {0&gt; and &lt;0}.
''' </summary>
Public Class GuardTests
    Private app As Word.Application
    Private Const Dog As String = "It was a sunny day."

    ''' <summary>Starts Word on P1 and P2 with the second sentence guarded.</summary>
    Private Function StartGuarded() As AddinExpress.MSO.ADXAddinModule
        Dim m = StartWord(app, 0, P1, P2)
        ' P1 opens with the 23-character cat sentence and a space, so 24 to 24 + 19 selects
        ' exactly Dog.
        app.Selection.SetRange(24, 24 + Dog.Length)
        m.PressShortcut("Alt+G")
        Return m
    End Function

    <Fact> Public Sub GuardUnguardUnguardAll()
        Dim m = StartGuarded()
        Assert.StartsWith("The cat sat on the mat. {0>" & Dog & "<0} Birds", Text(app))
        ' Characters 24 to 27 are the inserted opening tag.
        Assert.Equal("fusionSegmentGuarded", CType(app.ActiveDocument.Range(24, 27).Style, Word.Style).NameLocal)
        app.Selection.SetRange(30, 30)
        m.PressShortcut("Alt+U")
        Assert.Equal(P1 & vbCr & P2 & vbCr, Text(app))
        app.Selection.SetRange(0, 3)
        m.PressShortcut("Alt+G")
        ' The three-character tags now around "The" shift the text by 6, and the paragraph mark
        ' adds 1, so P1.Length + 11 to + 16 selects "Smith" in P2.
        app.Selection.SetRange(P1.Length + 11, P1.Length + 16)
        m.PressShortcut("Alt+G")
        Assert.StartsWith("{0>The<0} cat", Text(app))
        Assert.Contains("Mr. {0>Smith<0} came", Text(app))
        m.Click("Unguard All")
        Assert.Equal(P1 & vbCr & P2 & vbCr, Text(app))
    End Sub

    <Fact> Public Sub GuardedPartsAreSkippedByTheSegmentWalk()
        Dim m = StartGuarded()
        app.Selection.SetRange(0, 0)
        m.PressShortcut("Ctrl+Alt+Home")
        ' Opening at the caret gives the cat sentence, and the next step lands on "Birds sang.",
        ' passing over the guarded sentence.
        m.PressShortcut("Ctrl+Alt+Down")
        Assert.Equal("Birds sang." & vbCr, app.ActiveDocument.Bookmarks("otSource").Range.Text)
        m.PressShortcut("Alt+Up")
        Assert.Equal("The cat sat on the mat." & vbCr, app.ActiveDocument.Bookmarks("otSource").Range.Text)
        m.PressShortcut("Shift+Alt+End")
        m.Click("Analyse")
        Assert.DoesNotContain(Dog, Fusion.Server.Analysed)
        Assert.Contains("Birds sang.", Fusion.Server.Analysed)
    End Sub

    <Fact> Public Sub GuardMessages_NothingSelectedAlreadyGuardedNotGuardedDamaged()
        Dim m = StartGuarded()
        app.Selection.SetRange(5, 5)
        m.PressShortcut("Alt+G")
        Assert.Equal(FusionWordAddin.Main.msgNothingToGuard, app.StatusBar)
        ' 20 to 30 overlaps the opening tag at 24 to 27, and that overlap is enough for the guard
        ' to be refused.
        app.Selection.SetRange(20, 30)
        m.PressShortcut("Alt+G")
        Assert.Equal(FusionWordAddin.Main.msgAlreadyGuarded, app.StatusBar)
        app.Selection.SetRange(0, 3)
        m.PressShortcut("Alt+U")
        Assert.Equal(FusionWordAddin.Main.msgSelectionNotGuarded, app.StatusBar)
        ' The closing tag lost: unguard, guard and the segment walk see damaged tags.
        app.ActiveDocument.Range(27 + Dog.Length, 30 + Dog.Length).Delete()
        ' With the caret inside the guarded text, unguarding and then guarding "Mr." each meet the
        ' damaged tags, which gives the two messages counted below while the text stays as it is.
        app.Selection.SetRange(30, 30)
        m.PressShortcut("Alt+U")
        ' With the three-character closing tag gone, paragraph 1 is P1.Length + 3 long, so P2 now
        ' starts at P1.Length + 4.
        app.Selection.SetRange(P1.Length + 4, P1.Length + 7)
        m.PressShortcut("Alt+G")
        Assert.Equal(2, Kit.Shown.Where(Function(s) s.StartsWith("Some of the tags used to guard")).Count())
        Assert.StartsWith("The cat sat on the mat. {0>" & Dog & " Birds", Text(app))
        app.Selection.SetRange(P1.Length + 4, P1.Length + 4)
        m.PressShortcut("Ctrl+Alt+Home")
        Assert.False(app.ActiveDocument.Bookmarks.Exists("otTU"))
    End Sub
End Class
