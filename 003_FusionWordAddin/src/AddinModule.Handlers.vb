Partial Public Class AddinModule
  Inherits AddinExpress.MSO.ADXAddinModule

  'required by designer

  ' NOTE: The following procedure is required by the Component Designer
  ' It can be modified using the Component Designer.  Do not modify it
  ' using the code editor. 
  Public Overrides Function GetContainer() As System.ComponentModel.IContainer

    ' Creates the designer container on first request and hands back the same instance on every
    ' later call, so all designer components of this module share one container.
    If components Is Nothing Then
      components = New System.ComponentModel.Container
    End If

    ' Assigning to the function name sets the return value; the function ends right after, so it
    ' behaves like a Return.
    GetContainer = components
  End Function

  ''' <summary>
  ''' COM registration of the assembly calls this with the type being registered, and the call is
  ''' forwarded to the Add-in Express registration routine.
  ''' </summary>
  <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
   Public Shared Sub AddinRegister(ByVal t As Type)
    AddinExpress.MSO.ADXAddinModule.ADXRegister(t)
  End Sub

  ''' <summary>
  ''' Counterpart of AddinRegister, run on COM unregistration and forwarded to the Add-in Express
  ''' unregistration routine.
  ''' </summary>
  <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
  Public Shared Sub AddinUnregister(ByVal t As Type)
    AddinExpress.MSO.ADXAddinModule.ADXUnregister(t)
  End Sub

  Public Overrides Sub UninstallControls()
   ' Adds nothing to the base behaviour; any extra removal of controls would belong before or
   ' after this call.
   MyBase.UninstallControls()
  End Sub


  Sub New()
    MyBase.New()
    ' Visual styles are switched on before InitializeComponent because they only apply to Windows
    ' Forms controls whose windows are created afterwards.
    System.Windows.Forms.Application.EnableVisualStyles()
    InitializeComponent()
  End Sub

  Public Shared ReadOnly Property CurrentInstance() As AddinModule
    Get
      ' Casts the library's shared current instance to this class, so code outside the module can
      ' reach its members, such as WordApp, without holding a reference.
      Return CType(AddinExpress.MSO.ADXAddinModule.CurrentInstance, AddinModule)
    End Get
  End Property

  Public ReadOnly Property WordApp() As Microsoft.Office.Interop.Word._Application
    Get
      ' The host object is cast to Word's application interface, so this property only works while
      ' the add-in is loaded in Word; any other host makes the cast throw.
      Return CType(Me.HostApplication, Microsoft.Office.Interop.Word._Application)
    End Get
  End Property

#Region "AE events"
  ''' <summary>
  ''' Each command bar button only forwards to one routine and holds no logic of its own; the same
  ''' routines are reached from the menu, keyboard shortcuts and ribbon handlers further down. Plain
  ''' "Open" calls OpenSegmentNoGet, while "OpenGet" below calls OpenSegment.
  ''' </summary>
  Private Sub cbbOpen_Click(ByVal sender As System.Object) Handles cbbOpen.Click
    Main.OpenSegmentNoGet()
  End Sub

  Private Sub cbbOpenGet_Click(ByVal sender As System.Object) Handles cbbOpenGet.Click
    Main.OpenSegment()
  End Sub

  ''' <summary>
  ''' The same GetTranslation call is reached from the menu, from the ribbon's rbGetNextResult and
  ''' from Ext_GetTranslation.
  ''' </summary>
  Private Sub cbbGetTranslation_Click(ByVal sender As System.Object) Handles cbbGetTranslation.Click
    Main.GetTranslation()
  End Sub

  Private Sub cbbRestoreSource_Click(ByVal sender As System.Object) Handles cbbRestoreSource.Click
    Main.RestoreSegment()
  End Sub

  Private Sub cbbCopySource_Click(ByVal sender As System.Object) Handles cbbCopySource.Click
    Main.CopySource()
  End Sub

  ''' <summary>
  ''' Expand and Shrink are a pair: the button named Shrink calls ReduceSegment, not a routine named
  ''' after it.
  ''' </summary>
  Private Sub cbbExpand_Click(ByVal sender As System.Object) Handles cbbExpand.Click
    Main.ExpandSegment()
  End Sub

  Private Sub cbbShrink_Click(ByVal sender As System.Object) Handles cbbShrink.Click
    Main.ReduceSegment()
  End Sub

  ''' <summary>
  ''' CSNG steps forward with NextSegment and CSPG steps back with PreviousSegment; the variants
  ''' without saving or fetching are reached only from the menu and the ribbon.
  ''' </summary>
  Private Sub cbbCSNG_Click(ByVal sender As System.Object) Handles cbbCSNG.Click
    Main.NextSegment()
  End Sub

  Private Sub cbbCSPG_Click(ByVal sender As System.Object) Handles cbbCSPG.Click
    Main.PreviousSegment()
  End Sub

  ''' <summary>
  ''' cbbClose closes without saving (CloseSegmentNoSave), while cbbCS below closes with
  ''' CloseSegment.
  ''' </summary>
  Private Sub cbbClose_Click(ByVal sender As System.Object) Handles cbbClose.Click
    Main.CloseSegmentNoSave()
  End Sub

  Private Sub cbbCS_Click(ByVal sender As System.Object) Handles cbbCS.Click
    Main.CloseSegment()
  End Sub

  Private Sub cbbFuzzy_Click(ByVal sender As System.Object) Handles cbbFuzzy.Click
    Main.TranslateToFuzzy()
  End Sub

  Private Sub cbbSearchText_Click(ByVal sender As System.Object) Handles cbbSearchText.Click
    Main.SearchFusionTranslate()
  End Sub

  Private Sub cbbNewTranslation_Click(ByVal sender As System.Object) Handles cbbNewTranslation.Click
    Main.AddAsNewTranslation()
  End Sub

  Private Sub cbbCleanUp_Click(ByVal sender As System.Object) Handles cbbCleanUp.Click
    Main.CleanUp()
  End Sub

  Private Sub cbbCompanion_Click(ByVal sender As System.Object) Handles cbbCompanion.Click
    Main.Companion()
  End Sub

  ''' <summary>
  ''' The button named ProfileOptions opens ProjectOptions; the menu and ribbon buttons of the same
  ''' name do the same.
  ''' </summary>
  Private Sub cbbProfileOptions_Click(ByVal sender As System.Object) Handles cbbProfileOptions.Click
    Main.ProjectOptions()
  End Sub

#End Region

  ''' <summary>
  ''' From here on, most handlers list a keyboard shortcut object's Action event and a menu button's
  ''' Click in one Handles clause. The key and the menu item therefore run the same sub, and
  ''' removing either name from the clause unbinds only that trigger.
  ''' </summary>
  Private Sub mbCopyField_Click(ByVal sender As System.Object) Handles ALT_SHIFT_L.Action, mbCopyField.Click
    Main.DoCopyField()
  End Sub

  Private Sub mbCopyHyperlink_Click(ByVal sender As System.Object) Handles ALT_SHIFT_H.Action, mbCopyHyperlink.Click
    Main.DoCopyHyperlink()
  End Sub

  Private Sub mbCopyObject_Click(ByVal sender As System.Object) Handles ALT_SHIFT_Y.Action, mbCopyObject.Click
    Main.DoCopyImage()
  End Sub

  ''' <summary>
  ''' The review variants use the Alt+Shift and Alt+letter shortcuts, while the plain segment moves
  ''' use Alt and Ctrl+Alt with the arrow keys.
  ''' </summary>
  Private Sub mbCSNG_Review_Click(ByVal sender As System.Object) Handles ALT_SHIFT_DOWN.Action, mbCSNG_Review.Click
    Main.NextSegmentForReview()
  End Sub

  Private Sub mbCSPG_Review_Click(ByVal sender As System.Object) Handles ALT_SHIFT_UP.Action, mbCSPG_Review.Click
    Main.PreviousSegmentForReview()
  End Sub

  Private Sub mbClose_Review_Click(ByVal sender As System.Object) Handles ALT_M.Action, mbClose_Review.Click
    Main.CloseSegmentNoSaveForReview()
  End Sub

  Private Sub mbCS_Review_Click(ByVal sender As System.Object) Handles ALT_C.Action, mbCS_Review.Click
    Main.CloseSegmentForReview()
  End Sub

  Private Sub mbOpenNextForReview_Click(ByVal sender As System.Object) Handles ALT_R.Action, mbOpenNextForReview.Click
    Main.OpenNextForReview()
  End Sub

  ''' <summary>
  ''' NextSegmentNoGet has no shortcut and is reached only from this menu item and the ribbon's
  ''' rbCSN.
  ''' </summary>
  Private Sub mbCSN_Click(ByVal sender As System.Object) Handles mbCSN.Click
    Main.NextSegmentNoGet()
  End Sub

  ''' <summary>
  ''' Navigation comes in four flavours, named by what they leave out: plain, NoGet, NoSave and
  ''' NoSaveNoGet; only the NoSave forms carry a Ctrl+Alt shortcut.
  ''' </summary>
  Private Sub mbCNG_Click(ByVal sender As System.Object) Handles CTRL_ALT_DOWN.Action, mbCNG.Click
    Main.NextSegmentNoSave()
  End Sub

  Private Sub mbCN_Click(ByVal sender As System.Object) Handles mbCN.Click
    Main.NextSegmentNoSaveNoGet()
  End Sub

  Private Sub mbCSP_Click(ByVal sender As System.Object) Handles mbCSP.Click
    Main.PreviousSegmentNoGet()
  End Sub

  Private Sub mbCPG_Click(ByVal sender As System.Object) Handles CTRL_ALT_UP.Action, mbCPG.Click
    Main.PreviousSegmentNoSave()
  End Sub

  Private Sub mbCP_Click(ByVal sender As System.Object) Handles mbCP.Click
    Main.PreviousSegmentNoSaveNoGet()
  End Sub

  ''' <summary>
  ''' Guarding and unguarding go through Util rather than Main; UnGuardAll below has no shortcut.
  ''' </summary>
  Private Sub mbGuard_Click(ByVal sender As System.Object) Handles ALT_G.Action, mbGuard.Click
    Util.GuardSelection()
  End Sub

  Private Sub mbUnguard_Click(ByVal sender As System.Object) Handles ALT_U.Action, mbUnguard.Click
    Util.UnGuardSelection()
  End Sub

  Private Sub mbUnguardAll_Click(ByVal sender As System.Object) Handles mbUnguardAll.Click
    Util.UnGuardAll()
  End Sub

  Private Sub mbViewFusion_Click(ByVal sender As System.Object) Handles mbViewFusion.Click
    Main.Activate()
  End Sub

  Private Sub mbShortcuts_Click(ByVal sender As System.Object) Handles mbShortcuts.Click
    ' ShortcutKeys is called through its type name, with no instance created here.
    ShortcutKeys.ShowDialog()
  End Sub


  Private Sub mbToggleProtection_Click(ByVal sender As System.Object) Handles CTRL_ALT_F12.Action, mbToggleProtection.Click
    ' Protection is switched on and off here, and the ProtectionOn flag it controls decides
    ' whether AddinModule_OnKeyDown intercepts keys at all.
    Protection.ToggleProtection()
  End Sub

  Private Sub mbFixDocument_Click(ByVal sender As System.Object) Handles mbFixDocument.Click
    ' The menu reaches the document repair through FixDocument.DoFixDocument, while the ribbon's
    ' rbFixDoc calls Main.FixDocument.
    FixDocument.DoFixDocument()
  End Sub

  Private Sub mbWordCount_Click(ByVal sender As System.Object) Handles mbWordCount.Click
    Main.CountWords()
  End Sub

  ''' <summary>
  ''' Only the quick pretranslation has a shortcut (ALT_Q); the full PreTranslate and Analyse are
  ''' reached only from the menu and ribbon.
  ''' </summary>
  Private Sub mbQuickPretranslate_Click(ByVal sender As System.Object) Handles ALT_Q.Action, mbQuickPretranslate.Click
    Main.QuickPreTranslate()
  End Sub

  Private Sub mbPretranslate_Click(ByVal sender As System.Object) Handles mbPretranslate.Click
    Main.PreTranslate()
  End Sub

  Private Sub mbAnalyse_Click(ByVal sender As System.Object) Handles mbAnalyse.Click
    Main.Analyse()
  End Sub

  ''' <summary>
  ''' Mirrors the cbbOpen and cbbOpenGet pair: the CTL_ALT_HOME shortcut opens without fetching, and
  ''' ALT_HOME below opens and fetches.
  ''' </summary>
  Private Sub mbOpen_Click(ByVal sender As System.Object) Handles CTL_ALT_HOME.Action, mbOpen.Click
    Main.OpenSegmentNoGet()
  End Sub

  Private Sub mbOpenGet_Click(ByVal sender As System.Object) Handles ALT_HOME.Action, mbOpenGet.Click
    Main.OpenSegment()
  End Sub

  Private Sub mbGetTranslation_Click(ByVal sender As System.Object) Handles mbGetTranslation.Click
    Main.GetTranslation()
  End Sub

  ''' <summary>
  ''' Restore and copy-source sit on ALT_DELETE and ALT_INSERT; expand and shrink use the ALT_ADD
  ''' and ALT_SUBTRACT shortcuts.
  ''' </summary>
  Private Sub mbRestoreSource_Click(ByVal sender As System.Object) Handles ALT_DELETE.Action, mbRestoreSource.Click
    Main.RestoreSegment()
  End Sub

  Private Sub mbCopySource_Click(ByVal sender As System.Object) Handles ALT_INSERT.Action, mbCopySource.Click
    Main.CopySource()
  End Sub

  Private Sub mbExpand_Click(ByVal sender As System.Object) Handles ALT_ADD.Action, mbExpand.Click
    Main.ExpandSegment()
  End Sub

  Private Sub mbShrink_Click(ByVal sender As System.Object) Handles ALT_SUBTRACT.Action, mbShrink.Click
    Main.ReduceSegment()
  End Sub

  Private Sub mbNextSegment_Click(ByVal sender As System.Object) Handles ALT_DOWN.Action, mbNextSegment.Click
    Main.NextSegment()
  End Sub

  Private Sub mbPrevSegment_Click(ByVal sender As System.Object) Handles ALT_UP.Action, mbPrevSegment.Click
    Main.PreviousSegment()
  End Sub

  ''' <summary>
  ''' SHIFT_ALT_END discards the segment through CloseSegmentNoSave, while ALT_END below saves it
  ''' through CloseSegment.
  ''' </summary>
  Private Sub mbClose_Click(ByVal sender As System.Object) Handles SHIFT_ALT_END.Action, mbClose.Click
    Main.CloseSegmentNoSave()
  End Sub

  Private Sub mbCloseSave_Click(ByVal sender As System.Object) Handles ALT_END.Action, mbCloseSave.Click
    Main.CloseSegment()
  End Sub

  Private Sub mbSearchText_Click(ByVal sender As System.Object) Handles CTRL_ALT_H.Action, mbSearchText.Click
    Main.SearchFusionTranslate()
  End Sub

  Private Sub mbNewTranslation_Click(ByVal sender As System.Object) Handles ALT_SHIFT_N.Action, mbNewTranslation.Click
    Main.AddAsNewTranslation()
  End Sub

  Private Sub mbFuzzy_Click(ByVal sender As System.Object) Handles ALT_MULTIPLY.Action, mbFuzzy.Click
    Main.TranslateToFuzzy()
  End Sub

  Private Sub mbCompanion_Click(ByVal sender As System.Object) Handles ALT_SHIFT_O.Action, mbCompanion.Click
    Main.Companion()
  End Sub

  Private Sub mbCleanup_Click(ByVal sender As System.Object) Handles mbCleanup.Click
    Main.CleanUp()
  End Sub

  Private Sub mbProfileOptions_Click(ByVal sender As System.Object) Handles mbProfileOptions.Click
    Main.ProjectOptions()
  End Sub

#Region "Ribbon Fusion"

  ''' <summary>
  ''' Ribbon handlers receive the clicked control and a pressed flag, but neither is used; every
  ''' handler in this region just forwards to the same routine as its menu counterpart.
  ''' </summary>
  Private Sub rbCSNG_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCSNG.OnClick
    Main.NextSegment()
  End Sub

  ''' <summary>
  ''' Although its name begins with mb, mbCSPG is a ribbon button, as the ribbon event signature
  ''' shows; it goes back one segment with PreviousSegment.
  ''' </summary>
  Private Sub mbCSPG_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles mbCSPG.OnClick
    Main.PreviousSegment()
  End Sub

  Private Sub rbCS_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCS.OnClick
    Main.CloseSegment()
  End Sub

  ''' <summary>
  ''' rbResore is the ribbon control's name as declared; it restores the source through
  ''' RestoreSegment.
  ''' </summary>
  Private Sub rbResore_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbResore.OnClick
    Main.RestoreSegment()
  End Sub

  Private Sub rbNewTranslation_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbNewTranslation.OnClick
    Main.AddAsNewTranslation()
  End Sub

  Private Sub rbSearch_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbSearch.OnClick
    Main.SearchFusionTranslate()
  End Sub

  Private Sub rbOpen_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbOpen.OnClick
    Main.OpenSegmentNoGet()
  End Sub

  Private Sub rbShrink_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbShrink.OnClick
    Main.ReduceSegment()
  End Sub

  Private Sub rbExpand_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbExpand.OnClick
    Main.ExpandSegment()
  End Sub

  Private Sub rbCP_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCP.OnClick
    Main.PreviousSegmentNoSaveNoGet()
  End Sub

  Private Sub rbCPG_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCPG.OnClick
    Main.PreviousSegmentNoSave()
  End Sub

  Private Sub rbCSP_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCSP.OnClick
    Main.PreviousSegmentNoGet()
  End Sub

  Private Sub rbCN_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCN.OnClick
    Main.NextSegmentNoSaveNoGet()
  End Sub

  Private Sub rbCNG_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCNG.OnClick
    Main.NextSegmentNoSave()
  End Sub

  Private Sub rbCSN_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCSN.OnClick
    Main.NextSegmentNoGet()
  End Sub

  Private Sub rbClose_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbClose.OnClick
    Main.CloseSegmentNoSave()
  End Sub

  ''' <summary>
  ''' The ribbon's "get next result" button calls the same GetTranslation as the menu's
  ''' mbGetTranslation.
  ''' </summary>
  Private Sub rbGetNextResult_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbGetNextResult.OnClick
    Main.GetTranslation()
  End Sub

  Private Sub rbOpenGet_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbOpenGet.OnClick
    Main.OpenSegment()
  End Sub

  Private Sub rbCopySource_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCopySource.OnClick
    Main.CopySource()
  End Sub

  Private Sub rbCopyHyperlink_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCopyHyperlink.OnClick
    Main.DoCopyHyperlink()
  End Sub

  Private Sub rbCopyImage_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCopyImage.OnClick
    Main.DoCopyImage()
  End Sub

  Private Sub rbCopyField_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCopyField.OnClick
    Main.DoCopyField()
  End Sub

  Private Sub rbCSNG_Review_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCSNG_Review.OnClick
    Main.NextSegmentForReview()
  End Sub

  Private Sub rbOpenNextReview_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbOpenNextReview.OnClick
    Main.OpenNextForReview()
  End Sub

  Private Sub rbCS_Review_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCS_Review.OnClick
    Main.CloseSegmentForReview()
  End Sub

  Private Sub rbClose_Review_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbClose_Review.OnClick
    Main.CloseSegmentNoSaveForReview()
  End Sub

  Private Sub rbCSPG_Review_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCSPG_Review.OnClick
    Main.PreviousSegmentForReview()
  End Sub

  Private Sub rbGuard_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbGuard.OnClick
    Util.GuardSelection()
  End Sub

  Private Sub rbUnguard_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbUnguard.OnClick
    Util.UnGuardSelection()
  End Sub

  Private Sub rbUnguardAll_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbUnguardAll.OnClick
    Util.UnGuardAll()
  End Sub

  Private Sub rbCleanup_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCleanup.OnClick
    Main.CleanUp()
  End Sub

  ''' <summary>
  ''' rbAnalyyse is the control's declared name, and renaming it here would break the Handles
  ''' binding.
  ''' </summary>
  Private Sub rbAnalyyse_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbAnalyyse.OnClick
    Main.Analyse()
  End Sub

  Private Sub rbPretranslate_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbPretranslate.OnClick
    Main.PreTranslate()
  End Sub

  Private Sub rbQuickPretranslate_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbQuickPretranslate.OnClick
    Main.QuickPreTranslate()
  End Sub

  Private Sub rbWordCount_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbWordCount.OnClick
    Main.CountWords()
  End Sub

  Private Sub rbCompanion_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCompanion.OnClick
    Main.Companion()
  End Sub

  Private Sub rbProfileOptions_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbProfileOptions.OnClick
    Main.ProjectOptions()
  End Sub

  Private Sub rbFusion_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbFusion.OnClick
    Main.Activate()
  End Sub

  Private Sub rbFixDoc_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbFixDoc.OnClick
    ' Unlike the menu's mbFixDocument, this button calls Main.FixDocument.
    Main.FixDocument()
  End Sub

  Private Sub rbToggleProtection_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbToggleProtection.OnClick
    Protection.ToggleProtection()
  End Sub

  Private Sub rbShortcuts_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbShortcuts.OnClick
    ShortcutKeys.ShowDialog()
  End Sub

  Private Sub rbTranslateFuzzy_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbTranslateFuzzy.OnClick
    Main.TranslateToFuzzy()
  End Sub

#End Region

#Region "AddinExpress Events"
  ''' <summary>
  ''' Runs after the host has finished loading the add-in. Any exception from InitProtection is
  ''' discarded, so startup continues even if protection could not be set up.
  ''' </summary>
  Private Sub AddinModule_AddinStartupComplete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.AddinStartupComplete
    Try
      Protection.InitProtection()
    Catch
    End Try
  End Sub
  

  Private Sub AddinModule_AddinBeginShutdown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.AddinBeginShutdown
    ' Releases the segment range while the host is still running, before the add-in shuts down.
    Util.ReleaseSegmentRange()
  End Sub

  ''' <summary>
  ''' ALT_1 to ALT_9 are keyboard-only; each digit calls its own MoveObject routine, and no menu or
  ''' ribbon control reaches them.
  ''' </summary>
  Private Sub ALT_1_Action(ByVal sender As System.Object) Handles ALT_1.Action
    Main.MoveObject1()
  End Sub

  Private Sub ALT_2_Action(ByVal sender As System.Object) Handles ALT_2.Action
    Main.MoveObject2()
  End Sub

  Private Sub ALT_3_Action(ByVal sender As System.Object) Handles ALT_3.Action
    Main.MoveObject3()
  End Sub

  Private Sub ALT_4_Action(ByVal sender As System.Object) Handles ALT_4.Action
    Main.MoveObject4()
  End Sub

  Private Sub ALT_5_Action(ByVal sender As System.Object) Handles ALT_5.Action
    Main.MoveObject5()
  End Sub

  Private Sub ALT_6_Action(ByVal sender As System.Object) Handles ALT_6.Action
    Main.MoveObject6()
  End Sub

  Private Sub ALT_7_Action(ByVal sender As System.Object) Handles ALT_7.Action
    Main.MoveObject7()
  End Sub

  Private Sub ALT_8_Action(ByVal sender As System.Object) Handles ALT_8.Action
    Main.MoveObject8()
  End Sub

  Private Sub ALT_9_Action(ByVal sender As System.Object) Handles ALT_9.Action
    Main.MoveObject9()
  End Sub

#End Region

  ''' <summary>
  ''' The Ext_ subs are public and wired to no event here, so outside callers can use them. Analyse,
  ''' translate and cleanup go through Tools, whereas the menu and ribbon versions of these commands
  ''' call Main.Analyse, Main.PreTranslate and Main.CleanUp.
  ''' </summary>
  Public Sub Ext_FusionAnalyse()
    'DO THE ANALYSE
    Tools.FusionAnalyse()
  End Sub
  Public Sub Ext_FusionTranslate()
    'PRETRANSLATE
    Tools.FusionTranslate()
  End Sub
  Public Sub Ext_FusionCleanup()
    'CLEANUP
    Tools.FusionCleanUp()
  End Sub

  ''' <summary>
  ''' Replacing from the companion is reached only through this public entry point; the Companion
  ''' buttons call Main.Companion instead.
  ''' </summary>
  Public Sub Ext_ReplaceFromCompanion()
    'REPLACE SEGMENT FROM COMPANION
    Main.ReplaceFromCompanion()
  End Sub

  Public Sub Ext_GetTranslation()
    'GET NEXT RESULT ONLY
    Main.GetTranslation()
  End Sub

#Region "Protection"
  ''' <summary>
  ''' Intercepts editing keys only while protection is on and the active window is the one recorded
  ''' by the WindowActivate handler at the end of the class. Backspace, Delete, Ctrl+V and Ctrl+X
  ''' are the only keys checked. Setting e.Handled to True keeps the key from reaching Word.
  ''' </summary>
  Private Sub AddinModule_OnKeyDown(ByVal sender As Object, ByVal e As AddinExpress.MSO.ADXKeyDownEventArgs) Handles MyBase.OnKeyDown
    If Protection.ProtectionOn AndAlso Main.GetActiveWindow = Protection.CurrentActiveWindow Then
      Dim ClassName As System.Text.StringBuilder
      Dim hWndFocus As IntPtr
      Select Case e.VirtualKey
        Case Keys.Back, Keys.Delete, Keys.V, Keys.X
          ' The buffer's capacity of 255 is passed as the size limit, so GetClassName can fill at
          ' most that many characters of the focused window's class name.
          ClassName = New System.Text.StringBuilder(255)
          hWndFocus = Main.GetFocus()
          Main.GetClassName(hWndFocus, ClassName, ClassName.Capacity)
          ' Compares only the first 8 characters without regard to case, so a focused class such
          ' as "RichEdit20W" matches and the keystroke passes through unprotected. A class name
          ' shorter than 8 characters is compared whole and never matches.
          If StrComp(Microsoft.VisualBasic.Left(ClassName.ToString, 8), "RICHEDIT", vbTextCompare) <> 0 Then
            Select Case e.VirtualKey
              Case Keys.Back 'Backspace keystroke
                ' Backspace is always swallowed before ProtectBackSpace runs, so any deletion that
                ' should still happen is up to that routine.
                e.Handled = True
                Protection.ProtectBackSpace()
              Case Keys.Delete 'Delete keystroke
                ' Delete is swallowed only when ProtectDelete returns True; otherwise Word handles
                ' the key normally.
                If Protection.ProtectDelete() Then
                  e.Handled = True
                End If
              Case Keys.V 'Ctrl+V
                ' A plain V keystroke without Ctrl is ignored here, so typing the letter is
                ' unaffected; the same holds for X below.
                If e.Ctrl Then
                  If Protection.ProtectPaste() Then
                    e.Handled = True
                  End If
                End If
              Case Keys.X 'Ctrl+X

                If e.Ctrl Then
                  If Protection.ProtectCut() Then
                    e.Handled = True
                  End If
                End If
            End Select
          End If
      End Select
    End If
  End Sub


#End Region

  Private Sub AdxRibbonButton1_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButton1.OnClick
    Main.Test()
  End Sub

    Private Sub adxWordEvents_WindowActivate(ByVal sender As System.Object, ByVal hostObj As Object, ByVal window As Object) Handles adxWordEvents.WindowActivate
        ' Records the window that just became active, so OnKeyDown guards keys only in that window
        ' and ignores others.
        Protection.CurrentActiveWindow = Main.GetActiveWindow()
    End Sub
End Class
