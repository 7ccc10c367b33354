Imports Microsoft.Office.Interop


Public Module Styles

    Dim aTagStyle As Word.Style
    Public TagStyle As String = ""
    Public ExpTagStyle As String = ""
    Public TagStyleGuarded As String = ""
    Public TagStyleForReview As String = ""
    Dim TagStyleGuardedName As String = ""
    Dim TagStyleForReviewName As String = ""
    Dim TagStyleType As String = ""

    Dim TagStyleName As String = ""
    Dim ExpTagStyleName As String = ""

    ''' <summary>
    ''' Picks the segment and term style names from the server's TagStyleType option. Errors are
    ''' ignored, so a missing server or a failed call leaves the default set just before it.
    ''' </summary>
    Public Function GetTagStyles()
        ' set the segment tag and exp tag style names
        On Error Resume Next
        ' This preset is what applies when the GetStOption call below fails, which gives the
        ' tw4win styles.
        TagStyleType = "Trados"
        TagStyleType = FusionServer.GetStOption("TagStyleType")
        'Styles available now depend on which translation environment you are using
        'TagStyleType can be Trados or Bubble or Wordfast or Metatexis, though
        'for now only "Trados" gets you the tw4win styles, any other setting will
        'get you the newer fusion styles.  After 6.1, users will need to change
        'the default in the system.ini file to "Fusion" to avoid accidentally getting
        'the tw4win styles when they specify something other than Trados as their preferred
        'translation environment.
        If TagStyleType = "" Or TagStyleType = "Trados" Then
            TagStyleName = "tw4winMark"
            ExpTagStyleName = "tw4winTerm"
        Else
            TagStyleName = "fusionSegment"
            ExpTagStyleName = "fusionTerm"
        End If
        TagStyle = TagStyleName
        ExpTagStyle = ExpTagStyleName
        ' The guarded and for-review names are the same for every TagStyleType.
        TagStyleGuardedName = "fusionSegmentGuarded"
        TagStyleForReviewName = "fusionSegmentForReview"
        TagStyleGuarded = "fusionSegmentGuarded"
        TagStyleForReview = "fusionSegmentForReview"
    End Function

    ''' <summary>
    ''' Makes sure the document has the tag styles (character styles, added when missing) and sets
    ''' TagStyle and ExpTagStyle to the names GetTagStyles chose.
    ''' </summary>
    Public Sub AddTagStyles(ByVal aDoc As Word.Document)
        GetTagStyles()
        For Each aName As String In New String() {TagStyleName, ExpTagStyleName, TagStyleGuardedName, TagStyleForReviewName}
            aTagStyle = Nothing
            Try
                aTagStyle = aDoc.Styles(aName)
            Catch
            End Try
            If aTagStyle Is Nothing Then aTagStyle = aDoc.Styles.Add(aName, Word.WdStyleType.wdStyleTypeCharacter)
        Next
        TagStyle = TagStyleName
        ExpTagStyle = ExpTagStyleName
    End Sub

End Module
