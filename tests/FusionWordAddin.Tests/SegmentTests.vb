' Opening, getting, closing and walking segments, and the rules they rest on, through the add-in as OfficeHost loads it.
Imports Word = Microsoft.Office.Interop.Word
Imports AddinExpress.MSO

''' <summary>
''' Helpers shared by the Word test classes: StartWord builds the document a test works on, and Text
''' and Opened read results back.
''' </summary>
Public Module WordKit
    Public Const P1 As String = "The cat sat on the mat. It was a sunny day. Birds sang."
    Public Const P2 As String = "Mr. Smith came home. He was tired."
    Public Const Cat As String = "The cat sat on the mat."

    ''' <summary>Starts Word with a document of the given paragraphs and the caret at pos.</summary>
    Public Function StartWord(ByRef app As Word.Application, ByVal pos As Integer, ByVal ParamArray paragraphs() As String) As ADXAddinModule
        Dim side As New OfficeHost.WordSide()
        ' Kit.Start connects the add-in to this WordSide and clears the message-box log and reply
        ' queue, so a test sees only its own message boxes.
        Dim m As ADXAddinModule = Kit.Start(side)
        Fusion.Server.ResetWord()
        ' app is ByRef, so the calling test's field ends up holding this Word instance.
        app = CType(side.Application, Word.Application)
        ' Paragraphs are joined by vbCr, Word's paragraph mark, and Content.Text ends with one
        ' more vbCr, which is why expected texts end in vbCr.
        app.Documents.Add().Content.Text = String.Join(vbCr, paragraphs)
        ' pos counts characters from the start of the document; for example, P1.IndexOf("It was")
        ' is 24.
        app.Selection.SetRange(pos, pos)
        Return m
    End Function

    Public Function Text(ByVal app As Word.Application) As String
        Return app.ActiveDocument.Content.Text
    End Function

    ''' <summary>The open segment as "source|target": the source bookmark, the text between the tags.</summary>
    Public Function Opened(ByVal app As Word.Application) As String
        Dim b = app.ActiveDocument.Bookmarks
        Dim tu As String = b.Item("otTU").Range.Text
        ' An open segment is laid out as {0>, vbCr, source, vbCr, <}0{>, vbCr, target, vbCr, <0},
        ' so adding 3 steps past "{>" and its vbCr to the first target character.
        Dim t As Integer = tu.IndexOf("{>" & vbCr) + 3
        ' The target runs up to the last vbCr before <0}. With an empty target, that vbCr sits at
        ' t, so the length is 0 and the result is "source|". TrimEnd drops the source bookmark's
        ' trailing paragraph mark.
        Return b.Item("otSource").Range.Text.TrimEnd(vbCr(0)) & "|" & tu.Substring(t, tu.LastIndexOf(vbCr & "<0}") - t)
    End Function
End Module

Public Class SegmentTests
    Private app As Word.Application

    <Fact> Public Sub OpenNoGet_PutsTagsAndBookmarks()
        Dim m = StartWord(app, 0, P1, P2)
        Fusion.Server.Store(Cat, "Le chat.")
        Fusion.Server.Colors("ttSourceSegment") = &H123456
        Fusion.Server.Colors("ttTargetSegmentNoMatch") = &H654321
        Assert.True(m.PressShortcut("Ctrl+Alt+Home"))
        ' The number between <} and {> is 0 even though a pair for Cat is stored, because an open
        ' without get fetches nothing. The rest of the paragraph follows the closing tag's vbCr.
        Assert.StartsWith("{0>" & vbCr & Cat & vbCr & "<}0{>" & vbCr & vbCr & "<0}" & vbCr & " It was", Text(app))
        Assert.Equal(Cat & "|", Opened(app))
        Assert.True(app.ActiveDocument.Bookmarks.Exists("otTU"))
        Assert.Contains("OpenSegment(" & Cat & "|False)", Fusion.Server.Received)
        ' The profile's text colours go to source and target.
        Assert.Equal(&H123456, app.ActiveDocument.Bookmarks.Item("otSource").Range.Font.Color)
        Assert.Equal(&H654321, app.ActiveDocument.Bookmarks.Item("otTarget").Range.Font.Color)
    End Sub

    <Fact> Public Sub OpenAndGet_WritesFusionsTranslation()
        Dim m = StartWord(app, 0, P1, P2)
        Fusion.Server.Store(Cat, "Le chat.")
        Assert.True(m.Click("Open/Get Segment"))
        Assert.Equal(Cat & "|Le chat.", Opened(app))
        ' Once the stored pair is fetched, the number between the tags is 100.
        Assert.Contains("<}100{>", Text(app))
    End Sub

    <Fact> Public Sub GetTranslation_FromFusionsCallback()
        Dim m = StartWord(app, 0, P1, P2)
        m.PressShortcut("Ctrl+Alt+Home")
        Fusion.Server.EnterTranslation("Le chat était là.")
        Assert.Equal(Cat & "|Le chat était là.", Opened(app))
    End Sub

    <Fact> Public Sub CloseAndSave_ClosesAndStoresPair()
        Dim m = StartWord(app, 0, P1, P2)
        m.PressShortcut("Ctrl+Alt+Home")
        app.Selection.TypeText("Le chat.")
        Assert.True(m.PressShortcut("Alt+End"))
        ' Closing removes the vbCr marks around source and target, so the segment sits inline with
        ' the following sentence.
        Assert.StartsWith("{0>" & Cat & "<}0{>Le chat.<0} It was", Text(app))
        ' Range 3 to 4 is the first source character after {0>, which is hidden once the segment
        ' is closed.
        Assert.True(app.ActiveDocument.Range(3, 4).Font.Hidden <> 0)
        Assert.False(app.ActiveDocument.Bookmarks.Exists("otTU"))
        Assert.Equal("Le chat.", Fusion.Server.Memory(Cat))
    End Sub

    <Fact> Public Sub NoSegmentOpen_SaysSo()
        Dim m = StartWord(app, 0, P1)
        m.PressShortcut("Alt+End")
        Assert.Equal("No segment currently opened!", app.StatusBar)
        Assert.Equal(P1 & vbCr, Text(app))
    End Sub

    <Fact> Public Sub CloseWithoutSaving_KeepsTranslationOutOfMemory()
        Dim m = StartWord(app, 0, P1, P2)
        m.PressShortcut("Ctrl+Alt+Home")
        app.Selection.TypeText("Le chat.")
        Assert.True(m.PressShortcut("Shift+Alt+End"))
        Assert.StartsWith("{0>" & Cat & "<}0{>Le chat.<0} It was", Text(app))
        Assert.Empty(Fusion.Server.Memory)
    End Sub

    <Fact> Public Sub NextSegment_ClosesAndOpensTheNext()
        Dim m = StartWord(app, 0, P1, P2)
        Fusion.Server.Store("It was a sunny day.", "Il faisait beau.")
        m.PressShortcut("Ctrl+Alt+Home")
        app.Selection.TypeText("Le chat.")
        Assert.True(m.PressShortcut("Alt+Down"))
        Assert.Equal("It was a sunny day.|Il faisait beau.", Opened(app))
        ' The closed segment keeps its trailing space, and the next one opens on its own line,
        ' starting with vbCr and {0>.
        Assert.StartsWith("{0>" & Cat & "<}0{>Le chat.<0} " & vbCr & "{0>", Text(app))
        Assert.Equal("Le chat.", Fusion.Server.Memory(Cat))
    End Sub

    <Fact> Public Sub PreviousSegment_ClosesAndOpensThePrevious()
        Dim m = StartWord(app, P1.IndexOf("It was"), P1, P2)
        m.PressShortcut("Ctrl+Alt+Home")
        app.Selection.TypeText("Il faisait beau.")
        Assert.True(m.PressShortcut("Alt+Up"))
        Assert.Equal(Cat & "|", Opened(app))
        Assert.Contains("{0>It was a sunny day.<}0{>Il faisait beau.<0}", Text(app))
        Assert.Equal("Il faisait beau.", Fusion.Server.Memory("It was a sunny day."))
        ' The cat sentence is first in the document, so stepping back from it only reports the
        ' start.
        m.PressShortcut("Ctrl+Alt+Up")
        Assert.Equal("Reached the beginning of the document.", app.StatusBar)
    End Sub

    <Fact> Public Sub Segments_FollowDelimitersAbbreviationsAndExceptions()
        Dim m = StartWord(app, 0, "Mr. Smith came home. He was tired, e.g. very tired! Done? Yes.", "Number 12 follows. Use v.0 now. 3.")
        ' Six steps open six segments, the first at the caret. "Mr.", "e.g." and "v.0" do not end
        ' a segment, while "!" and "?" do, and the final "3." is never reached.
        For i = 1 To 6
            m.PressShortcut("Ctrl+Alt+Down")
        Next
        Dim opened = Fusion.Server.Received.Where(Function(c) c.StartsWith("OpenSegment(")).ToList()
        Assert.Equal({"OpenSegment(Mr. Smith came home.|False)", "OpenSegment(He was tired, e.g. very tired!|False)",
                      "OpenSegment(Done?|False)", "OpenSegment(Yes.|False)", "OpenSegment(Number 12 follows.|False)",
                      "OpenSegment(Use v.0 now.|False)"}, opened)
    End Sub

    <Fact> Public Sub FusionNotRunning_IsReportedAndNothingOpens()
        Dim m = StartWord(app, 0, P1, P2)
        m.PressShortcut("Ctrl+Alt+Home")
        m.PressShortcut("Shift+Alt+End")
        ' The first segment was opened and closed while Fusion ran; with Running false and the
        ' call log cleared, the next step must send nothing.
        Fusion.Server.Running = False
        Fusion.Server.Received.Clear()
        app.Selection.SetRange(0, 0)
        m.PressShortcut("Ctrl+Alt+Down")
        Assert.Contains("Fusion can be launched from the Windows Start Menu", Kit.Shown(0))
        Assert.Empty(Fusion.Server.Received)
        Assert.False(app.ActiveDocument.Bookmarks.Exists("otTU"))
    End Sub

    <Fact> Public Sub DamagedTags_AreReportedAndTheSegmentStaysOpen()
        Dim m = StartWord(app, 0, P1)
        m.PressShortcut("Ctrl+Alt+Home")
        ' Find.Execute moves close onto the found "<0}", so Delete removes only that tag.
        Dim close = app.ActiveDocument.Content
        close.Find.Execute(FindText:="<0}")
        close.Delete()
        m.PressShortcut("Alt+Down")
        Assert.StartsWith("Missing or damaged <0} tag", Kit.Shown.Single())
        Assert.Equal(Cat & vbCr, app.ActiveDocument.Bookmarks.Item("otSource").Range.Text)
    End Sub
End Class
