' Shared helpers for a PowerPoint add-in that pairs an original presentation with a translated
' copy whose file name carries "_(FusionTranslation)" just before the extension. SetDocs finds the
' single open pair and fills the shared sourcePP, targetPP and isSet, which most other routines
' read, calling SetDocs first when isSet is False. IdentifyAllShapes writes a "{FusionTagShapeID}"
' tag on shapes, and GetSourceShapeByID and GetTargetShapeByID look shapes up by that tag, using
' slide, shape, row and column values stored as tags on targetPP. GetCurWindow and GetCurSelection
' are reference-counted and must each be matched by ReleaseWindow and ReleaseSelection, which the
' callers here do in Finally blocks.
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports MSPowerPoint = Microsoft.Office.Interop.PowerPoint

Module Utils
    ''' <summary>
    ''' Active window shared by every helper here. GetCurWindow fills it lazily, and ReleaseWindow
    ''' releases it once WindowCtr is back to zero.
    ''' </summary>
    Public CurWindow As DocumentWindow
    ''' <summary>
    ''' Selection of CurWindow, shared the same way and released by ReleaseSelection once SelCtr is
    ''' back to zero.
    ''' </summary>
    Public CurSel As Selection

#Region "Deprecated Error messages definition"
    ''' <summary>
    ''' FixPresentation shows these texts in an OK/Cancel information box, but it never reads which
    ''' button was pressed.
    ''' </summary>
    Public Const msgFixedPotentialProblem As String = _
    "Fusion found and fixed a potential problem with the open presentation." & vbCrLf & _
    "If you still have problems, try restoring the shape you are currently translating."
    Public Const msgNoProblemFound As String = _
    "Fusion did not find any problem that it could fix automatically." & vbCrLf & vbCrLf & _
    "If you still have problems translating this presentation, please contact Fusion support."
    Public Const msgFixSlideTarget As String = _
    "Fusion could not find the target slide." & vbCrLf & vbCrLf & _
    "Try restoring the source slide using the 'Restore Slide' method."
    Public Const msgFixSlideSource As String = _
    "Fusion could not find the source slide." & vbCrLf & vbCrLf & _
    "The source presentation seems to have been modified. You should revert to your original version of the source file."
    Public Const msgFixShapeSource As String = _
    "Fusion could not find the source shape." & vbCrLf & vbCrLf & _
    "The source presentation seems to have been modified. You should revert to your original version of the source file."
    Public Const msgFixShapeTarget As String = _
    "Fusion could not find the target shape." & vbCrLf & vbCrLf & _
    "Try restoring the source shape using the 'Restore Shape' method."
#End Region

#Region "Variables used to count global object instantiations"
    ''' <summary>
    ''' Counts GetCurWindow calls that have not yet been released. Only the release that brings it
    ''' back to zero frees CurWindow, so an inner Get/Release pair cannot free an outer caller's
    ''' window.
    ''' </summary>
    Dim WindowCtr As Integer = 0
    ''' <summary>
    ''' The same counter, kept for CurSel.
    ''' </summary>
    Dim SelCtr As Integer = 0
#End Region

    Public ReadOnly Property CurApp As Microsoft.Office.Interop.PowerPoint._Application
        Get
            ' Read again on every access, with no caching, so each use of CurApp goes through the
            ' add-in instance.
            Return AddinModule.CurrentInstance.PowerPointApp
        End Get
    End Property

#Region "Global Objects Instantiation"
    Sub GetCurWindow()
        ' If an outer caller already holds CurWindow, it is reused. Any failure, such as no active
        ' window, is swallowed and leaves CurWindow Nothing.
        Try
            If CurWindow Is Nothing Then
                CurWindow = CurApp.ActiveWindow
            End If
        Catch ex As Exception
        End Try 'Error 91
        ' The counter is raised outside the Try, even when the fetch failed, so each call must
        ' still be paired with exactly one ReleaseWindow.
        WindowCtr += 1
    End Sub
    Sub ReleaseWindow()
        WindowCtr -= 1
        ' Only the last holder releases the COM window and clears the shared field.
        If WindowCtr = 0 Then
            If CurWindow IsNot Nothing Then
                ReleaseObject(CurWindow)
                CurWindow = Nothing
            End If
        End If
    End Sub

    Sub GetCurSelection()
        ' Reads from CurWindow, so GetCurWindow must run first. If CurWindow is Nothing, the
        ' access raises, the error is swallowed and CurSel stays Nothing.
        Try
            If CurSel Is Nothing Then
                CurSel = CurWindow.Selection
            End If
        Catch ex As Exception
        End Try 'Error 91
        ' Raised unconditionally to keep the count balanced with ReleaseSelection.
        SelCtr += 1
    End Sub
    Sub ReleaseSelection()
        SelCtr -= 1
        If SelCtr = 0 Then
            If CurSel IsNot Nothing Then
                ReleaseObject(CurSel)
                CurSel = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' ByRef, so the caller's own variable is set to Nothing. ReleaseComObject runs only for real
    ''' COM wrappers; any other object just has its reference cleared.
    ''' </summary>
    Sub ReleaseObject(ByRef myObj As Object)
        If myObj IsNot Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(myObj) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(myObj)
            myObj = Nothing
        End If
    End Sub
#End Region

#Region "Handle Windows Tasks and Windows List "

    ''' <summary>
    ''' Checks if Fusion is running and not busy
    ''' </summary>
    ''' <returns>True if the document is ready. Otherwise False</returns>
    Function IsDocumentReady() As Boolean
        ' Or evaluates both calls even when the first one already decides the result.
        If Not IsFusionRunning(False) Or IsBusy() Then Return False
        Return True

    End Function
#End Region

#Region "Handle Presentation Window"
    ''' <summary>
    ''' Check if file name or full path to a file has a Fusion-related suffix
    ''' </summary>
    ''' <param name="fileName">Name of full path to the file</param>
    ''' <returns>True if the file is a Fusion file. Otherwise false</returns>
    ''' <remarks>Uses the presence of string "_(FusionTranslation)" at the end of the full path
    ''' before the extension</remarks>
    Function IsFileFusion(ByVal fileName As String) As Boolean
        ' Includes the dot, for example ".pptx".
        Dim myExt As String = GetFileExtension(fileName)
        Dim suf As String
        Dim i As Integer
        ' Refills SuffixesList with ".ppt", ".pptx" and ".pptm" before it is checked.
        GetSuffixes()
        Dim isValExt As Boolean = False
        ' The extension test is case-insensitive.
        For i = LBound(SuffixesList) To UBound(SuffixesList)
            If StrComp(myExt, SuffixesList(i), vbTextCompare) = 0 Then
                isValExt = True
                Exit For
            End If
        Next
        ' Example: "C:\d\deck_(FusionTranslation).pptx" gives the last 20 + 5 = 25 characters,
        ' "_(FusionTranslation).pptx", which matches. "deck.pptx" fails this test.
        suf = Right(GetFileName(fileName), Len("_(FusionTranslation)") + Len(myExt))
        ' Binary compare makes the marker text case-sensitive. The extension always matches itself
        ' because it was taken from the same name.
        If isValExt And StrComp(suf, "_(FusionTranslation)" & myExt, vbBinaryCompare) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Finds the presentation window that corresponds to the specified file name
    ''' </summary>
    ''' <param name="aFileName">The full path to the presentation to be found</param>
    ''' <returns>The presentation if present. Otherwise nothing</returns>
    Function GetPresentation(ByVal aFileName As String) As Presentation
        Dim i As Integer
        Dim myPres As Presentation
        Dim myPress As Presentations = CurApp.Presentations
        Try
            ' Stays Nothing when no open presentation's FullName matches.
            GetPresentation = Nothing
            For i = 1 To myPress.Count
                myPres = myPress.Item(i)
                Try
                    ' The match is case-insensitive. An exception on one item is swallowed and the
                    ' scan moves on. If several items match, the last one wins.
                    If StrComp(myPres.FullName, aFileName, vbTextCompare) = 0 Then
                        ' A fresh Item(i) reference is taken here because myPres is released in
                        ' the Finally block right after.
                        GetPresentation = myPress.Item(i)
                    End If
                Catch
                Finally
                    ReleaseObject(myPres)
                End Try
            Next
        Finally
            ReleaseObject(myPress)
        End Try
    End Function

    ''' <summary>
    ''' Strips the path to a file and returns the name of the file
    ''' </summary>
    ''' <param name="fileName">Complete path to the file</param>
    ''' <returns>The file name</returns>
    Function GetFileName(ByVal fileName As String) As String
        ' a ends up one past the last backslash. For "C:\a\b.ppt", InStr finds 3, then 5, then 0,
        ' leaving a = 6, and Right(10 - 6 + 1) returns "b.ppt".
        Dim a As Integer = 1
        Dim b As Integer = 1
        While b > 0
            a = b + 1
            b = InStr(a, fileName, "\")
        End While
        GetFileName = Right(fileName, Len(fileName) - a + 1)
    End Function

    ''' <summary>
    ''' Returns True and sets isSet only when exactly one translated presentation and its original
    ''' are both open. With zero or several pairs it shows a message, clears isSet and returns
    ''' False.
    ''' </summary>
    Function SetDocs() As Boolean
        Dim res As Boolean = False
        Dim ctr As Integer
        Dim lSuff As String
        Dim fName() As String = Nothing
        Dim tName As String
        Dim aDoc, oDoc As Presentation

        Dim PressList As Presentations = CurApp.Presentations
        Try

            ' Exit Function inside Try still runs the Finally, so PressList is released. The
            ' result stays False and isSet is left unchanged.
            If Tools.AnalyseRunning Then Exit Function

            ' Count the translated presentations whose original is open too
            ctr = 0
            For Each aDoc In PressList
                If IsFileFusion(aDoc.FullName) Then
                    lSuff = GetFileExtension(aDoc.FullName)
                    ' Derives the original's name, for example
                    ' "C:\d\deck_(FusionTranslation).pptx" becomes "C:\d\deck.pptx".
                    tName = Replace(aDoc.FullName, "_(FusionTranslation)" & lSuff, lSuff, , , vbBinaryCompare)
                    oDoc = GetPresentation(tName)
                    If Not oDoc Is Nothing Then
                        ctr = ctr + 1
                        ' ReDim Preserve sizes the array to the count, so entries are used from
                        ' index 1 and index 0 stays empty.
                        ReDim Preserve fName(ctr)
                        fName(ctr) = aDoc.FullName
                    End If
                End If
            Next
            Select Case ctr
                Case 0
                    MsgBox("The target presentation has been closed." & vbCrLf & _
                        "Please reopen the presentations using the Fusion function.")
                    res = False
                    isSet = False
                Case 1
                    ' The translated file becomes targetPP and its original becomes sourcePP. The
                    ' name is derived again, with a single case-insensitive replacement.
                    targetPP = GetPresentation(fName(1))
                    lSuff = GetFileExtension(fName(1))
                    tName = Replace(fName(1), "_(FusionTranslation)" & lSuff, lSuff, , 1, vbTextCompare)
                    sourcePP = GetPresentation(tName)
                    res = True
                    isSet = True
                Case Else
                    MsgBox("There are more than one pair of original/translated documents opened." & vbCrLf & _
                        "Please close the pairs you are not currently working with.")
                    res = False
                    isSet = False
            End Select
        Finally
            ReleaseObject(PressList)
        End Try
        SetDocs = res
    End Function

#End Region

    Function IsSegmentValid(ByVal segStr As String) As Boolean
        ' Paragraph and line returns are removed before FusionServer checks the segment text.
        Return FusionServer.IsSegmentValid(Segment.StripAllReturns(segStr))
    End Function

    Function DisplayTargetPP() As Boolean
        Dim res As Boolean = False
        ' Pairs the documents on demand. If SetDocs fails, the result is False with no further
        ' message, since SetDocs already showed one.
        If Not isSet Then
            If Not SetDocs() Then
                Exit Function
            End If
        End If
        Try
            ' Any failure, such as a closed presentation or one with no window, lands in the Catch
            ' block and leaves the result False.
            targetPP.Windows(1).Activate()
            res = True
        Catch
            MsgBox("The target presentation seems to have been closed." & vbCrLf & _
            "Please reopen the presentation using the 'Open for Fusion' method.", vbCritical, "Fusion Error Message")
        End Try
        Return res
    End Function

    Function HandleError(Optional ByVal aTitle As String = "") As Boolean
        Dim errNum As Integer
        ' The result is True whenever the VB Err object holds an error, and it is set before any
        ' message is shown.
        HandleError = Err.Number <> 0
        If aTitle = "" Then aTitle = "Fusion Error Message"
        If Err.Number <> 0 Then
            errNum = Err.Number
            If errNum = 429 Then       'Fusion is not running
                MsgBox("Fusion is not runnning!" & vbCrLf & _
                "Launch Fusion from your start menu or the desktop shortcut.", vbExclamation, "Fusion Information Message")
            Else
                MsgBox(Err.Description & vbCrLf & vbCrLf & _
                    "Please contact Fusion Support for more information.", vbCritical, aTitle)
            End If
            ' Clearing the number keeps a later call from reporting the same error again.
            Err.Number = 0
        End If
    End Function

    Function Min(ByVal a As Integer, ByVal b As Integer) As Integer
        ' When a equals b, both functions return that same value.
        If (a < b) Then Min = a Else Min = b
    End Function

    Function Max(ByVal a As Integer, ByVal b As Integer) As Integer
        If (a < b) Then Max = b Else Max = a
    End Function


#Region "Throw Info in Window Status"
    ''' <summary>
    ''' Both bodies are empty, so calls to them have no visible effect.
    ''' </summary>
    Sub ShowInStatusBar(ByVal MSG As String)
    End Sub
    Sub ClearStatusBar()
    End Sub
#End Region

#Region "Handles segment opening and closing"
    Function IsSegmentOpen() As Boolean
        ' Any error, for example targetPP being Nothing, goes to errHandler and returns False.
        On Error GoTo errHandler

        ' A segment counts as open only when all three position tags hold non-empty text. One
        ' missing or empty tag is enough to return False.
        If StrComp(targetPP.Tags("{FusionTagCurrentSentence}"), "", vbTextCompare) = 0 Or
        StrComp(targetPP.Tags("{FusionTagCurrentSlide}"), "", vbTextCompare) = 0 Or
        StrComp(targetPP.Tags("{FusionTagCurrentShape}"), "", vbTextCompare) = 0 Then
            Return False
        End If
        Return True
' Reached only through the error jump, because both paths above return first.
errHandler:
        Return False
    End Function
#End Region
#Region "Remove Fusion Tags"
    'Remove Tags
    Function RemovePresentationTags(ByRef Pres As Presentation) As Boolean
        ' Each Delete still runs if an earlier one raises, so tags that were never set cause no
        ' problem.
        On Error Resume Next
        With Pres.Tags
            .Delete("{FusionTagCurrentSlide}")
            .Delete("{FusionTagCurrentShape}")
            .Delete("{FusionTagCurrentSentence}")
            .Delete("{FusionTagCurrentTGroupStart}")
            .Delete("{FusionTagPreviousTGroupStart}")
            .Delete("{FusionTagCurrentIsNotes}")
            .Delete("{FusionTagCurrentRow}")
            .Delete("{FusionTagCurrentColumn}")

            .Delete("{FusionTagPreviousSlide}")
            .Delete("{FusionTagPreviousShape}")
            .Delete("{FusionTagPreviousSentence}")
            .Delete("{FusionTagPreviousIsNotes}")
            .Delete("{FusionTagTransScore}")
            .Delete("{FusionTagSourceLanguage}")
            .Delete("{FusionTagTargetLanguage}")
            .Delete("{FusionTagWordWrap}")
        End With
    End Function
#End Region


#Region "Filesystem Methods"
    Function TranslatedFileExists(ByVal fName As String) As Boolean
        Dim ext As String = GetFileExtension(fName)
        ' Replace starts at position 1, makes at most one replacement and compares as text.
        ' "C:\x\deck.pptx" becomes "C:\x\deck_(FusionTranslation).pptx".
        Dim newName As String = Replace(fName, ext, "_(FusionTranslation)" & ext, 1, 1, 1)
        ' Dir returns an empty string when nothing matches the path.
        If Dir(newName) <> "" Then
            Return True
        End If
        Return False
    End Function

    Sub DeleteTranslatedFile(ByVal fName As String)
        Dim myExt As String = GetFileExtension(fName)
        Dim newName As String = Replace(fName, myExt, "_(FusionTranslation)" & myExt, 1, 1, 1)
        If Dir(newName) <> "" Then
            ' Attributes are reset first so that a read-only copy can still be removed by Kill.
            SetAttr(newName, FileAttribute.Normal)
            Kill(newName)
        End If
    End Sub

#End Region


#Region "Change Shapes information"


    ''' <summary>
    ''' Checks that the segment recorded in targetPP's tags can still be reached, then strips
    ''' leftover segment markers from the target shape when the markup is not recognised. Every
    ''' outcome ends with a message box.
    ''' </summary>
    Sub FixPresentation()
        Dim oStart As MSPowerPoint.TextRange = Nothing
        Dim oTrans As MSPowerPoint.TextRange = Nothing
        Dim oFin As MSPowerPoint.TextRange = Nothing
        Dim fSIdx As Integer
        Dim fSID As String
        Dim oSh As MSPowerPoint.Shape
        Dim iSlId As Integer
        Dim oSl As MSPowerPoint.Slide
        Dim textPart As MSPowerPoint.TextRange = Nothing
        Dim findStr As String
        Dim textPart2 As MSPowerPoint.TextRange = Nothing
        If Not isSet Then
            If Not SetDocs() = True Then
                Exit Sub
            End If
        End If
        If Not IsDocumentReady() Then
            Exit Sub
        End If

        ' The slide and sentence tags are converted to Integer implicitly, so they must hold
        ' numbers here. A failure at this point happens before any On Error is active, so it
        ' reaches the caller.
        iSlId = targetPP.Tags("{FusionTagCurrentSlide}")
        fSID = targetPP.Tags("{FusionTagCurrentShape}")
        fSIdx = targetPP.Tags("{FusionTagCurrentSentence}")

        'Check source slide
        On Error GoTo sourceSlideNotFound
        ' Used only as a probe. An index out of range jumps to the matching label, and the source
        ' slide is checked before the target slide.
        oSl = sourcePP.Slides(iSlId)

        'Check target slide
        On Error GoTo targetSlideNotFound
        oSl = targetPP.Slides(iSlId)
        On Error GoTo sourceShapeNotFound
        oSh = GetSourceShapeByID(iSlId, fSID)
        ' A lookup that finds no tagged match returns Nothing and is routed to the same message as
        ' an error.
        If oSh Is Nothing Then GoTo sourceShapeNotFound

        On Error GoTo targetShapeNotFound
        oSh = GetTargetShapeByID(iSlId, fSID)
        If oSh Is Nothing Then GoTo targetShapeNotFound

        ' When Segment.GetSegmentRanges returns True, the markup is treated as intact and the
        ' shape is left unchanged.
        If Segment.GetSegmentRanges(oStart, oTrans, oFin, textPart, textPart2) Then
            MsgBox(msgNoProblemFound, MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "Fusion Information Message")
        Else
            ' Find returns Nothing, or from version 12 an empty range, when the marker is absent,
            ' and both are treated as not found.
            oStart = oSh.TextFrame.TextRange.Find("{0>")
            If oStart Is Nothing OrElse oStart.Text = "" Then oStart = Nothing
            ' The translation marker embeds the score tag. A score of "85" gives "<}85{>", six
            ' characters long.
            findStr = "<}" & targetPP.Tags("{FusionTagTransScore}") & "{>"
            oTrans = oSh.TextFrame.TextRange.Find(findStr, 1)
            If oTrans Is Nothing OrElse oTrans.Text = "" Then oTrans = Nothing
            oFin = oSh.TextFrame.TextRange.Find("<0}")
            If oFin Is Nothing OrElse oFin.Text = "" Then oFin = Nothing

            If Not (oStart Is Nothing) And Not (oTrans Is Nothing) Then
                ' Takes the text between the start marker and the translation marker. With "{0>"
                ' at 1 and the translation marker at 9, this is Characters(3, 5).
                textPart = oSh.TextFrame.TextRange.Characters(oStart.Start + Len("{0>") - 1, oTrans.Start - (oStart.Start + Len("{0>")))
                If textPart.Text = "" Then textPart = Nothing
            End If
            If Not (oFin Is Nothing) And Not (oTrans Is Nothing) Then
                ' Takes the text between the translation marker and "<0}". With findStr "<}85{>",
                ' the translation marker at 9 and "<0}" at 20, this is Characters(14, 5).
                textPart2 = oSh.TextFrame.TextRange.Characters(oTrans.Start + Len(findStr) - 1, oFin.Start - (oTrans.Start + Len(findStr)))
                If textPart2.Text = "" Then textPart2 = Nothing
            End If

            ' Deletion runs from the end of the segment backwards, so each removal comes after the
            ' ranges still waiting to be deleted and does not move their positions.
            If Not (oFin Is Nothing) Then oFin.Delete()
            ' The text after the translation marker is removed only when the text before it was
            ' also found. The text between "{0>" and the translation marker is never deleted.
            If Not (textPart2 Is Nothing) And Not (textPart Is Nothing) Then textPart2.Delete()
            If Not (oTrans Is Nothing) Then oTrans.Delete()
            If Not (oStart Is Nothing) Then oStart.Delete()
            ClearCurInfoInTags()
            MsgBox(msgFixedPotentialProblem, MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "Fusion Information Message")
        End If

        ' Stops the normal path from falling into the error labels below.
        Exit Sub
targetSlideNotFound:
        MsgBox(msgFixSlideTarget, MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "Fusion Information Message")
        Exit Sub
sourceSlideNotFound:
        MsgBox(msgFixSlideSource, MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "Fusion Information Message")
        Exit Sub
sourceShapeNotFound:
        MsgBox(msgFixShapeSource, MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "Fusion Information Message")
        Exit Sub
targetShapeNotFound:
        MsgBox(msgFixShapeTarget, MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "Fusion Information Message")
    End Sub

#End Region


    Function GetFileExtension(ByVal fileName As String) As String
        On Error GoTo errHandler
        ' InStrRev finds the last dot, so "C:\d\deck.pptx" gives ".pptx". With no dot, InStrRev
        ' returns 0, Mid raises, and the handler returns "".
        GetFileExtension = Mid(fileName, InStrRev(fileName, "."))
        Exit Function
errHandler:
        GetFileExtension = ""
        On Error GoTo 0
        Exit Function
    End Function

    Sub GetSuffixes()
        ' Split on ":" gives a zero-based array of the three extensions.
        SuffixesList = Split(".ppt" & ":" & ".pptx" & ":" & ".pptm", ":")
    End Sub

#Region "Retrieve shape by Identifier"
#Region "Identify working shape in Previous slide"
    ''' <summary>
    ''' Returns the shape object bearing the provided shape ID in the provided slide
    ''' </summary>
    ''' <param name="slIdx">Slide index</param>
    ''' <param name="shID">Shape ID</param>
    ''' <returns>Shape object matching the ID</returns>
    Function GetSourceShapeByID(ByVal slIdx As Integer, ByVal shID As String) As MSPowerPoint.Shape
        Dim i As Integer
        Dim oShape As MSPowerPoint.Shape = Nothing
        Dim shGrItemsCount As Integer
        Dim k, l As Integer
        Dim oSl As MSPowerPoint.Slide
        Dim n, m As Integer
        Dim shTab As MSPowerPoint.Table
        Dim oVers As Integer
        ' Val reads the leading number of the version string, so "12.0" gives 12. And evaluates
        ' both sides.
        If Val(CurApp.Version) >= 12 And isTable Then
            oVers = 1
        Else
            oVers = 0
        End If
        If oVers Then
            ' n and i are reused here to hold the row and column stored in targetPP's tags.
            n = targetPP.Tags("{FusionTagCurrentRow}")
            i = targetPP.Tags("{FusionTagCurrentColumn}")
            If isNotes Then
                For k = 1 To sourcePP.Slides(slIdx).NotesPage(1).Shapes.Count
                    If sourcePP.Slides(slIdx).NotesPage(1).Shapes(k).Tags("{FusionTagShapeID}") = shID Then
                        ' A tagged shape that has no table is skipped, so this branch can return
                        ' Nothing even when the tag matches.
                        If sourcePP.Slides(slIdx).NotesPage(1).Shapes(k).Type = MsoShapeType.msoTable Or sourcePP.Slides(slIdx).NotesPage(1).Shapes(k).HasTable Then
                            oShape = sourcePP.Slides(slIdx).NotesPage(1).Shapes(k).Table.Cell(n, i).Shape
                            Exit For
                        End If
                    End If
                Next
            Else
                For k = 1 To sourcePP.Slides(slIdx).Shapes.Count
                    If sourcePP.Slides(slIdx).Shapes(k).Tags("{FusionTagShapeID}") = shID Then
                        If sourcePP.Slides(slIdx).Shapes(k).Type = MsoShapeType.msoTable Or sourcePP.Slides(slIdx).Shapes(k).HasTable Then
                            oShape = sourcePP.Slides(slIdx).Shapes(k).Table.Cell(n, i).Shape
                            Exit For
                        End If
                    End If
                Next
            End If
            Return oShape
        End If

        If isNotes Then
            oSl = sourcePP.Slides(slIdx).NotesPage(1)
        Else
            oSl = sourcePP.Slides(slIdx)
        End If

        With oSl
            For i = 1 To .Shapes.Count
                If .Shapes(i).Type = MsoShapeType.msoGroup Then
                    shGrItemsCount = .Shapes(i).GroupItems.Count
                    For l = 1 To shGrItemsCount
                        If .Shapes(i).GroupItems(l).Tags("{FusionTagShapeID}") = shID Then
                            oShape = .Shapes(i).GroupItems(l)
                            GoTo Finished
                        End If
                    Next
                ElseIf (isTable And (.Shapes(i).Type = MsoShapeType.msoTable Or .Shapes(i).HasTable)) Then
                    shTab = .Shapes(i).Table
                    For n = 1 To shTab.Rows.Count
                        For m = 1 To shTab.Columns.Count
                            If shTab.Cell(n, m).Shape.Tags("{FusionTagShapeID}") = shID Then
                                oShape = shTab.Cell(n, m).Shape
                                GoTo Finished
                            End If
                        Next
                    Next
                Else 'Shape is neither a group nor a table
                    If .Shapes(i).Tags("{FusionTagShapeID}") = shID Then
                        oShape = .Shapes(i)
                        GoTo Finished
                    End If
                End If
            Next
' Reached both by a GoTo on a match and by finishing the loop, where oShape is still Nothing.
Finished:
            Return oShape
        End With
    End Function
#End Region
#Region "Identify working shape in Current slide"
    ''' <summary>
    ''' Returns the shape object bearing the provided shape ID in the provided slide
    ''' </summary>
    ''' <param name="slIdx">Slide index</param>
    ''' <param name="shID">Shape ID</param>
    ''' <returns>Shape object matching the ID</returns>
    Function GetTargetShapeByID(ByVal slIdx As Integer, ByVal shID As String) As MSPowerPoint.Shape
        Dim i As Integer
        Dim oShape As MSPowerPoint.Shape = Nothing
        Dim shGrItemsCount As Integer
        Dim k, l As Integer
        Dim oSl As MSPowerPoint.Slide
        Dim n, m As Integer
        Dim shTab As MSPowerPoint.Table
        Dim oVers As Integer
        If Val(CurApp.Version) >= 12 And isTable Then
            oVers = 1
        Else
            oVers = 0
        End If
        ' Row and column again come from targetPP's tags, the same values the source lookup uses.
        If oVers Then
            n = targetPP.Tags("{FusionTagCurrentRow}")
            i = targetPP.Tags("{FusionTagCurrentColumn}")
            If isNotes Then
                For k = 1 To targetPP.Slides(slIdx).NotesPage(1).Shapes.Count
                    If targetPP.Slides(slIdx).NotesPage(1).Shapes(k).Tags("{FusionTagShapeID}") = shID Then
                        If targetPP.Slides(slIdx).NotesPage(1).Shapes(k).Type = MsoShapeType.msoTable Or targetPP.Slides(slIdx).NotesPage(1).Shapes(k).HasTable Then
                            oShape = targetPP.Slides(slIdx).NotesPage(1).Shapes(k).Table.Cell(n, i).Shape
                            Exit For
                        End If
                    End If
                Next
            Else
                For k = 1 To targetPP.Slides(slIdx).Shapes.Count
                    If targetPP.Slides(slIdx).Shapes(k).Tags("{FusionTagShapeID}") = shID Then
                        If targetPP.Slides(slIdx).Shapes(k).Type = MsoShapeType.msoTable Or targetPP.Slides(slIdx).Shapes(k).HasTable Then
                            oShape = targetPP.Slides(slIdx).Shapes(k).Table.Cell(n, i).Shape
                            Exit For
                        End If
                    End If
                Next
            End If
            Return oShape
        End If
        If isNotes Then
            oSl = targetPP.Slides(slIdx).NotesPage(1)
        Else
            oSl = targetPP.Slides(slIdx)
        End If

        With oSl
            For i = 1 To .Shapes.Count
                If .Shapes(i).Type = MsoShapeType.msoGroup Then
                    shGrItemsCount = .Shapes(i).GroupItems.Count
                    For l = 1 To shGrItemsCount
                        If .Shapes(i).GroupItems(l).Tags("{FusionTagShapeID}") = shID Then
                            oShape = .Shapes(i).GroupItems(l)
                            GoTo Finished
                        End If
                    Next
                ElseIf (isTable And (.Shapes(i).Type = MsoShapeType.msoTable Or .Shapes(i).HasTable)) Then
                    shTab = .Shapes(i).Table
                    For n = 1 To shTab.Rows.Count
                        For m = 1 To shTab.Columns.Count
                            If shTab.Cell(n, m).Shape.Tags("{FusionTagShapeID}") = shID Then
                                oShape = shTab.Cell(n, m).Shape
                                GoTo Finished
                            End If
                        Next
                    Next
                Else 'Shape is neither a group nor a table
                    If .Shapes(i).Tags("{FusionTagShapeID}") = shID Then
                        oShape = .Shapes(i)
                        GoTo Finished
                    End If
                End If
            Next
Finished:
            Return oShape
        End With
    End Function
#End Region
#End Region


    ''' <summary>
    ''' Get the TextRange corresponding to the parent of the 'Active selection'
    ''' </summary>
    ''' <returns>The Textrange</returns>
    Function GetParentTextRange() As MSPowerPoint.TextRange
        Dim i, j As Integer
        ' Reuses CurWindow and CurSel when an outer caller already holds them. The Finally block
        ' gives back only this call's counts.
        GetCurWindow()
        GetCurSelection()
        Try
            ' On version 12 or later, a selected table is scanned row by row, and the text of the
            ' first selected cell is returned. If no cell reports Selected, the loop ends and the
            ' result is Nothing.
            If (Val(CurApp.Version) >= 12 And CurSel.ShapeRange(1).HasTable) Then
                For i = 1 To CurSel.ShapeRange(1).Table.Rows.Count
                    For j = 1 To CurSel.ShapeRange(1).Table.Columns.Count
                        If CurSel.ShapeRange(1).Table.Cell(i, j).Selected Then
                            Return CurSel.ShapeRange(1).Table.Cell(i, j).Shape.TextFrame.TextRange
                        End If
                    Next
                Next
            Else
                ' The parent of the selected text is its text frame, so this returns the whole
                ' text of the shape that holds the selection. Errors, for example when no text is
                ' selected, reach the caller after the Finally block runs.
                Return CurSel.TextRange.Parent.TextRange
            End If
        Finally
            ReleaseSelection()
            ReleaseWindow()
        End Try
    End Function


    ''' <summary>
    ''' Returns an indexed Fusion shape name based upon the shape name
    ''' </summary>
    ''' <param name="aShapeName">The desired name</param>
    Function GetFixShapeName(ByVal aShapeName As String) As String
        Dim ref As String, ins As Integer
        Dim i As Integer
        ref = aShapeName & "_$FusSh"
        GetFixShapeName = ref
        ins = 0

        GetCurWindow()
        GetCurSelection()
        Try
            For i = 1 To CurSel.SlideRange(1).Shapes.Count
                If StrComp(CurSel.SlideRange(1).Shapes(i).Name, GetFixShapeName, vbTextCompare) = 0 Then
                    ins = ins + 1
                    GetFixShapeName = ref & ins
                End If
            Next
        Finally
            ReleaseSelection()
            ReleaseWindow()
        End Try
    End Function


#Region "nal Check"
    Function LastCharsDoubleReturns(ByVal textRng As MSPowerPoint.TextRange) As Boolean
        LastCharsDoubleReturns = False
        ' A range shorter than two characters cannot end in two returns and gives False.
        If textRng.Length < 2 Then Exit Function
        ' Character code 13 is a paragraph return and 11 is a line break. This checks the
        ' characters at positions Length and Length-1, the last two.
        If Asc(textRng.Characters(textRng.Length, 1).Text) = 13 Or Asc(textRng.Characters(textRng.Length, 1).Text) = 11 Then
            If Asc(textRng.Characters(textRng.Length - 1, 1).Text) = 13 Or Asc(textRng.Characters(textRng.Length - 1, 1).Text) = 11 Then
                Return True
            End If
        End If
    End Function
#End Region

#Region "CreateShapeIDs"
    ''' <summary>
    ''' Gives every shape in the presentation a "{FusionTagShapeID}" from one running counter, with
    ''' "SlideShape_" or "NotesShape_" as the prefix. Group members get their own IDs. Tables get
    ''' one ID on the table shape on version 12 or later, and one ID per cell, row by row, before
    ''' that. Example: a text box and a 2x2 table on an older version give SlideShape_1, then
    ''' SlideShape_2 to SlideShape_5, and the next notes shape becomes NotesShape_6.
    ''' </summary>
    Sub IdentifyAllShapes(ByRef sourcePres As MSPowerPoint.Presentation)
        Dim m As Integer
        Dim nextIndex As Integer = 1
        Dim i As Integer
        Dim oSlide As MSPowerPoint.Slide
        Dim tableRow As Integer
        Dim tabColumn, nOfShInGroup As Integer
        Dim oTable As MSPowerPoint.Table
        For Each oSlide In sourcePres.Slides()
            For i = 1 To oSlide.Shapes.Count
                With oSlide.Shapes(i)
                    If .Type = MsoShapeType.msoGroup Then
                        nOfShInGroup = oSlide.Shapes(i).GroupItems.Count
                        For m = 1 To nOfShInGroup
                            ' Only the members are tagged, not the group shape itself, which
                            ' matches the lookups that search inside groups.
                            oSlide.Shapes(i).GroupItems(m).Tags.Add("{FusionTagShapeID}", "SlideShape_" & nextIndex)
                            nextIndex = nextIndex + 1
                        Next
                    ElseIf (.Type = MsoShapeType.msoTable Or .HasTable) Then
                        If Val(CurApp.Version) >= 12 Then
                            oSlide.Shapes(i).Tags.Add("{FusionTagShapeID}", "SlideShape_" & nextIndex)
                            nextIndex = nextIndex + 1
                        Else
                            oTable = oSlide.Shapes(i).Table
                            For tableRow = 1 To oTable.Rows.Count
                                For tabColumn = 1 To oTable.Columns.Count
                                    oTable.Cell(tableRow, tabColumn).Shape.Tags.Add("{FusionTagShapeID}", "SlideShape_" & nextIndex)
                                    nextIndex = nextIndex + 1
                                Next
                            Next

                        End If
                    Else 'shape is neither a group nor a table
                        oSlide.Shapes(i).Tags.Add("{FusionTagShapeID}", "SlideShape_" & nextIndex)
                        nextIndex = nextIndex + 1
                    End If
                End With
            Next

            ' Notes shapes are numbered only when HasNotes is true for the slide, and they
            ' continue the same counter as the slide shapes.
            If HasNotes(oSlide) Then
                With oSlide.NotesPage(1)
                    For i = 1 To .Shapes.Count
                        If .Shapes(i).Type = MsoShapeType.msoGroup Then
                            nOfShInGroup = .Shapes(i).GroupItems.Count
                            For m = 1 To nOfShInGroup
                                .Shapes(i).GroupItems(m).Tags.Add("{FusionTagShapeID}", "NotesShape_" & nextIndex)
                                nextIndex = nextIndex + 1
                            Next
                        ElseIf (.Shapes(i).Type = MsoShapeType.msoTable Or .Shapes(i).HasTable) Then
                            If Val(CurApp.Version) >= 12 Then
                                .Shapes(i).Tags.Add("{FusionTagShapeID}", "NotesShape_" & nextIndex)
                                nextIndex = nextIndex + 1
                            Else
                                oTable = .Shapes(i).Table
                                For tableRow = 1 To oTable.Rows.Count
                                    For tabColumn = 1 To oTable.Columns.Count
                                        oTable.Cell(tableRow, tabColumn).Shape.Tags.Add("{FusionTagShapeID}", "NotesShape_" & nextIndex)
                                        nextIndex = nextIndex + 1
                                    Next
                                Next
                            End If
                        Else 'shape is neither a group nor a table
                            .Shapes(i).Tags.Add("{FusionTagShapeID}", "NotesShape_" & nextIndex)
                            nextIndex = nextIndex + 1
                        End If
                    Next
                End With
            End If

        Next

    End Sub


    ''' <summary>
    ''' Removes the tags that IdentifyAllShapes placed, walking the same structure. The version test
    ''' must give the same answer as when the shapes were tagged. Otherwise table cell tags, or the
    ''' table shape's tag, are left behind.
    ''' </summary>
    Sub RemoveShapeIdentifiers(ByRef sourcePres As MSPowerPoint.Presentation)
        Dim m As Integer
        Dim i As Integer
        Dim oSlide As MSPowerPoint.Slide
        Dim tableRow As Integer
        Dim tabColumn, nOfShInGroup As Integer
        Dim oTable As MSPowerPoint.Table
        For Each oSlide In sourcePres.Slides()
            For i = 1 To oSlide.Shapes.Count
                With oSlide.Shapes(i)
                    If .Type = MsoShapeType.msoGroup Then
                        nOfShInGroup = oSlide.Shapes(i).GroupItems.Count
                        For m = 1 To nOfShInGroup
                            oSlide.Shapes(i).GroupItems(m).Tags.Delete("{FusionTagShapeID}")
                        Next
                    ElseIf (.Type = MsoShapeType.msoTable Or .HasTable) Then
                        If Val(CurApp.Version) >= 12 Then
                            oSlide.Shapes(i).Tags.Delete("{FusionTagShapeID}")
                        Else
                            oTable = oSlide.Shapes(i).Table
                            For tableRow = 1 To oTable.Rows.Count
                                For tabColumn = 1 To oTable.Columns.Count
                                    oTable.Cell(tableRow, tabColumn).Shape.Tags.Delete("{FusionTagShapeID}")
                                Next
                            Next
                        End If
                    Else 'shape is neither a group nor a table
                        oSlide.Shapes(i).Tags.Delete("{FusionTagShapeID}")
                    End If
                End With
            Next

            If HasNotes(oSlide) Then
                With oSlide.NotesPage(1)
                    For i = 1 To .Shapes.Count
                        If .Shapes(i).Type = MsoShapeType.msoGroup Then
                            nOfShInGroup = .Shapes(i).GroupItems.Count
                            For m = 1 To nOfShInGroup
                                .Shapes(i).GroupItems(m).Tags.Delete("{FusionTagShapeID}")
                            Next
                        ElseIf (.Shapes(i).Type = MsoShapeType.msoTable Or .Shapes(i).HasTable) Then
                            If Val(CurApp.Version) >= 12 Then
                                .Shapes(i).Tags.Delete("{FusionTagShapeID}")
                            Else
                                oTable = .Shapes(i).Table
                                For tableRow = 1 To oTable.Rows.Count
                                    For tabColumn = 1 To oTable.Columns.Count
                                        oTable.Cell(tableRow, tabColumn).Shape.Tags.Delete("{FusionTagShapeID}")
                                    Next
                                Next
                            End If
                        Else 'shape is neither a group nor a table
                            .Shapes(i).Tags.Delete("{FusionTagShapeID}")
                        End If
                    Next
                End With
            End If

        Next

    End Sub
#End Region

#Region "Test"
    ''' <summary>
    ''' Compares PowerPoint's own Shape.Id, not the Fusion tag, for each slide and shape index in
    ''' sourcePP against targetPP, and returns the number of mismatches. It assumes targetPP has at
    ''' least as many slides, shapes and notes shapes, because a missing index raises. The SetDocs
    ''' result is not checked.
    ''' </summary>
    Function TestShapeIDs() As Integer
        Dim i, j As Integer
        Dim res As String
        If Not isSet Then SetDocs()

        TestShapeIDs = 0
        For i = 1 To sourcePP.Slides.Count
            For j = 1 To sourcePP.Slides(i).Shapes.Count
                If sourcePP.Slides(i).Shapes(j).Id <> targetPP.Slides(i).Shapes(j).Id Then
                    res = "Slide: " & i & "; Shape ID: " & j & ";" & vbCrLf
                    If sourcePP.Slides(i).Shapes(j).HasTextFrame And sourcePP.Slides(i).Shapes(j).TextFrame.HasText Then
                        res = res & "Text: " & sourcePP.Slides(i).Shapes(j).TextFrame.TextRange.Text
                    Else
                        res = res & "No Text"
                    End If
                    TestShapeIDs = TestShapeIDs + 1
                End If
            Next
            ' Only the source slide is checked for notes before the matching target notes page is
            ' indexed.
            If HasNotes(sourcePP.Slides(i)) Then
                For j = 1 To sourcePP.Slides(i).NotesPage(1).Shapes.Count
                    If sourcePP.Slides(i).NotesPage(1).Shapes(j).Id <> targetPP.Slides(i).NotesPage(1).Shapes(j).Id Then
                        res = "Slide: " & i & " (Notes); Shape ID: " & j & ";" & vbCrLf
                        If sourcePP.Slides(i).NotesPage(1).Shapes(j).HasTextFrame And sourcePP.Slides(i).NotesPage(1).Shapes(j).TextFrame.HasText Then
                            res = res & "Text: " & sourcePP.Slides(i).NotesPage(1).Shapes(j).TextFrame.TextRange.Text
                        Else
                            res = res & "No Text"
                        End If
                        TestShapeIDs = TestShapeIDs + 1
                    End If
                Next
            End If
        Next

    End Function

    ''' <summary>
    ''' Walks the selected slide and selects each shape, group member or table cell in turn, showing
    ''' its Fusion ID in a message box. An error on one shape is swallowed, so the walk moves on to
    ''' the next shape.
    ''' </summary>
    Sub DisplayShapesTags()
        Dim i, l, n, m As Integer
        Dim shGrItemsCount As Integer
        Dim shTab As MSPowerPoint.Table
        GetCurWindow()
        GetCurSelection()
        Try
            Dim curSlide As MSPowerPoint.Slide = CurSel.SlideRange(1)
            Try
                With curSlide
                    ' Moves the first window of the presentation to this slide so that each
                    ' selection is visible.
                    CurWindow.Presentation.Windows(1).View.GotoSlide(.SlideIndex)
                    For i = 1 To .Shapes.Count
                        Try
                            If .Shapes(i).Type = MsoShapeType.msoGroup Then
                                shGrItemsCount = .Shapes(i).GroupItems.Count
                                For l = 1 To shGrItemsCount
                                    .Shapes(i).GroupItems(l).Select()
                                    MsgBox(.Shapes(i).GroupItems(l).Tags("{FusionTagShapeID}"))
                                Next
                            ElseIf (.Shapes(i).Type = MsoShapeType.msoTable Or .Shapes(i).HasTable) Then
                                shTab = .Shapes(i).Table
                                For n = 1 To shTab.Rows.Count
                                    For m = 1 To shTab.Columns.Count
                                        shTab.Cell(n, m).Select()
                                        MsgBox(shTab.Cell(n, m).Shape.Tags("{FusionTagShapeID}"))
                                    Next
                                Next
                            Else 'Shape is neither a group nor a table
                                .Shapes(i).Select()
                                MsgBox(.Shapes(i).Tags("{FusionTagShapeID}"))
                            End If
                        Catch
                        End Try
                    Next
                End With
            Finally
                ' The slide reference is released before the shared selection and window counts
                ' are given back.
                ReleaseObject(curSlide)
            End Try
        Finally
            ReleaseSelection()
            ReleaseWindow()
        End Try
    End Sub
#End Region



End Module
