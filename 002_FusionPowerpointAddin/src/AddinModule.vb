''' <summary>
''' Connects PowerPoint's user interface to the translation routines. Each command-bar button,
''' ribbon button and keyboard-shortcut handler only calls one routine or sets the HandleShortcuts
''' flag, so several controls share one action: mbNextSegment, cbbCSNG, rbCSNG and ALT_DOWN all call
''' NextSegment. The constructor turns on visual styles before the designer builds the controls. The
''' PresentationClose handler keeps the sourcePP and targetPP references, and the isSet flag that
''' pairs them, in step with the presentations PowerPoint still has open. Public Ext_ methods
''' forward analyse, translate, cleanup, companion replacement and text export to outside callers
''' with their arguments unchanged.
''' </summary>
<System.Runtime.InteropServices.Guid("AE1BFC18-ECDF-4F73-BEC0-2493C62E4202"), System.Runtime.InteropServices.ProgId("FusionPowerpointAddin.AddinModule")> _
Public Class AddinModule

    Public Sub New()
        MyBase.New()
        ' Visual styles apply only to Windows Forms controls created after this call, so it must
        ' come before InitializeComponent builds the designer's components.
        System.Windows.Forms.Application.EnableVisualStyles()
        'This call is required by the Add-in Express designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shadows the base property to return the running module already typed as AddinModule. CType
    ''' throws if the base instance is of another type and passes Nothing through.
    ''' </summary>
    Public Shared Shadows ReadOnly Property CurrentInstance() As AddinModule
        Get
            Return CType(AddinExpress.MSO.ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property

    ''' <summary>
    ''' Typed view of HostApplication; the text-export button reads the active presentation through
    ''' it.
    ''' </summary>
    Public ReadOnly Property PowerPointApp() As Microsoft.Office.Interop.PowerPoint._Application
        Get
            Return CType(HostApplication, Microsoft.Office.Interop.PowerPoint._Application)
        End Get
    End Property

    ''' <summary>
    ''' Command-bar handlers receive only sender and ignore it. Each forwards to one routine with no
    ''' arguments, so any change in behaviour belongs in the called routine.
    ''' </summary>
    Private Sub cbFixPres_Click(ByVal sender As Object) Handles cbFixPres.Click
        FixPresentation()
    End Sub


    ''' <summary>
    ''' ClearCurInfoInTags is also reached from rbClearRefs.
    ''' </summary>
    Private Sub mbClearRefs_Click(ByVal sender As Object) Handles mbClearRefs.Click
        ClearCurInfoInTags()
    End Sub

    Private Sub mbRestoreSlide_Click(ByVal sender As Object) Handles mbRestoreSlide.Click
        RestoreSlide()
    End Sub


    Private Sub mbRestoreShape_Click(ByVal sender As Object) Handles mbRestoreShape.Click
        RestoreShape()
    End Sub

    ''' <summary>
    ''' In this file, HandleShortcuts is set to False by this handler and rbDisableSC_OnClick, and
    ''' to True by mbActivateSC and rbActivateSC. No handler here reads the flag.
    ''' </summary>
    Private Sub mbDisableSC_Click(ByVal sender As Object) Handles mbDisableSC.Click
        HandleShortcuts = False
    End Sub

    Private Sub mbActivateSC_Click(ByVal sender As Object) Handles mbActivateSC.Click
        HandleShortcuts = True
    End Sub

    Private Sub mbCleanup_Click(ByVal sender As Object) Handles mbCleanup.Click
        Cleanup()
    End Sub

    Private Sub mbPretranslate_Click(ByVal sender As Object) Handles mbPretranslate.Click
        PreTranslate()
    End Sub

    Private Sub mbAnalyse_Click(ByVal sender As Object) Handles mbAnalyse.Click
        Analyse()
    End Sub

    Private Sub mbProfileOptions_Click(ByVal sender As Object) Handles mbProfileOptions.Click
        ProfileOptions()
    End Sub

    Private Sub mbCompanion_Click(ByVal sender As Object) Handles mbCompanion.Click
        Companion()
    End Sub

    ''' <summary>
    ''' AddAsNewTranslation has five entry points: this button, cbbNewTranslation, rbNewTranslation,
    ''' and the ALT_SHIFT_N and CTRL_ALT_H shortcuts.
    ''' </summary>
    Private Sub mbNewTranslation_Click(ByVal sender As Object) Handles mbNewTranslation.Click
        AddAsNewTranslation()
    End Sub

    Private Sub mbSearchText_Click(ByVal sender As Object) Handles mbSearchText.Click
        SearchFusionTranslate()
    End Sub

    Private Sub mbCloseSave_Click(ByVal sender As Object) Handles mbCloseSave.Click
        CloseSegment()
    End Sub

    Private Sub mbClose_Click(ByVal sender As Object) Handles mbClose.Click
        CloseSegmentNoSave()
    End Sub

    Private Sub mbPrevSegment_Click(ByVal sender As Object) Handles mbPrevSegment.Click
        PreviousSegment()
    End Sub

    Private Sub mbNextSegment_Click(ByVal sender As Object) Handles mbNextSegment.Click
        NextSegment()
    End Sub

    Private Sub mbShrink_Click(ByVal sender As Object) Handles mbShrink.Click
        ShrinkSegment()
    End Sub

    Private Sub mbExpand_Click(ByVal sender As Object) Handles mbExpand.Click
        ExpandSegment()
    End Sub

    Private Sub mbCopySource_Click(ByVal sender As Object) Handles mbCopySource.Click
        CopySourceToTarget()
    End Sub

    Private Sub mbRestoreSource_Click(ByVal sender As Object) Handles mbRestoreSource.Click
        RestoreSource()
    End Sub


    ''' <summary>
    ''' The two open commands differ: OpenGet buttons and ALT_HOME call OpenSegment, while plain
    ''' Open buttons and CTRL_ALT_HOME call OpenSegmentNoGet.
    ''' </summary>
    Private Sub mbOpenGet_Click(ByVal sender As Object) Handles mbOpenGet.Click
        OpenSegment()
    End Sub

    Private Sub mbOpen_Click(ByVal sender As Object) Handles mbOpen.Click
        OpenSegmentNoGet()
    End Sub

    Private Sub mbStartTranslation_Click(ByVal sender As Object) Handles mbStartTranslation.Click
        OpenPPFusionManual()
    End Sub

    ''' <summary>
    ''' The cbb handlers repeat the mb set for a second group of command-bar controls and map to the
    ''' same routines.
    ''' </summary>
    Private Sub cbbOpen_Click(ByVal sender As Object) Handles cbbOpen.Click
        OpenSegmentNoGet()
    End Sub

    Private Sub cbbOpenGet_Click(ByVal sender As Object) Handles cbbOpenGet.Click
        OpenSegment()
    End Sub

    Private Sub cbbRestoreSource_Click(ByVal sender As Object) Handles cbbRestoreSource.Click
        RestoreSource()
    End Sub

    Private Sub cbbCopySource_Click(ByVal sender As Object) Handles cbbCopySource.Click
        CopySourceToTarget()
    End Sub

    Private Sub cbbExpand_Click(ByVal sender As Object) Handles cbbExpand.Click
        ExpandSegment()
    End Sub

    Private Sub cbbShrink_Click(ByVal sender As Object) Handles cbbShrink.Click
        ShrinkSegment()
    End Sub

    ''' <summary>
    ''' CSNG leads to NextSegment and CSPG to PreviousSegment, matching the ALT_DOWN and ALT_UP
    ''' shortcuts.
    ''' </summary>
    Private Sub cbbCSNG_Click(ByVal sender As Object) Handles cbbCSNG.Click
        NextSegment()
    End Sub

    Private Sub cbbCSPG_Click(ByVal sender As Object) Handles cbbCSPG.Click
        PreviousSegment()
    End Sub

    ''' <summary>
    ''' Close without saving (CloseSegmentNoSave) and close with saving (CloseSegment via cbbCS) are
    ''' separate controls.
    ''' </summary>
    Private Sub cbbClose_Click(ByVal sender As Object) Handles cbbClose.Click
        CloseSegmentNoSave()
    End Sub

    Private Sub cbbCS_Click(ByVal sender As Object) Handles cbbCS.Click
        CloseSegment()
    End Sub

    Private Sub cbbSearchText_Click(ByVal sender As Object) Handles cbbSearchText.Click
        SearchFusionTranslate()
    End Sub

    Private Sub cbbNewTranslation_Click(ByVal sender As Object) Handles cbbNewTranslation.Click
        AddAsNewTranslation()
    End Sub

    Private Sub cbbCleanUp_Click(ByVal sender As Object) Handles cbbCleanUp.Click
        Cleanup()
    End Sub

    Private Sub cbbCompanion_Click(ByVal sender As Object) Handles cbbCompanion.Click
        Companion()
    End Sub

    Private Sub cbbProfileOptions_Click(ByVal sender As Object) Handles cbbProfileOptions.Click
        ProfileOptions()
    End Sub

    Private Sub cbbStartTranslation_Click(ByVal sender As Object) Handles cbbStartTranslation.Click
        OpenPPFusionManual()
    End Sub

    ''' <summary>
    ''' Ribbon handlers get the ribbon control and a pressed state but ignore both, so a toggle
    ''' button runs the same routine whichever way it is pressed.
    ''' </summary>
    Private Sub rbCSNG_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCSNG.OnClick
        NextSegment()
    End Sub

    ''' <summary>
    ''' Although named with the mb prefix, this handler takes the ribbon OnClick signature.
    ''' </summary>
    Private Sub mbCSPG_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles mbCSPG.OnClick
        PreviousSegment()
    End Sub

    Private Sub rbCS_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCS.OnClick
        CloseSegment()
    End Sub

    ''' <summary>
    ''' The handler name keeps the control's spelling rbResore, which must match the designer's
    ''' field for Handles to bind.
    ''' </summary>
    Private Sub rbResore_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbResore.OnClick
        RestoreSource()
    End Sub

    Private Sub rbNewTranslation_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbNewTranslation.OnClick
        AddAsNewTranslation()
    End Sub

    Private Sub rbSearch_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbSearch.OnClick
        SearchFusionTranslate()
    End Sub

    Private Sub rbOpen_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbOpen.OnClick
        OpenSegmentNoGet()
    End Sub

    Private Sub rbClose_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbClose.OnClick
        CloseSegmentNoSave()
    End Sub

    Private Sub rbExpand_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbExpand.OnClick
        ExpandSegment()
    End Sub

    Private Sub rbShrink_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbShrink.OnClick
        ShrinkSegment()
    End Sub

    Private Sub rbCopySource_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCopySource.OnClick
        CopySourceToTarget()
    End Sub

    Private Sub rbCleanup_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCleanup.OnClick
        Cleanup()
    End Sub

    ''' <summary>
    ''' Bound to the control named rbAnalyyse; the routine called is Analyse.
    ''' </summary>
    Private Sub rbAnalyyse_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbAnalyyse.OnClick
        Analyse()
    End Sub

    Private Sub rbPretranslate_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbPretranslate.OnClick
        PreTranslate()
    End Sub

    Private Sub rbCompanion_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCompanion.OnClick
        Companion()
    End Sub

    Private Sub rbProfileOptions_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbProfileOptions.OnClick
        ProfileOptions()
    End Sub

    ''' <summary>
    ''' Ribbon counterparts of the command-bar shortcut switches; each sets HandleShortcuts
    ''' directly.
    ''' </summary>
    Private Sub rbActivateSC_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbActivateSC.OnClick
        HandleShortcuts = True
    End Sub

    Private Sub rbDisableSC_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbDisableSC.OnClick
        HandleShortcuts = False
    End Sub

    Private Sub rbRestoreShape_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbRestoreShape.OnClick
        RestoreShape()
    End Sub

    Private Sub rbRestoreSlide_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbRestoreSlide.OnClick
        RestoreSlide()
    End Sub

    Private Sub rbClearRefs_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbClearRefs.OnClick
        ClearCurInfoInTags()
    End Sub

    ''' <summary>
    ''' FixPresentation is reachable from this ribbon button and from cbFixPres.
    ''' </summary>
    Private Sub rbFixPres_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbFixPres.OnClick
        FixPresentation()
    End Sub


    ''' <summary>
    ''' Shortcut Action handlers take only sender. Each key combination maps to one routine, and
    ''' ALT_P opens the same manual start as the StartTranslation buttons and rbOpenPres.
    ''' </summary>
    Private Sub ALT_P_Action(ByVal sender As Object) Handles ALT_P.Action
        OpenPPFusionManual()
    End Sub

    Private Sub ALT_DOWN_Action(ByVal sender As Object) Handles ALT_DOWN.Action
        NextSegment()
    End Sub

    Private Sub CTRL_ALT_HOME_Action(ByVal sender As Object) Handles CTRL_ALT_HOME.Action
        OpenSegmentNoGet()
    End Sub

    Private Sub ALT_HOME_Action(ByVal sender As Object) Handles ALT_HOME.Action
        OpenSegment()
    End Sub

    Private Sub ALT_UP_Action(ByVal sender As Object) Handles ALT_UP.Action
        PreviousSegment()
    End Sub

    ''' <summary>
    ''' ALT_DEL restores the source and ALT_INSERT copies source to target, the keyboard forms of
    ''' the RestoreSource and CopySourceToTarget buttons.
    ''' </summary>
    Private Sub ALT_DEL_Action(ByVal sender As Object) Handles ALT_DEL.Action
        RestoreSource()
    End Sub

    Private Sub ALT_INSERT_Action(ByVal sender As Object) Handles ALT_INSERT.Action
        CopySourceToTarget()
    End Sub

    ''' <summary>
    ''' SHIFT_ALT_END closes without saving; ALT_END, below, closes with saving.
    ''' </summary>
    Private Sub SHIFT_ALT_END_Action(ByVal sender As Object) Handles SHIFT_ALT_END.Action
        CloseSegmentNoSave()
    End Sub

    Private Sub ALT_END_Action(ByVal sender As Object) Handles ALT_END.Action
        CloseSegment()
    End Sub

    Private Sub ALT_ADD_Action(ByVal sender As Object) Handles ALT_ADD.Action
        ExpandSegment()
    End Sub

    Private Sub ALT_SHIFT_N_Action(ByVal sender As Object) Handles ALT_SHIFT_N.Action
        AddAsNewTranslation()
    End Sub

    Private Sub ALT_SUBTRACT_Action(ByVal sender As Object) Handles ALT_SUBTRACT.Action
        ShrinkSegment()
    End Sub

    ''' <summary>
    ''' A second shortcut for the same action as ALT_SHIFT_N.
    ''' </summary>
    Private Sub CTRL_ALT_H_Action(ByVal sender As Object) Handles CTRL_ALT_H.Action
        AddAsNewTranslation()
    End Sub

    Private Sub CTRL_SHIFT_O_Action(ByVal sender As Object) Handles CTRL_SHIFT_O.Action
        Companion()
    End Sub

    Private Sub rbOpenPres_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbOpenPres.OnClick
        OpenPPFusionManual()
    End Sub

    Private Sub adxPowerPointEvents_PresentationClose(ByVal sender As Object, ByVal hostObj As Object) Handles adxPowerPointEvents.PresentationClose
        ' The handler acts only while a source and target pair is set and both references are
        ' held. The closing presentation is hostObj, whichever presentation is active; the event
        ' owns that reference, so it is not released here.
        If isSet AndAlso Not sourcePP Is Nothing AndAlso Not targetPP Is Nothing AndAlso Not sender Is Nothing Then
            ' Assigning the Object argument to a Presentation relies on implicit conversion. A
            ' Nothing argument stays Nothing, which the next check handles.
            Dim closingPP As Microsoft.Office.Interop.PowerPoint.Presentation = hostObj
            If Not closingPP Is Nothing Then
                ' FullName is compared case-insensitively, so "C:\Deck.pptx" matches
                ' "c:\deck.PPTX". The source is tested first; if one file were both source and
                ' target, only sourcePP would be released. In either branch isSet becomes False
                ' while the other reference stays held, so the pair must be set again before the
                ' handler acts.
                If StrComp(closingPP.FullName, sourcePP.FullName, CompareMethod.Text) = 0 Then
                    isSet = False
                    ' The COM reference is released before the field is cleared, so later checks
                    ' that test for Nothing see the presentation as gone.
                    ReleaseObject(sourcePP)
                    sourcePP = Nothing
                ElseIf (StrComp(closingPP.FullName, targetPP.FullName, CompareMethod.Text) = 0) Then
                    isSet = False
                    ReleaseObject(targetPP)
                    targetPP = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Public entry points that forward straight to the matching routines.
    ''' </summary>
    Public Sub Ext_FusionAnalyse()
        FusionAnalyse()
    End Sub

    Public Sub Ext_FusionTranslate()
        FusionTranslate()
    End Sub

    Public Sub Ext_FusionCleanup()
        FusionCleanup()
    End Sub

    ''' <summary>
    ''' All four arguments, including the score, pass through unchanged.
    ''' </summary>
    Public Sub Ext_ReplaceFromCompanion(ByVal sourceStr As String, ByVal targetStr As String, ByVal isExpression As Boolean, ByVal aScore As Integer)
        ReplaceFromCompanion(sourceStr, targetStr, isExpression, aScore)
    End Sub

    ''' <summary>
    ''' Returns SaveAsText's Boolean result as is.
    ''' </summary>
    Public Function Ext_SaveAsText(ByVal sourceFileName As String, ByVal targetFileName As String) As Boolean
        Return SaveAsText(sourceFileName, targetFileName)
    End Function

    Private Sub AdxRibbonButton1_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButton1.OnClick
        ' The output path is the C: drive root plus the presentation's Name plus ".txt", so
        ' "Deck.pptx" is written to "C:\Deck.pptx.txt". The Boolean result of SaveAsText is
        ' discarded here.
        SaveAsText(PowerPointApp.ActivePresentation.FullName, "C:\" & PowerPointApp.ActivePresentation.Name & ".txt")
    End Sub

End Class
