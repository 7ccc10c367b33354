''' <summary>The add-in's commands through the add-in as the host loads it, on a deck made with the
''' PowerPoint stand-in: slide 1 a text box of two sentences and notes, slide 2 a 2x2 table. Then
''' the rules the commands rest on: segmentation, groups and tables, notes, refusals.</summary>
Public Class PowerPointJobs
    Implements IDisposable

    ''' <summary>
    ''' The add-in writes the translated copy of deck.pptx under this name, in the same folder.
    ''' </summary>
    Private Const Copy As String = "deck_(FusionTranslation).pptx"
    Private ReadOnly side As New OfficeHost.PowerPointSide
    Private ReadOnly addin As AddinExpress.MSO.ADXAddinModule
    ''' <summary>
    ''' Each test instance calls Kit.TempDir once and keeps the deck, the copy and any other files
    ''' in that folder.
    ''' </summary>
    Private ReadOnly dir As String = Kit.TempDir()
    Private ReadOnly deck As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from this state. The add-in
    ''' is started first, then Fusion's PowerPoint state is reset. The deck is saved at the end,
    ''' because Alt+P opens the pair from the file on disk.
    ''' </summary>
    Public Sub New()
        addin = Kit.Start(side)
        Fusion.Server.ResetPowerPoint()
        deck = IO.Path.Combine(dir, "deck.pptx")
        Host("new", deck)
        Host("addbox", "Hello world. This is a test.")
        Host("notes", "Speaker notes here.")
        Host("addslide")
        Host("addtable", "2 2 One cell.|Two cell.|Three cell.|Four cell.")
        Host("save")
    End Sub

    ''' <summary>The user closes every presentation, so the add-in drops its pair.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The loop always closes Presentations(1) until none are left, so each "close" must remove
        ' one presentation or the loop never ends.
        Dim app As Object = side.Application
        Do While app.Presentations.Count > 0
            Host("close", app.Presentations(1).FullName)
        Loop
    End Sub

    ''' <summary>
    ''' Host, Key and Click assert that the command was accepted, with the verb, keys or caption as
    ''' the message, so a failure names the step.
    ''' </summary>
    Private Sub Host(ByVal verb As String, Optional ByVal arg As String = "")
        Assert.True(side.Run(verb, arg), verb)
    End Sub

    Private Sub Key(ByVal keys As String)
        Assert.True(addin.PressShortcut(keys), keys)
    End Sub

    Private Sub Click(ByVal caption As String)
        Assert.True(addin.Click(caption), caption)
    End Sub

    ''' <summary>
    ''' With no argument, the pair is opened for deck.pptx.
    ''' </summary>
    Private Sub OpenPair(Optional ByVal file As String = Nothing)
        Kit.NextFile = If(file, deck)
        Key("Alt+P")
    End Sub

    ''' <summary>
    ''' Late-bound. Without a name it returns the translated copy.
    ''' </summary>
    Private Function Pres(Optional ByVal name As String = Copy) As Object
        Return CType(side.Application, Object).Presentations(name)
    End Function

    ''' <summary>The text of slide 1's text box in the translated copy (or another presentation).</summary>
    Private Function Box(Optional ByVal name As String = Copy) As String
        Return Pres(name).Slides(1).Shapes(1).TextFrame.TextRange.Text
    End Function

    ''' <summary>
    ''' Only OpenSegmentPP calls, in the order Fusion received them. Each ends in "|True)" or
    ''' "|False)", depending on whether a stored translation was asked for.
    ''' </summary>
    Private Function Opened() As List(Of String)
        Return Fusion.Server.Received.Where(Function(c) c.StartsWith("OpenSegmentPP(")).ToList()
    End Function

    ''' <summary>
    ''' Opening the pair writes the copy to disk. It also tags slide 1's first shape with the same
    ''' ID, SlideShape_1, in both presentations; the slide mapping tags in later tests use that ID.
    ''' The copy also gets a target-language tag.
    ''' </summary>
    <Fact> Public Sub OpenForTranslation_CopiesTagsAndPairs()
        OpenPair()
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, Copy)))
        Assert.Equal("SlideShape_1", Pres().Slides(1).Shapes(1).Tags("{FusionTagShapeID}"))
        Assert.Equal("SlideShape_1", Pres("deck.pptx").Slides(1).Shapes(1).Tags("{FusionTagShapeID}"))
        Assert.Equal("1036", Pres().Tags("{FusionTagTargetLanguage}"))
    End Sub

    ''' <summary>
    ''' Only the first sentence opens. It is wrapped in markers with the match score, 100 for the
    ''' stored exact match, and the target, while the second sentence stays plain after it.
    ''' </summary>
    <Fact> Public Sub OpenAndGet_PutsFusionsTranslation()
        Fusion.Server.Store("Hello world.", "Bonjour le monde.")
        OpenPair()
        Key("Alt+Home")
        Assert.Equal("{0>Hello world.<}100{>Bonjour le monde.<0} This is a test.", Box())
        Assert.Equal({"OpenSegmentPP(Hello world.|True)"}, Opened())
    End Sub

    ''' <summary>
    ''' A second box is added to slide 1 and selected (shape 2), so Alt+Home starts there and not at
    ''' shape 1.
    ''' </summary>
    <Fact> Public Sub OpenAndGet_StartsAtTheSelectedShape()
        Host("slide", "1")
        Host("addbox", "Second box.")
        Host("save")
        OpenPair()
        Host("select", "2")
        Key("Alt+Home")
        Assert.Equal({"OpenSegmentPP(Second box.|True)"}, Opened())
    End Sub

    ''' <summary>
    ''' Ctrl+Alt+Home opens without fetching the stored translation. The score is 0, the target is a
    ''' single space, and the flag sent is False.
    ''' </summary>
    <Fact> Public Sub OpenNoGet_LeavesTheTargetEmpty()
        Fusion.Server.Store("Hello world.", "Bonjour le monde.")
        OpenPair()
        Key("Ctrl+Alt+Home")
        Assert.Equal("{0>Hello world.<}0{> <0} This is a test.", Box())
        Assert.Equal({"OpenSegmentPP(Hello world.|False)"}, Opened())
    End Sub

    ''' <summary>
    ''' Fusion closes the segment with "Un.". Alt+Down then writes it over the first sentence,
    ''' stores it in memory and opens the next sentence.
    ''' </summary>
    <Fact> Public Sub NextSegment_ClosesAndOpensTheNext()
        OpenPair()
        Key("Alt+Home")
        Fusion.Server.CloseOpenSegmentPP("Un.")
        Key("Alt+Down")
        Assert.Equal("Un. {0>This is a test.<}0{> <0}", Box())
        Assert.Equal("Un.", Fusion.Server.Memory("Hello world."))
    End Sub

    ''' <summary>
    ''' "2024" is not a valid sentence, so Alt+Down passes over it and lands on slide 1's notes.
    ''' </summary>
    <Fact> Public Sub NextSegment_PassesOverAnInvalidLastSentence()
        Pres("deck.pptx").Slides(1).Shapes(1).TextFrame.TextRange.Text = "Hello world. 2024"
        Host("save")
        OpenPair()
        Key("Alt+Home")
        Key("Alt+Down")
        Assert.Equal({"OpenSegmentPP(Hello world.|True)", "OpenSegmentPP(Speaker notes here.|True)"}, Opened())
    End Sub

    ''' <summary>
    ''' After two closes, Alt+Up stores "Deux." for the second sentence. It reopens the first, now
    ''' showing its own translation "Un." with score 100.
    ''' </summary>
    <Fact> Public Sub PreviousSegment_ClosesAndReopensThePrevious()
        OpenPair()
        Key("Alt+Home")
        Fusion.Server.CloseOpenSegmentPP("Un.")
        Key("Alt+Down")
        Fusion.Server.CloseOpenSegmentPP("Deux.")
        Key("Alt+Up")
        Assert.Equal("{0>Hello world.<}100{>Un.<0} Deux.", Box())
        Assert.Equal("Deux.", Fusion.Server.Memory("This is a test."))
    End Sub

    ''' <summary>
    ''' Alt+End puts the target in place of the source sentence and sends CloseSegment with a last
    ''' flag of False. It also empties the current-slide tag.
    ''' </summary>
    <Fact> Public Sub CloseAndSave_StoresThePair()
        OpenPair()
        Key("Alt+Home")
        Fusion.Server.CloseOpenSegmentPP("Salut.")
        Key("Alt+End")
        Assert.Equal("Salut. This is a test.", Box())
        Assert.Contains("CloseSegment(Hello world.|Salut.|deck.pptx|False)", Fusion.Server.Received)
        Assert.Equal("", Pres().Tags("{FusionTagCurrentSlide}"))
    End Sub

    ''' <summary>
    ''' Worked example: the original's shape holds three sentences. While a segment is open, typing
    ''' into the original makes four. The mapping tag then counts 4 and 4 sentences: the closed pair
    ''' spans sentences 1 to 2 on both sides with score 100, and the untranslated sentences 3 and 4
    ''' carry -1.
    ''' </summary>
    <Fact> Public Sub CloseAndSave_ASentenceAddedToTheSource()
        Pres("deck.pptx").Slides(1).Shapes(1).TextFrame.TextRange.Text = "One here. Two here. Three here."
        Host("save")
        OpenPair()
        Key("Alt+Home")
        Host("select", "1 4 9")
        Host("type", "One here. Extra here.")
        Fusion.Server.CloseOpenSegmentPP("Un ici. Extra ici.")
        Key("Alt+End")
        Assert.Equal("One here. Extra here. Two here. Three here.", Box("deck.pptx"))
        Assert.Equal("{(SlideShape_1,4,4,[<1,2,1,2,100><3,3,3,3,-1><4,4,4,4,-1>])}", Pres().Slides(1).Tags("{FusionTagSlideMappingInfo}"))
    End Sub

    ''' <summary>
    ''' Shift+Alt+End leaves the fetched translation in the box but sends no CloseSegment.
    ''' </summary>
    <Fact> Public Sub CloseNoSave_SendsNothing()
        Fusion.Server.Store("Hello world.", "Bonjour le monde.")
        OpenPair()
        Key("Alt+Home")
        Key("Shift+Alt+End")
        Assert.Equal("Bonjour le monde. This is a test.", Box())
        Assert.False(Fusion.Server.WasCalled("CloseSegment"))
    End Sub

    ''' <summary>
    ''' Alt+Del removes the markers and the translation, puts the source sentence back, and empties
    ''' the current-slide tag.
    ''' </summary>
    <Fact> Public Sub RestoreSource_DropsTheTranslation()
        Fusion.Server.Store("Hello world.", "Bonjour le monde.")
        OpenPair()
        Key("Alt+Home")
        Key("Alt+Del")
        Assert.Equal("Hello world. This is a test.", Box())
        Assert.Equal("", Pres().Tags("{FusionTagCurrentSlide}"))
    End Sub

    ''' <summary>
    ''' Alt+Insert fills an empty target with the source sentence; the score stays 0.
    ''' </summary>
    <Fact> Public Sub CopySource_FillsTheTarget()
        OpenPair()
        Key("Ctrl+Alt+Home")
        Key("Alt+Insert")
        Assert.Equal("{0>Hello world.<}0{>Hello world.<0} This is a test.", Box())
    End Sub

    ''' <summary>
    ''' Alt+Add joins the next sentence to the open segment and asks Fusion again for the joined
    ''' text.
    ''' </summary>
    <Fact> Public Sub Expand_JoinsTheNextSentence()
        OpenPair()
        Key("Alt+Home")
        Key("Alt+Add")
        Assert.Equal("{0>Hello world. This is a test.<}0{> <0}", Box())
        Assert.Contains("OpenSegmentPP(Hello world. This is a test.|True)", Opened())
    End Sub

    ''' <summary>
    ''' Alt+Subtract undoes the join, and the markers wrap the first sentence only.
    ''' </summary>
    <Fact> Public Sub Shrink_LeavesTheLastSentenceOut()
        OpenPair()
        Key("Alt+Home")
        Key("Alt+Add")
        Key("Alt+Subtract")
        Assert.Equal("{0>Hello world.<}0{> <0} This is a test.", Box())
    End Sub

    ''' <summary>
    ''' Shift+Alt+N sends CloseSegment with a last flag of True, then opens the same source again
    ''' with False. The segment stays open with "Salut." at score 100.
    ''' </summary>
    <Fact> Public Sub AddAsNewTranslation_SendsThePairAndKeepsItOpen()
        OpenPair()
        Key("Alt+Home")
        Fusion.Server.CloseOpenSegmentPP("Salut.")
        Key("Shift+Alt+N")
        Assert.Contains("CloseSegment(Hello world.|Salut.|deck.pptx|True)", Fusion.Server.Received)
        Assert.Contains("OpenSegment(Hello world.|False)", Fusion.Server.Received)
        Assert.StartsWith("{0>Hello world.<}100{>Salut.<0}", Box())
    End Sub

    ''' <summary>
    ''' "select 1 1 5" selects "Hello". Received holds exactly two calls, the search and then
    ''' Companion, so opening the pair sent nothing that is recorded.
    ''' </summary>
    <Fact> Public Sub SearchInCompanion_SendsTheSelectedText()
        OpenPair()
        Host("select", "1 1 5")
        Click("Search in Companion")
        Assert.Equal({"SearchInCompanion(Hello)", "Companion()"}, Fusion.Server.Received)
    End Sub

    <Fact> Public Sub Companion()
        OpenPair()
        Key("Ctrl+Shift+O")
        Assert.Equal({"Companion()"}, Fusion.Server.Received)
    End Sub

    ''' <summary>
    ''' The term form (True) changes only "world" to "monde" in the target and leaves the score at
    ''' 0. The whole form replaces the target, sets the score to 87 and stores 87 in the copy's
    ''' score tag.
    ''' </summary>
    <Fact> Public Sub ReplaceFromCompanion_TermOrWholeTranslation()
        OpenPair()
        Key("Alt+Home")
        Fusion.Server.ReplaceFromCompanion("world", "monde", True, 0)
        Assert.Equal("{0>Hello world.<}0{>Hello monde.<0} This is a test.", Box())
        Fusion.Server.ReplaceFromCompanion("Hello world.", "Salut tout le monde.", False, 87)
        Assert.Equal("{0>Hello world.<}87{>Salut tout le monde.<0} This is a test.", Box())
        Assert.Equal("87", Pres().Tags("{FusionTagTransScore}"))
    End Sub

    ''' <summary>
    ''' Profile Options needs no pair and sends nothing else.
    ''' </summary>
    <Fact> Public Sub ProfileOptions()
        Click("Profile Options")
        Assert.Equal({"Preferences(2)"}, Fusion.Server.Received)
    End Sub

    ''' <summary>
    ''' Received is cleared after the close, so only the analysis is counted. There are 7 sentences:
    ''' 2 in the box, 1 in the notes and 4 in the table cells. The words are 2 + 4 + 3 + 4×2 = 17.
    ''' Of these, the 2 in "Hello world." are exact because the close stored that sentence.
    ''' </summary>
    <Fact> Public Sub Analyse_SendsEverySourceTextOnce()
        OpenPair()
        Key("Alt+Home")
        Fusion.Server.CloseOpenSegmentPP("Salut.")
        Key("Alt+End")
        Fusion.Server.Received.Clear()
        Click("Analyse")
        Assert.Equal("AnalysePP(" & deck & ")", Fusion.Server.Received.First())
        Assert.Contains("ProcessSegment(1|1|6|Hello world.|)", Fusion.Server.Received)
        Assert.Equal(7, Fusion.Server.Received.Where(Function(c) c.StartsWith("ProcessSegment(1|")).Count())
        Assert.Equal("ProcessComplete(1|True|0|)", Fusion.Server.Received.Last())
        Assert.Equal(17, Fusion.Server.AnalysedWords)
        Assert.Equal(2, Fusion.Server.AnalysedExactWords)
    End Sub

    ''' <summary>
    ''' The copy already exists, so Pretranslate shows its message. The first sentence then gets the
    ''' stored translation with no markers, and the mapping tag marks it 100 and sentence 2 -1. The
    ''' saved file on disk contains the translation.
    ''' </summary>
    <Fact> Public Sub Pretranslate_FillsAndSavesTheCopy()
        Fusion.Server.Store("Hello world.", "Bonjour le monde.")
        OpenPair()
        Key("Alt+Home")
        Key("Alt+End")
        Click("Pretranslate")
        Assert.StartsWith("A translated document already exists", Kit.Shown.Single())
        Assert.Equal("Bonjour le monde. This is a test.", Box())
        Assert.Contains("(SlideShape_1,2,2,[<1,1,1,1,100><2,2,2,2,-1>])", Pres().Slides(1).Tags("{FusionTagSlideMappingInfo}"))
        Assert.Contains("Bonjour le monde.", IO.File.ReadAllText(IO.Path.Combine(dir, Copy)))
        Assert.Equal("ProcessComplete(2|True|0|)", Fusion.Server.Received.Last())
    End Sub

    ''' <summary>
    ''' Cleanup writes deck_(Clean).pptx, which holds the translated text and no Fusion tag in any
    ''' letter case. It sends each source with its target for job 3.
    ''' </summary>
    <Fact> Public Sub Cleanup_SavesUnderTheSaveAsNameWithoutTags()
        OpenPair()
        Key("Alt+Home")
        Fusion.Server.CloseOpenSegmentPP("Salut.")
        Key("Alt+End")
        Click("Cleanup")
        Dim cleaned As String = IO.File.ReadAllText(IO.Path.Combine(dir, "deck_(Clean).pptx"))
        Assert.Contains("Salut. This is a test.", cleaned)
        Assert.DoesNotContain("FUSIONTAG", cleaned.ToUpperInvariant())
        Assert.Contains("ProcessSegment(3|1|1|Hello world.|Salut.)", Fusion.Server.Received)
        Assert.Equal("ProcessComplete(3|True|0|)", Fusion.Server.Received.Last())
    End Sub

    ''' <summary>
    ''' No pair is opened; Pretranslate alone makes the copy. With shape 1 selected in the original,
    ''' Restore Shape puts the source text back in the copy and sets every mapping entry of that
    ''' shape to -1.
    ''' </summary>
    <Fact> Public Sub RestoreShape_CopiesTheSourceShapeBack()
        Fusion.Server.Store("Hello world.", "Bonjour le monde.")
        Click("Pretranslate")
        Host("activate", "deck.pptx")
        Host("slide", "1")
        Host("select", "1")
        Click("Restore Shape")
        Assert.Equal("Hello world. This is a test.", Box())
        Assert.Contains("(SlideShape_1,2,2,[<1,1,1,1,-1><2,2,2,2,-1>])", Pres().Slides(1).Tags("{FusionTagSlideMappingInfo}"))
    End Sub

    ''' <summary>
    ''' Restore Slide brings back the source text of the table cell, and the copy's slide 2 mapping
    ''' tag becomes empty.
    ''' </summary>
    <Fact> Public Sub RestoreSlide_CopiesTheSourceSlideBack()
        Fusion.Server.Store("One cell.", "Une cellule.")
        Click("Pretranslate")
        Assert.Equal("Une cellule.", Pres().Slides(2).Shapes(1).Table.Cell(1, 1).Shape.TextFrame.TextRange.Text)
        Host("activate", "deck.pptx")
        Host("slide", "2")
        Host("select", "1")
        Click("Restore Slide")
        Assert.Equal("One cell.", Pres().Slides(2).Shapes(1).Table.Cell(1, 1).Shape.TextFrame.TextRange.Text)
        Assert.Equal("", Pres().Slides(2).Tags("{FusionTagSlideMappingInfo}"))
    End Sub

    ''' <summary>
    ''' Clear References empties both the current-slide tag and the current-shape tag of the open
    ''' segment.
    ''' </summary>
    <Fact> Public Sub ClearReferences_ForgetsTheOpenSegment()
        OpenPair()
        Key("Alt+Home")
        Click("Clear References")
        Assert.Equal("", Pres().Tags("{FusionTagCurrentSlide}"))
        Assert.Equal("", Pres().Tags("{FusionTagCurrentShape}"))
    End Sub

    ''' <summary>
    ''' Selecting three characters inside the markers and typing nothing breaks them. Fix
    ''' Presentation removes the leftovers, so two spaces remain between the sentences. It empties
    ''' the current-slide tag and reports what it fixed.
    ''' </summary>
    <Fact> Public Sub FixPresentation_RemovesBrokenMarkers()
        OpenPair()
        Key("Alt+Home")
        Host("select", "1 22 3")
        Host("type")
        Click("Fix Presentation")
        Assert.Equal("Hello world.  This is a test.", Box())
        Assert.Equal("", Pres().Tags("{FusionTagCurrentSlide}"))
        Assert.StartsWith("Fusion found and fixed", Kit.Shown.Last())
    End Sub

    ''' <summary>
    ''' Fusion's SaveAsText, run while a segment is open, writes each shape's plain source text, the
    ''' notes and the four cells as UTF-16 lines. The open segment still closes normally afterwards,
    ''' and no message is shown.
    ''' </summary>
    <Fact> Public Sub SaveAsText_WritesEveryTextAsUtf16_DuringATranslation()
        OpenPair()
        Key("Alt+Home")
        Dim txt As String = IO.Path.Combine(dir, "deck.txt")
        Assert.True(Fusion.Server.SaveAsText(deck, txt))
        Assert.Equal({"Hello world. This is a test.", "Speaker notes here.", "One cell.", "Two cell.", "Three cell.", "Four cell."},
                     IO.File.ReadAllLines(txt, Text.Encoding.Unicode).Where(Function(l) l <> ""))
        Fusion.Server.CloseOpenSegmentPP("Salut.")
        Key("Alt+End")
        Assert.Equal("Salut. This is a test.", Box())
        Assert.Empty(Kit.Shown)
        Assert.Contains("CloseSegment(Hello world.|Salut.|deck.pptx|False)", Fusion.Server.Received)
    End Sub

    ''' <summary>
    ''' While shortcuts are disabled, PressShortcut returns False and nothing reaches Fusion. After
    ''' activation, the same keys send Companion.
    ''' </summary>
    <Fact> Public Sub DisableAndActivateShortcuts()
        OpenPair()
        Click("Disable Shortcuts")
        Assert.False(addin.PressShortcut("Ctrl+Shift+O"))
        Click("Activate Shortcuts")
        Key("Ctrl+Shift+O")
        Assert.Equal({"Companion()"}, Fusion.Server.Received)
    End Sub

    ''' <summary>
    ''' Closing deck.pptx drops the pair, so Alt+Home is refused and nothing is opened.
    ''' </summary>
    <Fact> Public Sub ClosingTheSourceDropsThePair()
        OpenPair()
        Host("close", "deck.pptx")
        Key("Alt+Home")
        Assert.StartsWith("The target presentation has been closed.", Kit.Shown.Single())
        Assert.Empty(Opened())
    End Sub

    ''' <summary>
    ''' Closing the original through its own Close while another deck is active drops the pair the
    ''' same way.
    ''' </summary>
    <Fact> Public Sub ClosingTheSourceWhileAnotherIsActiveDropsThePair()
        OpenPair()
        Host("new", IO.Path.Combine(dir, "other.pptx"))
        Pres("deck.pptx").Close()
        Key("Alt+Home")
        Assert.StartsWith("The target presentation has been closed.", Kit.Shown.Single())
        Assert.Empty(Opened())
    End Sub

    ''' <summary>
    ''' Substring(14, Length - 20) strips "OpenSegmentPP(" (14 characters) and "|True)" (6). Six
    ''' segments come from the start plus five Alt+Down presses. "Mr.", "Dr." and "e.g." do not end
    ''' a sentence. "item 1." is kept with "Done!". A closing quote stays with its sentence, and
    ''' "3.5" is not a break. "approx." followed by a lower-case word does not end one.
    ''' </summary>
    <Fact> Public Sub Segmentation_AbbreviationsOrdinalsExtendCharactersAndExceptLower()
        Pres("deck.pptx").Slides(1).Shapes(1).TextFrame.TextRange.Text = "Mr. Smith met Dr. Who, e.g. at home. See item 1. Done! Really? ""Yes."" Then 3.5 percent. Call me approx. at noon."
        Host("save")
        OpenPair()
        Key("Alt+Home")
        For i As Integer = 1 To 5
            Key("Alt+Down")
        Next
        Assert.Equal({"Mr. Smith met Dr. Who, e.g. at home.", "See item 1. Done!", "Really?", """Yes.""", "Then 3.5 percent.", "Call me approx. at noon."},
                     Opened().Select(Function(c) c.Substring(14, c.Length - 20)))
    End Sub

    ''' <summary>
    ''' Both boxes of the group open separately. The "^" cell is merged into the cell above it, so
    ''' the table gives three segments, not four. Cell (2,1) lies in the merged area and shows the
    ''' pretranslated "En haut.".
    ''' </summary>
    <Fact> Public Sub GroupsAndTables_EachItemAndMergedCellOnce()
        Dim other As String = IO.Path.Combine(dir, "group.pptx")
        Host("new", other)
        Host("addbox", "Alpha one.")
        Host("addbox", "Beta two.")
        Host("group", "1 2")
        Host("addtable", "2 2 Top left.|Top right.|^|Bottom right.")
        Host("save")
        Fusion.Server.Store("Top left.", "En haut.")
        OpenPair(other)
        Key("Alt+Home")
        For i As Integer = 1 To 5
            Key("Alt+Down")
        Next
        Assert.Equal({"Alpha one.", "Beta two.", "Top left.", "Top right.", "Bottom right."},
                     Opened().Select(Function(c) c.Substring(14, c.Length - 20)))
        Dim table As Object = Pres("group_(FusionTranslation).pptx").Slides(1).Shapes(2).Table
        Assert.Equal("En haut.", table.Cell(2, 1).Shape.TextFrame.TextRange.Text)
        Assert.Contains("(SlideShape_3_r1_c1,1,1,[<1,1,1,1,100>])", Pres("group_(FusionTranslation).pptx").Slides(1).Tags("{FusionTagSlideMappingInfo}"))
    End Sub

    ''' <summary>
    ''' From the first sentence, two Alt+Down presses reach the notes. The translation replaces the
    ''' notes placeholder text in the copy, and the name sent with it is the original deck's.
    ''' </summary>
    <Fact> Public Sub Notes_TranslatedInPlace()
        OpenPair()
        Key("Alt+Home")
        Key("Alt+Down")
        Key("Alt+Down")
        Fusion.Server.CloseOpenSegmentPP("Notes de l'orateur.")
        Key("Alt+End")
        Assert.Equal("Notes de l'orateur.", Pres().Slides(1).NotesPage(1).Shapes.Placeholders(2).TextFrame.TextRange.Text)
        Assert.Contains("CloseSegment(Speaker notes here.|Notes de l'orateur.|deck.pptx|False)", Fusion.Server.Received)
    End Sub

    ''' <summary>
    ''' The table slide gets notes, and Pretranslate runs without a pair. Selecting those notes on
    ''' slide 2 and pressing Alt+Home reopens them with source, score 100 and target.
    ''' </summary>
    <Fact> Public Sub Notes_PretranslatedAfterATable_ReopenWithTheirSource()
        Host("notes", "Table notes.")
        Host("save")
        Fusion.Server.Store("Table notes.", "Notes du tableau.")
        Click("Pretranslate")
        Host("slide", "2")
        Host("select", "notes 1 0")
        Key("Alt+Home")
        Assert.Equal("{0>Table notes.<}100{>Notes du tableau.<0}", Pres().Slides(2).NotesPage(1).Shapes.Placeholders(2).TextFrame.TextRange.Text)
    End Sub

    ''' <summary>
    ''' With SkipNotes set, the walk goes from the second sentence straight to the first table cell.
    ''' </summary>
    <Fact> Public Sub Notes_SkippedWhenFusionSaysSo()
        Fusion.Server.SkipNotes = True
        OpenPair()
        Key("Alt+Home")
        Key("Alt+Down")
        Key("Alt+Down")
        Assert.Equal({"OpenSegmentPP(Hello world.|True)", "OpenSegmentPP(This is a test.|True)", "OpenSegmentPP(One cell.|True)"}, Opened())
    End Sub

    ''' <summary>
    ''' Refusals, in order: no pair; Fusion stopped, so no copy is written; Alt+End with nothing
    ''' open; a second Alt+Home; and Fusion stopped after Shift+Alt+End closed the segment. Only the
    ''' one Alt+Home that succeeded reached Fusion.
    ''' </summary>
    <Fact> Public Sub Refusals_NoPairNoFusionSegmentOpenOrNone()
        Key("Alt+Home")
        Assert.StartsWith("The target presentation has been closed.", Kit.Shown.Last())
        Fusion.Server.Running = False
        Kit.NextFile = deck
        Key("Alt+P")
        Assert.StartsWith("Fusion is not runnning!", Kit.Shown.Last())
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, Copy)))
        Fusion.Server.Running = True
        OpenPair()
        Key("Alt+End")
        Assert.StartsWith("No segment is open", Kit.Shown.Last())
        Key("Alt+Home")
        Key("Alt+Home")
        Assert.Equal("A segment is already open! Please close the segment first.", Kit.Shown.Last())
        Key("Shift+Alt+End")
        Fusion.Server.Running = False
        Key("Alt+Home")
        Assert.StartsWith("Fusion is not runnning!", Kit.Shown.Last())
        Assert.Single(Opened())
    End Sub

End Class
