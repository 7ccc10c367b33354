' Stand-in for the Fusion server's Excel surface: the members FusionExcelAddin calls late bound
' (open/process/cleanup a cell, batch analyse/pretranslate/cleanup with their options, word
' counts, settings) and the translator's side, which closes the open segment with a translation
' and calls the add-in back (Ext_CloseCellFusion / Ext_CloseChartFusion / Ext_CloseTBoxFusion),
' as Fusion does.
Partial Public Class Server

    ' Text boxes and comments come back as HTML: the add-in cuts off the first 42 and the last 7
    ' characters before it reads the <FONT>/<B>/<I>/<U> runs and the <br> line breaks.
    Public Const TBoxHead As String = "<!DOCTYPE HTML><HTML><HEAD></HEAD><BODY>" & vbCrLf
    Public Const TBoxTail As String = "</BODY>"

    ''' <summary>The segment open in Fusion's editor; OpenKind -1 = none, else the add-in's
    ''' openType (0 cell, 1 chart, 2 text box, 3 comment).</summary>
    Public Shared OpenKind As Integer = -1
    Public Shared OpenTarget As String = ""
    Public Shared OpenMapping As String = ""
    Public Shared OpenBook As String = ""

    ''' <summary>Settings the add-in reads: skip hidden content; show the pair side by side
    ''' (False: the target maximized); the locale; the suffix of the cleaned book's name.</summary>
    Public Shared SkipHidden As Boolean = False
    Public Shared SideBySide As Boolean = True
    Public Shared CleanSuffix As String = "_clean"

    Public Shared Sub ResetExcel()
        Reset()
        OpenKind = -1 : OpenSource = "" : OpenTarget = "" : OpenMapping = "" : OpenBook = ""
        SkipHidden = False : SideBySide = True : CleanSuffix = "_clean"
        PretranslateMin = 70
    End Sub

    ' ---- called by the add-in ----

    Public Sub OpenCell(ByVal source As String, ByVal target As String, ByVal mapping As String, ByVal bookName As String,
                        ByVal openType As Integer, ByVal ctl As Integer, ByVal getMatch As Boolean, ByVal hwnd As Object)
        Record("OpenCell", source, target, mapping, bookName, openType)
        OpenSource = source : OpenMapping = If(mapping, "")
        OpenBook = bookName : OpenKind = openType
        ' Fusion's editor holds the target given (a chart: its texts, one a line) or, with getMatch,
        ' the memory's match (exact or fuzzy) of each text that has one.
        Dim sources As String() = If(openType = 1, ChartLines(source), {source})
        Dim targets As String() = If(openType = 1, ChartLines(target), {If(target, "")})
        If getMatch Then
            For i As Integer = 0 To Math.Min(sources.Length, targets.Length) - 1
                Dim score As Integer, found As String = Lookup(sources(i), score)
                If score > 0 Then targets(i) = found
            Next
        End If
        OpenTarget = String.Join(vbLf, targets)
    End Sub

    ''' <summary>The user closes the open segment from Excel: Fusion closes it with what its
    ''' editor holds and calls the add-in back.</summary>
    Public Sub CloseCell()
        Record("CloseCell")
        If OpenKind < 0 Then Return
        Translate(OpenTarget, "")
    End Sub

    ''' <summary>Batch step: ctl 1 analyses (records only), ctl 2 pretranslates from memory
    ''' (no match: the source itself), in the form the add-in's close routine takes.</summary>
    Public Sub ProcessCell(ByVal source As String, ByRef translation As String, ByRef mapping As String,
                           ByVal openType As Integer, ByVal ctl As Integer, ByVal hwnd As Object, ByVal cur As Object,
                           ByVal tot As Object, ByVal lcid As Object, ByRef isCancel As Boolean)
        Record("ProcessCell", source, openType, ctl)
        isCancel = False
        If ctl <> 2 Then Return
        Dim found As String
        If openType = 1 Then
            found = String.Join(vbLf, ChartLines(source).Select(Function(l) Pretranslation(l)))
        Else
            found = Pretranslation(source)
        End If
        mapping = MappingOf(If(openType = 1, ChartLines(source).FirstOrDefault(Function(l) l <> ""), source))
        translation = If(openType >= 2, TBoxHead & Replace(found, vbLf, "<br>") & TBoxTail, found)
    End Sub

    ''' <summary>Cleanup step: Fusion learns the final pairs (a chart's texts one by one).</summary>
    Public Sub CleanupCell(ByVal cur As Object, ByVal tot As Object, ByVal openType As Integer, ByVal source As String,
                           ByVal target As String, ByVal mapping As String, ByRef canClean As Boolean, ByRef isCancel As Boolean)
        Record("CleanupCell", source, target, mapping, openType)
        Dim sources As String() = If(openType = 1, ChartLines(source), {source})
        Dim targets As String() = If(openType = 1, ChartLines(target), {target})
        For i As Integer = 0 To Math.Min(sources.Length, targets.Length) - 1
            If Not String.IsNullOrEmpty(targets(i)) AndAlso targets(i) <> sources(i) Then Store(sources(i), targets(i))
        Next
        canClean = True
        isCancel = False
    End Sub

    Public Sub AnalyseXL(ByVal fileName As String, ByVal hwnd As Object)
        Record("AnalyseXL", fileName)
        StartBatch(fileName)
        Client.Ext_FusionAnalyse()
    End Sub

    Public Sub PreTranslateXL(ByVal fileName As String, ByVal hwnd As Object)
        Record("PreTranslateXL", fileName)
        StartBatch(fileName)
        Client.Ext_FusionTranslate()
    End Sub

    Public Sub CleanupXL(ByVal fileName As String, ByVal hwnd As Object)
        Record("CleanupXL", fileName)
        StartBatch(fileName)
        Client.Ext_FusionCleanup()
    End Sub

    Public Sub GetExcelCleanUpOptions(ByRef fileName As String, ByRef saveAsName As String)
        fileName = BatchFile : saveAsName = BatchSaveAs
    End Sub

    Public Sub isExcelSkipHidden(ByRef skip As Boolean)
        skip = SkipHidden
    End Sub

    Public Sub GetExcelDisplayOptions(ByRef userWantsPair As Boolean)
        userWantsPair = SideBySide
    End Sub

    Public Sub GetWordCount(ByVal text As String, ByVal index As Integer, ByRef count As Integer)
        count = Words(text)
    End Sub

    ' ---- the translator's side ----

    ''' <summary>The translator closes the open segment with a translation: Fusion stores the pair
    ''' and calls the add-in back, for a cell with the direction of the next cell to open
    ''' ("" = none). A chart takes one line per text; given fewer lines, they fill the chart's
    ''' non-empty texts in order. A text box or comment gets the text as HTML (tags kept,
    ''' line feeds as &lt;br&gt;).</summary>
    Public Shared Sub Translate(ByVal translation As String, Optional ByVal dir As String = "down")
        If OpenKind < 0 Then Throw New InvalidOperationException("No segment is open in Fusion.")
        Dim kind As Integer = OpenKind, source As String = OpenSource
        Dim result As String = translation
        If kind = 1 Then
            Dim lines As String() = ChartLines(source)
            Dim given As String() = translation.Replace(vbCr, "").Split(CChar(vbLf))
            Dim k As Integer = 0
            For i As Integer = 0 To lines.Length - 1
                If given.Length >= lines.Length Then
                    lines(i) = given(i)
                ElseIf lines(i) <> "" AndAlso k < given.Length Then
                    lines(i) = given(k) : k += 1
                End If
            Next
            result = String.Join(vbLf, lines)
            ' Fusion keeps each text of the chart as its own unit.
            Dim sources As String() = ChartLines(source)
            For i As Integer = 0 To sources.Length - 1
                Store(sources(i), lines(i))
            Next
            source = sources.FirstOrDefault(Function(l) l <> "")
        Else
            Store(source, result)
        End If
        Dim mapping As String = MappingOf(source)
        OpenKind = -1
        Select Case kind
            Case 0 : Client.Ext_CloseCellFusion(result, dir, mapping)
            Case 1 : Client.Ext_CloseChartFusion(result, mapping)
            Case Else : Client.Ext_CloseTBoxFusion(TBoxHead & Replace(result, vbLf, "<br>") & TBoxTail, mapping)
        End Select
    End Sub

    ''' <summary>The translator moves to the next cell in a direction, leaving the open one.</summary>
    Public Shared Sub NextCell(ByVal dir As String)
        OpenKind = -1
        Client.Ext_OpenNextCellFusion(dir)
    End Sub

    ''' <summary>The translator restores the source of the open segment.</summary>
    Public Shared Sub RestoreSource()
        OpenKind = -1
        Client.Ext_RestoreSource()
    End Sub

    Public Shared Sub DisplayBookPair()
        Client.Ext_DisplayBookPair()
    End Sub

    ''' <summary>Fusion asks for a book's texts as a UTF-16 text file.</summary>
    Public Shared Function SaveAsText(ByVal sourceFile As String, ByVal targetFile As String, ByVal importHidden As Boolean) As Boolean
        Return CBool(Client.Ext_SaveAsText(sourceFile, targetFile, importHidden))
    End Function

    ' ---- helpers ----

    ''' <summary>Lowest match score a pretranslation takes from the memory.</summary>
    Public Shared PretranslateMin As Integer = 70

    ''' <summary>The memory's translation of a text for pretranslation; without a good enough
    ''' match, the text itself.</summary>
    Private Shared Function Pretranslation(ByVal source As String) As String
        Dim score As Integer
        Dim found As String = Lookup(source, score)
        Return If(score >= PretranslateMin, found, source)
    End Function

    ''' <summary>The mapping Fusion keeps for a stored source: its unit number in the memory.</summary>
    Public Shared Function MappingOf(ByVal source As String) As String
        Dim i As Integer = Memory.Keys.ToList().IndexOf(If(source, ""))
        Return If(i < 0, "", "TU" & (i + 1))
    End Function

    ''' <summary>A chart's texts as the add-in sends them: one quoted line each (title, six axis
    ''' titles, series), quotes inside written as &amp;{FusionQuoteChar};.</summary>
    Private Shared Function ChartLines(ByVal chartText As String) As String()
        Dim lines As List(Of String) = If(chartText, "").Split(CChar(vbLf)).ToList()
        If lines.Count > 0 AndAlso lines(lines.Count - 1) = "" Then lines.RemoveAt(lines.Count - 1)
        Return lines.Select(Function(l) If(l.Length >= 2 AndAlso l.StartsWith("""") AndAlso l.EndsWith(""""), l.Substring(1, l.Length - 2), l).Replace("&{FusionQuoteChar};", """")).ToArray()
    End Function

    Private Shared Sub StartBatch(ByVal fileName As String)
        BatchFile = fileName
        BatchSaveAs = IO.Path.Combine(IO.Path.GetDirectoryName(fileName),
                                      IO.Path.GetFileNameWithoutExtension(fileName).Replace("_(Fusion)", "") & CleanSuffix & IO.Path.GetExtension(fileName))
    End Sub

End Class
