' Stand-in for the Fusion translation server: the members the PowerPoint add-in calls
' (segmentation options, segment validity, open/close segment against the translation memory,
' the analyse/pretranslate/cleanup batches and their options) and the translator's side of it
' (closing the open segment with a translation, picking a Companion entry), which call the
' add-in's Ext_* members back as Fusion does.
Partial Public Class Server

    ''' <summary>Segmentation rules Fusion hands out for a language.</summary>
    Public Class SegmentationRules
        ''' <summary>Sentence delimiters, one character each.</summary>
        Public Delimiters As String = ".!?"
        ''' <summary>Characters that may follow a delimiter and still belong to the sentence.</summary>
        Public ExtendChars As String = """')]"
        ''' <summary>Words that a "." after them does not end a sentence (without that ".").</summary>
        Public Abbreviations As New List(Of String) From {"Mr", "Mrs", "Dr", "e.g", "i.e", "etc", "vs"}
        ''' <summary>A number before "." is an ordinal ("1. Item"), not a sentence end.</summary>
        Public OrdinalNumbers As Boolean = True
        Public ExceptRange As Boolean
        Public StartRange As Integer = 1
        Public EndRange As Integer = 10
        Public IgnoreDots As Boolean
        Public WithoutLetters As Boolean
        Public NumbersOnly As Boolean
        Public TargetLanguage As Integer = 1036
    End Class

    Public Shared Segmentation As New SegmentationRules
    ''' <summary>The "skip notes" option of the PowerPoint profile.</summary>
    Public Shared SkipNotes As Boolean
    ''' <summary>The file a cleaned presentation is saved as; empty: the source's name with
    ''' "_(Clean)" before its extension.</summary>
    Public Shared SaveAsName As String = ""
    ''' <summary>The source of the segment open in Fusion; Nothing when none is open.</summary>
    Public Shared OpenSource As String
    ''' <summary>The file of the running analyse/pretranslate/cleanup batch.</summary>
    Public Shared BatchFile As String
    ''' <summary>Words analysed, and of them the words with an exact match in memory.</summary>
    Public Shared AnalysedWords As Integer
    Public Shared AnalysedExactWords As Integer

    Public Shared Sub ResetPowerPoint()
        Segmentation = New SegmentationRules
        SkipNotes = False
        SaveAsName = ""
        OpenSource = Nothing
        BatchFile = Nothing
        AnalysedWords = 0
        AnalysedExactWords = 0
    End Sub

    Public Sub GetPPTSkipNotes(ByRef skip As Boolean)
        skip = SkipNotes
    End Sub

    ''' <summary>abbrev: CR-separated. list: one LF-separated line per delimiter,
    ''' "#" delimiter, six flags (space after, abbreviations, except before upper / lower / symbol /
    ''' number), its extend characters, ";".</summary>
    Public Sub GetSegmentationOptions(ByVal LCID As Integer, ByRef abbrev As String, ByRef list As String, ByRef ordinal As Boolean,
                                      ByRef exceptRange As Boolean, ByRef startRange As Integer, ByRef endRange As Integer,
                                      ByRef ignoreDots As Boolean, ByRef withoutLetters As Boolean, ByRef numbersOnly As Boolean,
                                      ByRef targetLang As Integer)
        Dim s = Segmentation
        abbrev = String.Join(vbCr, s.Abbreviations)
        list = String.Join(vbLf, s.Delimiters.Select(Function(d) "#" & d & "1" & If(d = "."c, "1010", "0000") & "0" & s.ExtendChars & ";"))
        ordinal = s.OrdinalNumbers
        exceptRange = s.ExceptRange
        startRange = s.StartRange
        endRange = s.EndRange
        ignoreDots = s.IgnoreDots
        withoutLetters = s.WithoutLetters
        numbersOnly = s.NumbersOnly
        targetLang = s.TargetLanguage
    End Sub

    ''' <summary>A segment is worth translating when it has a letter in it.</summary>
    Public Function IsSegmentValid(ByVal text As String) As Boolean
        Return text IsNot Nothing AndAlso text.Any(AddressOf Char.IsLetter)
    End Function

    ''' <summary>Opens a segment in Fusion; with getTranslation, the memory's best match and its score.</summary>
    Public Sub OpenSegmentPP(ByVal text As String, ByRef translation As String, ByRef score As Integer, ByRef fullCount As Integer,
                             ByVal getTranslation As Boolean, ByVal hwnd As Integer)
        Record("OpenSegmentPP", text, getTranslation)
        OpenSource = text
        fullCount = Words(text)
        score = 0
        translation = If(getTranslation, Lookup(text, score), "")
    End Sub

    Public Sub OpenSegment(ByVal source As String, ByVal target As String, ByVal score As Integer, ByRef fullCount As Integer,
                           ByVal getTranslation As Boolean, ByVal hwnd As Integer)
        Record("OpenSegment", source, target, score)
        OpenSource = source
        fullCount = Words(source)
    End Sub

    ''' <summary>Closes the open segment: the pair goes into the memory.</summary>
    Public Sub CloseSegment(ByVal source As String, ByVal target As String, ByVal docName As String, ByVal isNew As Boolean)
        Record("CloseSegment", source, target, docName, isNew)
        Store(source, target)
        OpenSource = Nothing
    End Sub

    Public Sub Companion()
        Record("Companion")
    End Sub

    Public Sub Preferences(ByVal fromApp As Integer)
        Record("Preferences", fromApp)
    End Sub

    Public Sub SearchInCompanion(ByVal text As String)
        Record("SearchInCompanion", text)
    End Sub

    ' ---- batches: the request, then Fusion calls the add-in back, which pulls its options,
    ' ---- sends each segment and reports the end.

    Public Sub AnalysePP(ByVal fullName As String, ByVal hwnd As Integer)
        Record("AnalysePP", fullName)
        BatchFile = fullName
        AnalysedWords = 0
        AnalysedExactWords = 0
        Client.Ext_FusionAnalyse()
    End Sub

    Public Sub PreTranslatePP(ByVal fullName As String, ByVal hwnd As Integer)
        Record("PreTranslatePP", fullName)
        BatchFile = fullName
        Client.Ext_FusionTranslate()
    End Sub

    Public Sub CleanupPP(ByVal presentation As Object, ByVal hwnd As Integer)
        BatchFile = presentation.FullName
        Record("CleanupPP", BatchFile)
        Client.Ext_FusionCleanup()
    End Sub

    Public Sub GetAnalyseOptions(ByRef fileName As String, ByRef LCID As Integer)
        fileName = BatchFile
        LCID = 0
    End Sub

    Public Sub GetTranslateOptions(ByRef fileName As String, ByRef saveAs As String, ByRef LCID As Integer)
        fileName = BatchFile
        saveAs = ""
        LCID = 0
    End Sub

    Public Sub GetCleanupOptions(ByRef fileName As String, ByRef saveAs As String, ByRef LCID As Integer, ByRef useColours As Boolean,
                                 ByRef keepSource As Boolean, ByRef sourceBreak As Boolean, ByRef targetBreak As Boolean)
        fileName = BatchFile
        saveAs = SaveAsName
        If saveAs = "" Then
            Dim source As String = fileName.Replace("_(FusionTranslation)", "")
            saveAs = IO.Path.Combine(IO.Path.GetDirectoryName(source), IO.Path.GetFileNameWithoutExtension(source) & "_(Clean)" & IO.Path.GetExtension(source))
        End If
        LCID = 0
        useColours = False
        keepSource = False
        sourceBreak = False
        targetBreak = False
    End Sub

    ''' <summary>One segment of a batch. 1 analyse: counts its words (and those with an exact
    ''' match); 2 pretranslate: the memory's best match and score; 3 cleanup: the pair is stored.</summary>
    Public Sub ProcessSegment(ByVal type As Integer, ByVal current As Integer, ByVal total As Integer, ByVal source As String,
                              ByRef translation As String, ByRef score As Integer, ByVal LCID As Integer,
                              ByRef cancel As Boolean, ByRef canClean As Boolean)
        Record("ProcessSegment", type, current, total, source, If(type = 3, translation, ""))
        Select Case type
            Case 1
                Dim s As Integer
                Lookup(source, s)
                AnalysedWords += Words(source)
                If s = 100 Then AnalysedExactWords += Words(source)
            Case 2
                translation = Lookup(source, score)
            Case 3
                If Not String.IsNullOrEmpty(translation) Then Store(source, translation)
                canClean = True
        End Select
    End Sub

    Public Sub ProcessComplete(ByVal type As Integer, ByVal success As Boolean, ByVal errCode As Integer, ByVal message As String)
        Record("ProcessComplete", type, success, errCode, message)
        BatchFile = Nothing
    End Sub

    ' ---- the translator's side in Fusion ----

    ''' <summary>The translator closes the segment open in Fusion with a translation: the pair is
    ''' stored and the translation sent to the document's open segment.</summary>
    Public Shared Sub CloseOpenSegmentPP(ByVal translation As String)
        If OpenSource Is Nothing Then Throw New InvalidOperationException("No segment is open in Fusion.")
        Dim source As String = OpenSource
        Store(source, translation)
        OpenSource = Nothing
        Client.Ext_ReplaceFromCompanion(source, translation, False, 100)
    End Sub

    ''' <summary>The translator picks an entry in the Companion: a whole translation with its score,
    ''' or (isExpression) a term to replace inside the target.</summary>
    Public Shared Sub ReplaceFromCompanion(ByVal source As String, ByVal target As String, ByVal isExpression As Boolean, ByVal score As Integer)
        Client.Ext_ReplaceFromCompanion(source, target, isExpression, score)
    End Sub

    ''' <summary>Fusion asks the add-in for a plain-text export of a presentation.</summary>
    Public Shared Function SaveAsText(ByVal sourceFile As String, ByVal targetFile As String) As Boolean
        Return Client.Ext_SaveAsText(sourceFile, targetFile)
    End Function

End Class
