Imports GarvanorCOMAddIn = Microsoft.Office.Interop.Excel


Partial Public Module Main
    ' Global Excel sheet, used while the file for which the update is being synchronised is not already open in Fusion
    ''' <summary>
    ''' Moves the current references to the next cells in row 1. A1:C1 go to D1:F1 and G1:H1 go to
    ''' I1:J1, then the sources are cleared. The copies must come before the clears, or the targets
    ''' would get empty values. Afterwards A1 is empty, so the open-cell checks pass.
    ''' </summary>
    Public Sub ReplaceRefs()
        fusBook.Sheets(FusionRefSheet).Range("D1").value = fusBook.Sheets(FusionRefSheet).Range("A1").value
        fusBook.Sheets(FusionRefSheet).Range("E1").value = fusBook.Sheets(FusionRefSheet).Range("B1").value
        fusBook.Sheets(FusionRefSheet).Range("F1").value = fusBook.Sheets(FusionRefSheet).Range("C1").value
        fusBook.Sheets(FusionRefSheet).Range("I1").value = fusBook.Sheets(FusionRefSheet).Range("G1").value
        fusBook.Sheets(FusionRefSheet).Range("J1").value = fusBook.Sheets(FusionRefSheet).Range("H1").value
        fusBook.Sheets(FusionRefSheet).Range("A1").ClearContents()
        fusBook.Sheets(FusionRefSheet).Range("B1").ClearContents()
        fusBook.Sheets(FusionRefSheet).Range("C1").ClearContents()
        fusBook.Sheets(FusionRefSheet).Range("G1").ClearContents()
        fusBook.Sheets(FusionRefSheet).Range("H1").ClearContents()
    End Sub
    ''' <summary>
    ''' Mirrors the translation workbook's selection in the original. It matches the same sheet name
    ''' and the same cell address or text box name. Returns False only when the documents cannot be
    ''' paired.
    ''' </summary>
    Public Function SyncDocs() As Boolean
        Dim shapeType As String
        ' Make sure the document generating the figure has been opened by the calling plugin and retrieve the relevant references
        If Not isSet() Then
            If Not SetDocs(False) Then
                SyncDocs = False
                Exit Function
            End If
        End If
        ' Screen updating is off while the books are switched, so the jumps are not shown. It is
        ' turned back on in the Finally below, even when a lookup raises.
        CurApp.ScreenUpdating = False
        SyncDocs = True
        ' First check if the open sheet is still present in the fusion document
        ' and if so, activate it and make the necessary selection
        fusBook.Activate()
        GetCurSheet()
        GetCurSel()
        GetCurCell()
        Try
            If TypeOf CurSheet Is GarvanorCOMAddIn.Worksheet Then
                sheetName = CurSheet.Name
                ' TypeName tells a cell selection from a text box. Any other selection type leaves
                ' the original's selection as it is.
                shapeType = TypeName(CurApp.Selection)
                If shapeType = "Range" Then
                    address = CurCell.Address
                    ' The original must have a sheet with the same name, or this lookup raises.
                    oriBook.Sheets(sheetName).Activate()
                    CurSheet = oriBook.ActiveSheet
                    CurSheet.Range(address).Activate()
                ElseIf shapeType = "TextBox" Then
                    address = CurSelection.name
                    oriBook.Sheets(sheetName).Activate()
                    CurSheet = oriBook.ActiveSheet
                    CurSheet.Shapes.Item(address).Select()
                End If
            ElseIf TypeOf CurSheet Is GarvanorCOMAddIn.Chart Then
                sheetName = CurSheet.Name
                oriBook.Sheets(sheetName).Activate()
            End If
        Finally
            ' Released in reverse order of acquisition, even if a lookup above raised.
            ReleaseCell()
            ReleaseSel()
            ReleaseSheet()
            ' Ends with the translation workbook active again.
            fusBook.Activate()
            CurApp.ScreenUpdating = True
        End Try
    End Function
    Public Sub Companion()
        If IsFusionRunning() = False Then Exit Sub
        ' Reached only when the check above found a server. Otherwise the user was warned and the
        ' sub exited.
        FusionServer = GetFusionServerNoCreate()
        FusionServer.Companion()
        HandleError("Fusion")
    End Sub
    Public Sub ProfileOptions()
        FusionServer = GetFusionServerNoCreate()
        FusionServer.Preferences(FROM_EXCEL)
        HandleError("Fusion")
    End Sub
    Public Sub Analyse()
        Dim refSheet As GarvanorCOMAddIn.Worksheet
        GetCurWorkbook()
        Try
            If CurBook Is Nothing Then
                MsgBox(msgProcessNoFile, MsgBoxStyle.OkOnly, titleFusionExclamation)
                Exit Sub
            End If
            If SetDocs(True) Then
                ' The text comparison ignores case. The open-cell check runs only when the active
                ' book is one of the pair.
                If StrComp(CurBook.Name, fusBook.Name, CompareMethod.Text) = 0 Or StrComp(CurBook.Name, oriBook.Name, CompareMethod.Text) = 0 Then
                    fusBook.Activate()
                    refSheet = fusBook.Worksheets(FusionRefSheet)
                    Try
                        If refSheet.Range("A1").Value <> "" Then
                            MsgBox(msgAnalyseCellOpen, MsgBoxStyle.Exclamation, titleFusionExclamation)
                            Call SetReady()
                            Exit Sub
                        End If
                    Finally
                        ' Released in Finally, so the early Exit Sub does not keep the COM
                        ' reference.
                        ReleaseObject(refSheet)
                    End Try
                    ' Activating the original makes the active workbook read below the original,
                    ' so the analysis runs on its path.
                    oriBook.Activate()
                End If
            Else
                ' An unpaired book that is itself a translation file is refused.
                If IsFileFusion(CurBook.Name) Then
                    MsgBox(msgProcessFusionFile, MsgBoxStyle.OkOnly, titleFusionExclamation)
                    Exit Sub
                End If
            End If
            CurBook = CurApp.ActiveWorkbook
            FusionServer = GetFusionServerNoCreate()
            FusionServer.AnalyseXL(CurBook.FullName, GetActiveWindow())
        Finally
            ReleaseWorkbook()
        End Try
    End Sub

    Public Sub PreTranslate()
        Dim strFileName As String
        strFileName = ""
        GetCurWorkbook()
        Try
            If CurBook Is Nothing Then
                MsgBox(msgProcessNoFile, MsgBoxStyle.OkOnly, titleFusionExclamation)
                Exit Sub
            End If
            If SetDocs(True) Then
                If StrComp(CurBook.Name, fusBook.Name, CompareMethod.Text) = 0 Or StrComp(CurBook.Name, oriBook.Name, CompareMethod.Text) = 0 Then
                    fusBook.Activate()
                    Dim refSheet As GarvanorCOMAddIn.Worksheet = fusBook.Worksheets(FusionRefSheet)
                    Try
                        If refSheet.Range("A1").Value <> "" Then
                            MsgBox(msgPreTranCellOpen, MsgBoxStyle.Exclamation, titleFusionExclamation)
                            Exit Sub
                        End If
                    Finally
                        ReleaseObject(refSheet)
                    End Try
                    ' In the paired case a translated document already exists, so confirmation is
                    ' always asked.
                    If MsgBox(msgPreTranOverwrite, MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, titleFusionExclamation) <> MsgBoxResult.Yes Then
                        Exit Sub
                    End If
                    oriBook.Activate()
                    strFileName = oriBook.FullName
                End If
            End If
            ' With no pair, or with a book outside the pair active, no name was taken above: the
            ' active book is pretranslated as an unpaired book.
            If strFileName = "" Then
                If IsFileFusion(CurBook.Name) Then
                    MsgBox(msgProcessFusionFile, MsgBoxStyle.OkOnly, titleFusionExclamation)
                    Exit Sub
                End If
                strFileName = CurBook.FullName
                ' An unpaired book asks for confirmation only when a translated file is found for
                ' it.
                If TranslatedFileExists(strFileName) Then
                    If MsgBox(msgPreTranOverwrite, MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, titleFusionExclamation) <> MsgBoxResult.Yes Then
                        Exit Sub
                    End If
                End If
            End If
            FusionServer = GetFusionServerNoCreate()
            FusionServer.PreTranslateXL(strFileName, GetActiveWindow())
        Finally
            ReleaseWorkbook()
        End Try
    End Sub
    Public Sub Cleanup()
        GetCurWorkbook()
        Try
            If CurBook Is Nothing Then
                MsgBox(msgProcessNoFile, MsgBoxStyle.OkOnly, titleFusionExclamation)
                Exit Sub
            ElseIf isSet() And Not fusBook Is Nothing And Not oriBook Is Nothing Then
                If StrComp(CurBook.Name, fusBook.Name, CompareMethod.Text) = 0 Or StrComp(CurBook.Name, oriBook.Name, CompareMethod.Text) = 0 Then
                    fusBook.Activate()
                    Dim refSheet As GarvanorCOMAddIn.Worksheet = fusBook.Worksheets(FusionRefSheet)
                    Try
                        If refSheet.Range("A1").Value <> "" Then
                            MsgBox(msgCleanupCellOpen, MsgBoxStyle.Exclamation, titleFusionExclamation)
                            Call SetReady()
                            Exit Sub
                        End If
                    Finally
                        ReleaseObject(refSheet)
                    End Try
                    oriBook.Activate()
                End If
            End If
            CurBook = CurApp.ActiveWorkbook
            FusionServer = GetFusionServerNoCreate()
            FusionServer.CleanupXL(CurBook.FullName, GetActiveWindow())
        Finally
            ReleaseWorkbook()
        End Try
    End Sub
End Module
