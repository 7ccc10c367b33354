' Stand-in for the Fusion translation server (COM ProgId "Fusion.Server"). It does the server's
' real work in memory: a translation memory that stores the pairs it is given and finds exact and
' fuzzy matches with a score, word counts and settings; and the translator's side: closing the
' open segment with a translation calls the add-in's Ext_* members back, as Fusion does.
' Every CreateObject/GetObject makes a new instance, so all state is Shared, like one running
' server. The members every add-in calls stand here, each add-in's own in the Server.<Part>.vb files.
Imports System.Runtime.InteropServices

<ComVisible(True)>
<ProgId("Fusion.Server")>
Partial Public Class Server

    ''' <summary>False: the server is not running, and creating it fails as COM would.</summary>
    Public Shared Running As Boolean = True

    ''' <summary>The add-in that Fusion calls back (the connected AddinModule).</summary>
    Public Shared Client As Object

    ''' <summary>Every call the server received, as "Name(arg|arg|…)", oldest first.</summary>
    Public Shared ReadOnly Received As New List(Of String)

    ''' <summary>The translation memory: source → target.</summary>
    Public Shared ReadOnly Memory As New Dictionary(Of String, String)

    ''' <summary>Lowest fuzzy score that still counts as a match.</summary>
    Public Shared FuzzyThreshold As Integer = 50

    ''' <summary>Not running: error 429, as GetObject/CreateObject give when COM can't create the server.</summary>
    Public Sub New()
        If Not Running Then Err.Raise(429, , "Fusion is not running.")
    End Sub

    ''' <summary>Forgets everything: memory, calls, settings of each part.</summary>
    Public Shared Sub Reset()
        Running = True
        Client = Nothing
        Received.Clear()
        Memory.Clear()
        FuzzyThreshold = 50
        ResetCommon()
    End Sub

    Protected Shared Sub Record(ByVal name As String, ByVal ParamArray args() As Object)
        Received.Add(name & "(" & String.Join("|", args.Select(Function(a) CStr(If(a, "")))) & ")")
    End Sub

    ''' <summary>True when a call of that name was received.</summary>
    Public Shared Function WasCalled(ByVal name As String) As Boolean
        Return Received.Any(Function(r) r.StartsWith(name & "("))
    End Function

    ''' <summary>Stores a pair; an empty source is not stored.</summary>
    Public Shared Sub Store(ByVal source As String, ByVal target As String)
        If String.IsNullOrEmpty(source) Then Return
        Memory(source) = target
    End Sub

    ''' <summary>The best translation for source: 100 for an exact match, else the similarity
    ''' (0-99) of the closest stored source when it reaches FuzzyThreshold; "" and 0 when none.</summary>
    Public Shared Function Lookup(ByVal source As String, ByRef score As Integer) As String
        score = 0
        If String.IsNullOrEmpty(source) Then Return ""
        Dim found As String = Nothing
        If Memory.TryGetValue(source, found) Then
            score = 100
            Return found
        End If
        found = ""
        For Each pair In Memory
            Dim s As Integer = Math.Min(99, Similarity(source, pair.Key))
            If s >= FuzzyThreshold AndAlso s > score Then
                score = s
                found = pair.Value
            End If
        Next
        Return found
    End Function

    ''' <summary>Percent likeness of two texts, from their edit distance.</summary>
    Public Shared Function Similarity(ByVal a As String, ByVal b As String) As Integer
        Dim n As Integer = a.Length, m As Integer = b.Length
        If n = 0 OrElse m = 0 Then Return 0
        Dim prev(m) As Integer, cur(m) As Integer
        For j As Integer = 0 To m : prev(j) = j : Next
        For i As Integer = 1 To n
            cur(0) = i
            For j As Integer = 1 To m
                Dim cost As Integer = If(a(i - 1) = b(j - 1), 0, 1)
                cur(j) = Math.Min(Math.Min(prev(j) + 1, cur(j - 1) + 1), prev(j - 1) + cost)
            Next
            Dim t = prev : prev = cur : cur = t
        Next
        Return CInt(Math.Floor(100 * (1 - prev(m) / Math.Max(n, m))))
    End Function

    ''' <summary>Words in a text: runs of letters or digits.</summary>
    Public Shared Function Words(ByVal text As String) As Integer
        If String.IsNullOrEmpty(text) Then Return 0
        Return System.Text.RegularExpressions.Regex.Matches(text, "[\p{L}\p{N}]+(['’\-][\p{L}\p{N}]+)*").Count
    End Function

    ' ---- members every add-in calls ----

    ''' <summary>The source of the segment open in Fusion's editor; Nothing (Excel: "") when none.</summary>
    Public Shared OpenSource As String
    ''' <summary>The file of the running analyse/pretranslate/cleanup batch, and the name its
    ''' result is saved as (Nothing: none).</summary>
    Public Shared BatchFile As String, BatchSaveAs As String
    ''' <summary>Save-as file of the next pretranslate / cleanup; Nothing: a name beside the source.</summary>
    Public Shared SaveAsName As String
    ''' <summary>The locale the batches run in.</summary>
    Public Shared Lcid As Integer = 1033
    ''' <summary>Cleanup options.</summary>
    Public Shared UseColors As Boolean, KeepSource As Boolean, SourceBreak As Boolean, TargetBreak As Boolean
    ''' <summary>What the batches produced: the analysed segments, their words (and those with an
    ''' exact match), and each completed batch.</summary>
    Public Shared ReadOnly Analysed As New List(Of String)
    Public Shared AnalysedWords As Integer, AnalysedExactWords As Integer
    Public Shared ReadOnly Completed As New List(Of String)
    ''' <summary>Word counts by label from the last CountWords.</summary>
    Public Shared ReadOnly WordCounts As New Dictionary(Of String, Integer)

    ''' <summary>Segmentation rules Fusion hands out for a language.</summary>
    Public Class SegmentationRules
        ''' <summary>Sentence delimiters, one character each.</summary>
        Public Delimiters As String = ".!?"
        ''' <summary>Characters that may follow a delimiter and still belong to the sentence.</summary>
        Public ExtendChars As String = """')]"
        ''' <summary>Words that a "." after them does not end a sentence (without that ".").</summary>
        Public Abbreviations As New List(Of String) From {"Mr", "Mrs", "Ms", "Dr", "No", "e.g", "i.e", "etc", "vs"}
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

    Private Shared Sub ResetCommon()
        OpenSource = Nothing
        BatchFile = Nothing : BatchSaveAs = Nothing : SaveAsName = Nothing : Lcid = 1033
        UseColors = False : KeepSource = False : SourceBreak = False : TargetBreak = False
        Analysed.Clear() : AnalysedWords = 0 : AnalysedExactWords = 0
        Completed.Clear()
        WordCounts.Clear()
        Segmentation = New SegmentationRules
    End Sub

    ''' <summary>A segment is worth translating when it holds a letter.</summary>
    Public Function IsSegmentValid(ByVal text As Object) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(CStr(If(text, "")), "\p{L}")
    End Function

    ''' <summary>abbrevs: CR-separated. delims: one LF-separated entry per delimiter:
    ''' "#", the delimiter, six flags (space after, abbreviations, except before upper / lower /
    ''' symbol / number), a filler, its extend characters, ";".</summary>
    Public Sub GetSegmentationOptions(ByVal lcid As Integer, ByRef abbrevs As String, ByRef delims As String, ByRef ordinalNumbers As Boolean,
                                      ByRef exceptRange As Boolean, ByRef startRange As Integer, ByRef endRange As Integer,
                                      ByRef ignoreDots As Boolean, ByRef withoutLetters As Boolean, ByRef numbersOnly As Boolean,
                                      ByRef targetLang As Integer)
        Dim s = Segmentation
        abbrevs = String.Join(vbCr, s.Abbreviations)
        delims = String.Join(vbLf, s.Delimiters.Select(Function(d) "#" & d & "1" & If(d = "."c, "1010", "0000") & "00" & s.ExtendChars & ";"))
        ordinalNumbers = s.OrdinalNumbers
        exceptRange = s.ExceptRange
        startRange = s.StartRange
        endRange = s.EndRange
        ignoreDots = s.IgnoreDots
        withoutLetters = s.WithoutLetters
        numbersOnly = s.NumbersOnly
        targetLang = s.TargetLanguage
    End Sub

    Public Sub Companion()
        Record("Companion")
    End Sub

    Public Sub Preferences(ByVal page As Integer)
        Record("Preferences", page)
    End Sub

    Public Sub SearchInCompanion(ByVal text As String)
        Record("SearchInCompanion", text)
    End Sub

    Public Sub CountWords(ByVal docName As String, ByVal host As Integer)
        Record("CountWords", docName, host)
        WordCounts.Clear()
    End Sub

    Public Sub SetCountWord(ByVal label As String, ByVal count As Integer, ByVal host As Integer)
        Record("SetCountWord", label, count, host)
        WordCounts(label) = count
    End Sub

    Public Sub GetAnalyseOptions(ByRef fileName As String, ByRef lcid As Integer)
        fileName = BatchFile : lcid = Server.Lcid
    End Sub

    Public Sub GetTranslateOptions(ByRef fileName As String, ByRef saveAsFileName As String, ByRef lcid As Integer)
        fileName = BatchFile : saveAsFileName = If(BatchSaveAs, "") : lcid = Server.Lcid
    End Sub

    Public Sub GetCleanUpOptions(ByRef fileName As String, ByRef saveAsFileName As String, ByRef lcid As Integer, ByRef aUseColors As Boolean,
                                 ByRef aKeepSource As Boolean, ByRef aSourceBreak As Boolean, ByRef aTargetBreak As Boolean)
        fileName = BatchFile : saveAsFileName = If(BatchSaveAs, "") : lcid = Server.Lcid
        aUseColors = UseColors : aKeepSource = KeepSource : aSourceBreak = SourceBreak : aTargetBreak = TargetBreak
    End Sub

    ''' <summary>One segment of a batch. 1 analyse: counts its words (and those with an exact
    ''' match); 2 pretranslate: the memory's best match and score; 3 cleanup: the pair is stored.</summary>
    Public Sub ProcessSegment(ByVal process As Integer, ByVal current As Integer, ByVal total As Integer, ByVal source As String,
                              ByRef translation As String, ByRef score As Integer, ByVal lcid As Integer,
                              ByRef cancel As Boolean, ByRef canClean As Boolean)
        Record("ProcessSegment", process, current, total, source, If(process = 3, translation, ""))
        cancel = False
        Select Case process
            Case 1
                Dim s As Integer
                Lookup(source, s)
                Analysed.Add(source)
                AnalysedWords += Words(source)
                If s = 100 Then AnalysedExactWords += Words(source)
            Case 2
                translation = Lookup(source, score)
            Case 3
                If Not String.IsNullOrEmpty(translation) Then Store(source, translation)
                canClean = True
        End Select
    End Sub

    ''' <summary>End of a batch: 1 analyse, 2 pretranslate, 3 cleanup.</summary>
    Public Sub ProcessComplete(ByVal process As Integer, ByVal success As Boolean, ByVal errorCode As Integer, ByVal message As String)
        Record("ProcessComplete", process, success, errorCode, message)
        Completed.Add(process & If(success, " done", " failed: " & message))
        BatchFile = Nothing
    End Sub

End Class
