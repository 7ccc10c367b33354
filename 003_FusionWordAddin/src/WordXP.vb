' Turns off three Word paste and selection options on CurApp and keeps their earlier values in
' module fields so RestoreXPPaste can put them back. SaveXPPaste must run first, and calling it
' twice before restoring saves False over the real values.
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Module WordXP
    Public SaveSmartCutPaste As Boolean
    Public SaveSmartParaSelection As Boolean
    Public SavePasteAdjustParagraphSpacing As Boolean
    Sub SaveXPPaste()
        SaveSmartCutPaste = CurApp.Options.PasteSmartCutPaste
        CurApp.Options.PasteSmartCutPaste = False
        SaveSmartParaSelection = CurApp.Options.SmartParaSelection
        CurApp.Options.SmartParaSelection = False
        SavePasteAdjustParagraphSpacing = CurApp.Options.PasteAdjustParagraphSpacing
        CurApp.Options.PasteAdjustParagraphSpacing = False
    End Sub

    ''' <summary>
    ''' The fields start as False, so calling this before any SaveXPPaste switches all three options
    ''' off instead of restoring them.
    ''' </summary>
    Sub RestoreXPPaste()
        CurApp.Options.PasteSmartCutPaste = SaveSmartCutPaste
        CurApp.Options.SmartParaSelection = SaveSmartParaSelection
        CurApp.Options.PasteAdjustParagraphSpacing = SavePasteAdjustParagraphSpacing
    End Sub
End Module
