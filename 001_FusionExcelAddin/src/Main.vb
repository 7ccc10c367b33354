Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Runtime.InteropServices
Partial Public Module Main
#Region " Global Functions "

    '************************************************
    ' Global Shared Constants
    '************************************************
    Public Const FusionSuffix As String = "_(Fusion)"
    Public Const ExcelSuffix11 As String = ".xls"
    Public Const ExcelSuffix12 As String = ".xlsx"
    ''' <summary>
    ''' The accepted extensions are stored as one string with a colon between each entry.
    ''' </summary>
    Public Const ExcelExtensions As String = ".xls:.xlsx:.xlsm"

    '************************************************
    ' Global Private Functions
    '************************************************
    Public Function GetActiveWindow() As IntPtr
        Return If(System.Windows.Forms.Form.ActiveForm Is Nothing, IntPtr.Zero, System.Windows.Forms.Form.ActiveForm.Handle)
    End Function

    Sub Sleep(ByVal dwMilliseconds As Integer)
        System.Threading.Thread.Sleep(dwMilliseconds)
    End Sub


#End Region 'Global Functions

#Region " Global Variables "

    Public Score As Long
    Public ExtensionsList() As String
    Public cellText As String
    Public transText As String
    Private FullCount As Long

    Public NotReady As Boolean
    Public Const GetTranslation As Boolean = True
    Public rangeFirst As String 'First cell in a PT segment
    Public rangeLast As String 'Last cell in a PT segment
    Public sheet As Excel.Worksheet 'to hold the current reference WS
    Public chartAxes(5) As String  'Names of the chart axis

    Public tBoxName As String 'Name of the textbox in the workbook

    Public docsSet As Boolean
    Public isReady As Boolean
    Public isCancel As Boolean
    Public canClean As Boolean
    Public isPTCellEmpty As Boolean
    Public skipHidden As Boolean
    Public chartSeries() As String  'handles chart series elements
    Public chartTitle As String  'handles chart series elements
    Public numSeries As Integer  'total number of series in chart
    Public Translation As String
    Public mappingStr As String
    Public isDisplayBookPair As Integer

  
    '****************************************************
    'Types of files for: Open File(s).
    '****************************************************
    Public Const FROM_EXCEL As Integer = 1

    '************************************************
    'Operation type
    '************************************************
    Public Const CleanWB As Integer = 3
    ''' <summary>
    ''' These operation codes are distinct values from 0 to 3.
    ''' </summary>
    Public Const PreTrWB As Integer = 2
    Public Const AnalyWB As Integer = 1
    Public Const ManTran As Integer = 0

    ''' <summary>
    ''' These codes say which kind of element is being translated.
    ''' </summary>
    Public Const CellType As Integer = 0
    Public Const ChartType As Integer = 1
    Public Const TBoxType As Integer = 2
    Public Const TCommentType As Integer = 3
    Public Const FontFont As Integer = 0
    Public Const FontStyle As Integer = 1
    Public Const FontUnder As Integer = 2

    '************************************************
    'for clipboard testing
    '************************************************
    Private Const CF_UNICODETEXT As Integer = 13

    '************************************************
    'for rows and columns in Excel 2007
    '************************************************
    Public Const MAXROWS2003 As Integer = 65536
    Public Const MAXCOLS2003 As Integer = 256
    Public Const MAXROWS2007 As Integer = 1048576
    Public Const MAXCOLS2007 As Integer = 16384

#End Region 'Global Variables

#Region "Global Messages"

    '************************************************
    ' Global messages
    '************************************************

    Public Const msgFusionNotRunning As String = "Fusion Translate is not running!" & vbCrLf & vbCrLf & _
                                        "Please launch Fusion Translate and try again."

    Public Const msgSelectionHidden As String = "The selected element is hidden." & vbCrLf & _
                                                "Make a new selection or change your setting in the Project Options."

    Public Const msgCellNotValid As String = "The current cell in not valid." & vbCrLf & _
                                             "Please select another cell to translate."

    Public Const msgCellEmpty As String = "Current cell is empty." & vbCrLf & _
                                          "Please select another cell to translate."

    Public Const msgCellIsFormula As String = "Current cell contains a formula, not text. " & _
                                                "Please select another cell to translate."

    Public Const msgCellNothingToTranslate As String = "The current cell doesn't contain any valid text to translate." & _
                                                       vbCrLf & "Please select another cell to translate."

    Public Const msgAnotherCellOpen As String = "Another cell is already open." & vbCrLf & _
                                                "Please close it before continuing."

    Public Const msgTBoxNotValid As String = "There are non valid segments in the Textbox." & vbCrLf & _
                                             "Please select another Textbox to translate."

    Public Const msgObjectNotHandled As String = "Fusion cannot handle this type of object." & vbCrLf & _
                                                "Please select another part of the workbook to translate."

    Public Const msgChartNotValid As String = "There are no valid segments in the chart." & _
                                                vbCrLf & "Please select another chart to translate."

    Public Const msgErrorPasting As String = "There was a problem pasting the translation into the target workbook." & _
                                                    vbCrLf & "Would you like to retry or cancel the process?"

    Public Const msgNoUpCell As String = "There are no valid cells higher in the column. Cannot open up cell!"

    Public Const msgNoDownCell As String = "There are no valid cells lower in the column. Cannot open down cell!"

    Public Const msgNoLeftCell As String = "There are no valid cells to the left in the row . Cannot open left cell!"

    Public Const msgNoRightCell As String = "There are no valid cells to the right in the row . Cannot open right cell!"
    Public Const msgAnalyseCellOpen As String = "A cell is currently open for translation." & vbCrLf & _
                                                "Please close the cell before launching the Analyse function."

    Public Const msgPreTranCellOpen As String = "A cell is currently open for translation." & vbCrLf & _
                                                "Please close the cell before launching the Pretranslate function."

    Public Const msgCleanupCellOpen As String = "A cell is currently open for translation." & vbCrLf & _
                                                "Please close the cell before launching the Cleanup function."

    Public Const msgPreTranOverwrite As String = "A translated document already exists for the file. " & _
                                                 "If you proceed, the translated document will be overwritten." & vbCrLf & vbCrLf & _
                                                 "Are you sure you want to proceed with the Pretranslation?"

    Public Const msgProcessFusionFile As String = "The file you are trying to process appears to be a non-cleaned translation file." & _
                                                vbCrLf & vbCrLf & _
                                                "Please select another file."

    Public Const msgProcessNoFile As String = "This command is not available because no workbook is open!"

    Public Const msgInvalidFile As String = "The file you selected cannot be translated with Fusion." & _
                                            vbCrLf & vbCrLf & _
                                            "Please select another file for translation."

    Public Const msgClearMappingFusBookNotFocused As String = "Wrong workbook selected!" & vbCrLf & vbCrLf & _
                                                               "Please bring the target workbook into focus, " & _
                                                               "and select the object for which you wish to" & vbCrLf & _
                                                               "clear the mapping information, then try again."

    Public Const msgErrorRefSheetExists As String = "A worksheet in this workbook uses the name reserved for Fusion." & vbCrLf & _
                                                    "Please contact Fusion tech-support."

    Public Const msgCannotTranslateProtectedSheet As String = "Fusion cannot translate protected sheets." & vbCrLf & _
                                                              "Remove the protection first, then try again."

    '************************************************
    ' Global titles
    '************************************************
    Public Const titleFusionExclamation As String = "Fusion Warning"
    Public Const titleFusionConfirm As String = "Fusion Confirmation"
    Public Const titleFusionOpen As String = "Open File For Translation"

    '************************************************
    ' Global resource
    '************************************************
    Public Const FusionToolbar As String = "Fusion Excel Bar"
    Public Const FusionMenu As String = "F&usion"

#End Region 'Global Messages

#Region "Open Book Code"

    '*********************************************************************
    ' Function:		OpenBookFusionManual()
    '
    ' Purpose:		Entry Point via Open File for Translation
    '                
    ' Inputs:		None
    '               
    ' Changes:		
    '************************************************************************

    Public Sub OpenBookFusionManual()

        Dim fileName As String = ""
        If IsFusionRunning(False) = False Then
            Exit Sub
        End If

        Dim openDialog As Microsoft.Office.Core.FileDialog

        openDialog = CurApp.FileDialog(Microsoft.Office.Core.MsoFileDialogType.msoFileDialogOpen)

        openDialog.Title = titleFusionOpen
        openDialog.AllowMultiSelect = False
        openDialog.Filters.Clear()

        openDialog.Filters.Add("Excel Files", "*.xls; *.xlsx; *.xlsm", 1)

        ' Show returns -1 when the user confirms, and -1 equals True in VB. Single selection means
        ' item 1 is the only entry.
        If openDialog.Show = True And openDialog.SelectedItems.Count = 1 Then
            fileName = openDialog.SelectedItems.Item(1)
        End If

        openDialog = Nothing

        ' An empty fileName means the dialog was cancelled or nothing was chosen.
        If fileName = "" Then
            Exit Sub
        End If

        OpenBookFusion(fileName)
    End Sub

    '*********************************************************************
    ' Function:		OpenBookFusion(string strName)
    '
    ' Purpose:		Entry Point via custom menu
    '                
    ' Inputs:		file name
    '               
    ' Changes:		
    '************************************************************************
    Public Sub OpenBookFusion(ByVal strName As String)
        Dim fileName As String = ""
        Dim pairName As String = ""
        Dim ext As String
        Dim pair As Boolean
        fileName = strName
        ' This is reset on every open, so a value left from a previous pair is not reused.
        isDisplayBookPair = 0 'initialize.
        ext = GetFileExtension(strName)
        ' Files without an accepted extension are refused before anything is opened.
        If ext = "" Then
            MsgBox(msgInvalidFile, MsgBoxStyle.Critical, titleFusionExclamation)
            Exit Sub
        End If

        pair = IsFileFusion(fileName)
        ' Any failure to open the file the user picked ends at Err1 with nothing else changed.
        On Error GoTo Err1
        If pair = True Then
            pairName = fileName
            fusBook = GetWorkbook(pairName)
            ' An already open book is reused instead of being opened a second time.
            If fusBook Is Nothing Then
                fusBook = CurApp.Workbooks.Open(pairName)
            End If
        Else

            oriBook = GetWorkbook(fileName)
            If oriBook Is Nothing Then
                oriBook = CurApp.Workbooks.Open(fileName)
            End If
        End If

        If pair = True Then
            ' From here on, a failure means the original beside the chosen copy is missing. Err1
            ' would give the wrong message.
            On Error GoTo Err2
            ' The selected file is the translated copy, so the original's name is found by taking
            ' out the first occurrence of the suffix and extension, ignoring case. For example,
            ' "Book_(Fusion).xlsx" becomes "Book.xlsx".
            fileName = Replace(pairName, FusionSuffix & ext, ext, 1, 1, CompareMethod.Text)
            oriBook = GetWorkbook(fileName)
            If oriBook Is Nothing Then
                oriBook = CurApp.Workbooks.Open(fileName)
            End If
            ' The handler covers finding and opening the books only; a failure while the pair is
            ' shown is raised as it is.
            On Error GoTo 0
            ' docsSet is set only after both books of the pair are held.
            docsSet = True
            DisplayBookPair(True)
            Exit Sub
        Else
            ' If the copy cannot be found or opened, control jumps to FusionSelected, which
            ' creates the copy from the original.
            On Error GoTo FusionSelected
            ' The copy's name is built by putting the suffix in front of the first occurrence of
            ' the extension, ignoring case. For example, "Book.xlsx" becomes "Book_(Fusion).xlsx".
            pairName = Replace(fileName, ext, FusionSuffix & ext, 1, 1, CompareMethod.Text)
            fusBook = GetWorkbook(pairName)  'checks for already opened file
            If fusBook Is Nothing Then
                fusBook = CurApp.Workbooks.Open(pairName)
                
            End If
            ' As above; here a failure while the pair is shown must not make a new copy over the
            ' one just opened.
            On Error GoTo 0
            docsSet = True
            DisplayBookPair(True)
            Exit Sub
        End If


FusionSelected:

        OpenNewBook(fileName, pairName)


        ' This Exit Sub is needed because the error labels below share the same body. Without it,
        ' a successful OpenNewBook would fall into Err1 and show a false error.
        Exit Sub

Err1:

        MsgBox("Could not open selected file.")
        Exit Sub

Err2:

        MsgBox("Fusion could not find the original file." & vbCrLf & _
            "Please make sure the original and translated copy are located" & _
            " in the same folder.")
        Exit Sub

    End Sub

    '*********************************************************************
    ' Function:		OpenNewBook(string FileName, string PairName)
    '
    ' Purpose:		Enters new rows in Fusion xls file
    '                
    ' Inputs:		original file name
    '               file name of the target translated file
    '               
    ' Changes:		
    '************************************************************************
    Public Sub OpenNewBook(ByVal FileName As String, ByVal PairName As String)

        'this sub is called if a cleaned file is selected when asking for an orginal
        'fusBook becomes the original book.  As soon as one more cell is translated, the fusBook becomes the file with _(fusion)
        'added to the suffix (a.xls becomes a_(fusion).xls

        oriBook.Activate()

        ' oriBook was just activated, so tbook refers to the original book.
        Dim tbook As Excel.Workbook = CurApp.ActiveWorkbook
        Dim sht As Excel.Worksheet
        Try
            For Each sht In tbook.Worksheets
                ' A sheet already using the reserved name, in any case, stops the copy from being
                ' made. Any other exception in this Try block shows its own message.
                If StrComp(sht.Name, FusionRefSheet, vbTextCompare) = 0 Then
                    Throw New Exception(msgErrorRefSheetExists)
                End If
            Next sht

            ' Books in other formats are copied with SaveCopyAs. tbook keeps its own name, and the
            ' copy is opened, which also makes it the active book.
            If Not tbook.FileFormat = Excel.XlFileFormat.xlOpenXMLWorkbook And Not tbook.FileFormat = Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled Then
                tbook.SaveCopyAs(PairName)
                CurApp.Workbooks.Open(PairName)
                fusBook = CurApp.ActiveWorkbook
                docsSet = True 'updated 1.0.0.2
            Else
                ' For xlsx and xlsm, SaveAs renames the open book itself to PairName, so it
                ' becomes fusBook. The original then has to be reopened from FileName, which makes
                ' it active. fusBook is activated again afterwards.
                tbook.SaveAs(PairName, tbook.FileFormat)
                fusBook = CurApp.ActiveWorkbook
                CurApp.Workbooks.Open(FileName)
                oriBook = CurApp.ActiveWorkbook
                fusBook.Activate()
                docsSet = True
            End If

            ' The reference sheets are added to the copy only, and the copy is saved so they are
            ' kept on disk.
            CreateRefSheets()
            fusBook.Save()
            DisplayBookPair(True)
        Catch ex As Exception
            MsgBox(ex.Message)
            ' No pair was made, so isSet tells the callers so.
            docsSet = False
        Finally
            ReleaseObject(tbook)
        End Try

    End Sub

#End Region ' OpenBook Code 

#Region " Open Selection Code"

    '************************************************
    ' Function OpenSelection
    ' Purpose:  This function is called by the final
    '           'Launch Fusion' common dialog.  It reads
    '           the selection and then opens the correct 
    '           object type.
    '************************************************

    Public Sub OpenSelection()
        Dim SelStr As String

        If IsFusionRunning(False) = False Then
            Exit Sub
        End If

        If SyncDocs() = False Then
            Exit Sub
        End If

        GetSkipHidden()

        ' Hidden selections are refused only when the skip-hidden option is on. GetSkipHidden has
        ' to run first to load that option.
        If skipHidden = True And CheckHiddenSelection() = True Then
            MsgBox(msgSelectionHidden, MsgBoxStyle.Exclamation, titleFusionExclamation)
            Exit Sub
        End If

        GetCurSheet()
        GetCurSel()
        ' Screen updates are turned off while the object opens. The Finally block turns them back
        ' on even when an open fails.
        CurApp.ScreenUpdating = False

        Try
            ' A chart sheet is not a Worksheet, so it is routed to OpenChart before the selection
            ' type is examined.
            If TypeOf CurSheet Is Excel.Chart Then
                OpenChart(0, 0)
            ElseIf TypeOf CurSheet Is Excel.Worksheet Then
                ' TypeName gives the COM class name of the selection. Every chart element below is
                ' opened as a whole chart.
                SelStr = TypeName(CurSelection)

                Select Case SelStr

                    Case "Range" : OpenCell()

                    Case "ChartObject" : OpenChart(0, 0)
                    Case "ChartArea" : OpenChart(0, 0)
                    Case "Axis" : OpenChart(0, 0)
                    Case "AxisTitle" : OpenChart(0, 0)
                    Case "ChartTitle" : OpenChart(0, 0)
                    Case "Legend" : OpenChart(0, 0)
                    Case "LegendEntry" : OpenChart(0, 0)
                    Case "PlotArea" : OpenChart(0, 0)
                    Case "Series" : OpenChart(0, 0)
                    Case "DataTable" : OpenChart(0, 0)

                    Case "TextBox" : OpenTextBox(0, 0)

                    Case Else : ShowInStatusBar("Fusion cannot open this type of element.")

                End Select
            Else
                ShowInStatusBar("Fusion cannot open this type of element.")
            End If
        Finally
            CurApp.ScreenUpdating = True
            ReleaseSheet()
            ReleaseSel()
        End Try

    End Sub

#Region "Open cells code"

    '************************************************
    ' Function:		OpenCell()
    ' Purpose:	    Opens a selected cell in the fusBook
    ' Inputs:	    None
    '************************************************

    Public Sub OpenCell()
        Dim temp As Excel.Range
        Dim oriObj As Object

        If isSet() = False Then
            If SetDocs(False) = False Then
                'problem reading book
                Exit Sub
            End If
        End If

        'can't go any further if both documents are not ready
        If IsDocumentReady() = False Then
            Exit Sub
        End If

        Main.SetBusy()

        GetCurSheet()

        Try
            fusBook.Activate()
            ' A copy without reference sheets (error 9) gets them here; any other error is raised
            ' again by the second lookup.
            Try
                sheet = fusBook.Sheets(FusionRefSheet)
            Catch
                If Err.Number = 9 Then
                    CreateRefSheets()
                End If
                sheet = fusBook.Sheets(FusionRefSheet)
            End Try
            GetCurCell()
            Try
                ' A non-empty A1 on the reference sheet marks a cell that is still open. Only one
                ' cell may be open at a time. SetCell comes after this check, so a refused open
                ' keeps the open element's type in C2.
                If (sheet.Range("A1").Value <> "") Then
                    MsgBox(msgAnotherCellOpen, MsgBoxStyle.Exclamation, titleFusionExclamation)
                    SetReady()
                    Exit Sub
                End If
                SetCell()
                ' Validity is judged on the same address in the same-named sheet of the original
                ' book. Both books must therefore share sheet names.
                oriObj = oriBook.Sheets(CurSheet.Name)
                temp = oriObj.Range(CurCell.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1))
                ' A True result from SkipCell means the source cell is refused.
                If SkipCell(temp, True) = True Then
                    MsgBox(msgCellNotValid, MsgBoxStyle.Exclamation, titleFusionExclamation)
                    SetReady()
                    Exit Sub
                End If

                DoOpenCell(CurCell.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1), 0, 0)

            Finally
                ReleaseObject(sheet)
                ReleaseCell()
            End Try
        Finally
            ReleaseSheet()
            ' This Finally runs even after the early Exit Sub calls above, so SetReady always runs
            ' at least once.
            SetReady()
        End Try

    End Sub

    '************************************************
    ' Function:		OpenNextCell()
    ' Purpose:	    Opens the next valid cell in the sequence [Up, Down, Right, Left]
    ' Inputs:	    NextCell - orientation of the next cell
    '               cur - Optionnal argument to determine where the sub is called 
    '               from (progress bar in pretranslate and cleanup)
    '************************************************

    Public Sub OpenNextCell(ByVal NextCell As String, ByVal cur As Integer, ByVal tot As Integer)
        Dim usedLeft As Integer
        Dim usedTop As Long
        Dim usedRight As Integer
        Dim usedBottom As Long
        Dim rowStep As Integer = 0
        Dim colStep As Integer = 0
        Dim msgNoCell As String = ""
        Dim oriSheet As Excel.Worksheet
        Dim cell As Excel.Range = Nothing

        If isSet() = False Then
            If SetDocs(False) = False Then
                Exit Sub
            End If
        End If

        ' Until a cell is opened, the batch callers see an empty cell and the end of the column.
        isPTCellEmpty = True
        currentRow = -1

        ' A cell Fusion has just closed is still marked open in A1. Closing it moves its refs to
        ' D1/F1, where the walk starts.
        If fusBook.Sheets(FusionRefSheet).Range("A1").value <> "" Then
            DoCloseCell()
        End If

        Select Case NextCell
            Case "up" : rowStep = -1 : msgNoCell = msgNoUpCell
            Case "down" : rowStep = 1 : msgNoCell = msgNoDownCell
            Case "left" : colStep = -1 : msgNoCell = msgNoLeftCell
            Case "right" : colStep = 1 : msgNoCell = msgNoRightCell
            Case "on"
            Case Else
                ' No direction: the cell is only closed.
                Exit Sub
        End Select

        SetBusy()
        SetCell()
        GetSkipHidden()
        Try
            address = fusBook.Sheets(FusionRefSheet).Range("D1").value
            sheetName = fusBook.Sheets(FusionRefSheet).Range("F1").value
            ' "on" opens the active cell; the walk also starts there when no previous cell is
            ' recorded.
            If NextCell = "on" Or address = "" Or sheetName = "" Then
                GetCurSheet()
                GetCurCell()
                sheetName = CurSheet.Name
                address = CurCell.Address
                ReleaseCell()
                ReleaseSheet()
            End If
            ' Validity is judged on the original book, as OpenCell does.
            oriSheet = oriBook.Worksheets(sheetName)
            cell = oriSheet.Range(address)
            If NextCell <> "on" Then
                FindUsedRange(oriSheet, usedTop, usedBottom, usedLeft, usedRight)
                ' Each pass moves one cell in the direction until a cell is found that SkipCell
                ' does not skip; the used range's edge ends the walk with nothing opened.
                Do
                    If cell.Row + rowStep < usedTop Or cell.Row + rowStep > usedBottom Or _
                        cell.Column + colStep < usedLeft Or cell.Column + colStep > usedRight Then
                        If Not PreTranslateRunning And Not AnalyseRunning Then
                            MsgBox(msgNoCell, MsgBoxStyle.Exclamation, titleFusionExclamation)
                        End If
                        Exit Sub
                    End If
                    cell = oriSheet.Cells(cell.Row + rowStep, cell.Column + colStep)
                Loop While SkipCell(cell, True)
            End If
            currentRow = cell.Row
            isPTCellEmpty = False

            ' Both books select the cell and the target stays active, as after OpenCell, so the
            ' translation is pasted into the target.
            oriBook.Activate()
            oriSheet.Activate()
            cell.Select()
            fusBook.Activate()
            fusBook.Worksheets(sheetName).Activate()
            fusBook.Worksheets(sheetName).Range(cell.Address).Select()
            DoOpenCell(cell.Address, cur, tot)
        Finally
            ReleaseObject(cell)
            SetReady()
        End Try
    End Sub

    Public Sub OpenNextCellProcess(ByVal NextCell As String, ByVal cur As Integer, _
                    ByVal tot As Integer)
        'sends the switch that "disables" some code 
        'in CopyResult and AddMapping Info
        'in this particular instance
        isReady = False
        ' These are cleared before moving, so a flag or translation left from the previous cell is
        ' never pasted into the next one.
        isPTCellEmpty = False
        Translation = ""
        OpenNextCell(NextCell, cur, tot)
        ' The result is written only when the new cell holds text and no analysis is running.
        ' Analysis reads cells without changing the target book.
        If Not isPTCellEmpty And Not AnalyseRunning Then
            CopyResult(Translation)
            AddMappingInfo(mappingStr)
        End If
    End Sub

    Public Sub OpenNextCellFusion(ByVal NextCell As String)
        ' Screen updates are restored in Finally, so an error while moving does not leave Excel
        ' frozen.
        CurApp.ScreenUpdating = False
        Try
            OpenNextCell(NextCell, 0, 0)
        Finally
            CurApp.ScreenUpdating = True
        End Try
    End Sub

#End Region 'OpenNextCell code

#End Region  'Open Selection Code
End Module
