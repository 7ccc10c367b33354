Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports AddinExpress.MSO

Public Module Tools

    Public Const ExpWildCard As String = "++*++"

    ''' <summary>
    ''' vbCrLf puts the question on its own line in the dialog.
    ''' </summary>
    Public Const msgCleanupConfirmSave As String = _
        "The document has been modified. Cleanup will discard any" _
        & " modification unless you save the document." _
        & vbCrLf & _
        "Would you like to save the document?"

    Public Const msgTranslateConfirmSave As String = _
        "The document has been modified. Pre-translation will discard any" _
        & " modification unless you save the document." _
        & vbCrLf & _
        "Would you like to save the document?"

    ''' <summary>
    ''' Module fields exist once for the whole add-in, so each options call overwrites the values
    ''' left by the previous task.
    ''' </summary>
    Public PreTranslateRunning As Boolean
    Public AnalyseRunning As Boolean
    Public CleanupRunning As Boolean

    Private FileName As String = ""
    Private SaveAsFileName As String = ""
    Private LCID As Integer
    Private Translation As String = ""
    Private ExactColor As Integer
    Private Fuzzycolor As Integer
    Private ExpColor As Integer
    Private SourceColor As Integer
    Private TargetColor As Integer
    Private Status As String = ""
    Private ErrDesc As String = ""
    Private Doc As Word.Document
    Private SourceRange As Word.Range
    Private TargetRange As Word.Range
    Private Cancel As Boolean
    Private CurrentBefore As Integer
    Private Current As Integer
    Private Total As Integer
    Private Percent As Integer
    Private found As Integer
    Private ExpRange As Word.Range
    Private SaveSegmentRange As Word.Range
    Private openRange As Word.Range
    Private MiddleRange As Word.Range
    Private CloseRange As Word.Range
    Private OldScore As Integer
    Private ScoreRange As Word.Range
    Private ErrNumber As Integer
    Private CanClean As Boolean
    Private ShowVisible As Boolean
    Private UseColors As Boolean
    Private ActiveWin As Word.Window
    Private ProgressCounter As Integer
    Private KeepSource As Boolean
    Private TargetBreak As Boolean
    Private SourceBreak As Boolean


    ''' <summary>
    ''' Reads the pre-translation options. Only this getter loads the highlight colours, so after
    ''' analysis or cleanup the colour fields keep what the last translate call set, or zero.
    ''' </summary>
    Public Sub GetTranslateOptions()
        ' The server reference is fetched again on every call rather than kept between calls.
        Server.FusionServer = Server.GetFusionServerNoCreate
        Server.FusionServer.GetTranslateOptions(FileName, SaveAsFileName, LCID)

        ExactColor = Server.FusionServer.GetColorOption("ttTargetSegment100Match")
        Fuzzycolor = Server.FusionServer.GetColorOption("ttTargetSegmentFuzzyMatch")
        ExpColor = Server.FusionServer.GetColorOption("ttTargetSegmentExpMatch")
        SourceColor = Server.FusionServer.GetColorOption("ttSourceSegment")
        TargetColor = Server.FusionServer.GetColorOption("ttTargetSegmentNoMatch")

    End Sub
    Public Sub GetAnalyseOptions()
        Server.FusionServer = Server.GetFusionServerNoCreate
        Server.FusionServer.GetAnalyseOptions(FileName, LCID)
    End Sub

    Public Sub GetCleanUpOptions()
        Server.FusionServer = Server.GetFusionServerNoCreate
        ' Arguments are passed by position, so swapping two of the Boolean flags would still
        ' compile but mix up the cleanup choices.
        Server.FusionServer.GetCleanUpOptions(FileName, SaveAsFileName, LCID, UseColors, KeepSource, SourceBreak, TargetBreak)
    End Sub

 
End Module
