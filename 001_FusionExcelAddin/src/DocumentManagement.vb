' Defines numeric document-type codes and property-name strings for tagging documents, plus
' IsDocumentReady, which is True only when IsFusionRunning(False) succeeds and IsBusy() is false.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Public Module DocumentManagement

    Public Const dtUnknown = 0
    Public Const dtOriginal = 1
    Public Const dtPreTranslate = 2
    Public Const dtWorking = 3
    Public Const dtCleaned = 4
    Public Const dtApproved = 5

    Public Const fpDocumentType As String = "fpDocumentType"
    Public Const fpDocumentTotalSourceWords As String = "fpTotalSourceWords"
    Public Const fpDocumentSubSourceWords As String = "fpSubSourceWords"
    Public Const fpIsSourceSegmentNew As String = "fpIsSourceSegmentNew"

    Public Function IsDocumentReady() As Boolean
        ' Or does not short-circuit, so IsBusy() is called even when the first test already fails.
        If IsFusionRunning(False) = False Or IsBusy() = True Then IsDocumentReady = False Else IsDocumentReady = True
        HandleError("Fusion")
    End Function

End Module
