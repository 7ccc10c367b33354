<System.Runtime.InteropServices.ProgId("FusionWordAddin.AddinModule"), System.Runtime.InteropServices.Guid("32A91ED4-5D76-4890-8716-3D97C7CD2B1E")>
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    Private components As System.ComponentModel.IContainer

    Friend WithEvents cbFusionBar As AddinExpress.MSO.ADXCommandBar

    Friend WithEvents cbbOpen As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

    Friend WithEvents cbbOpenGet As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbGetTranslation As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbRestoreSource As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbCopySource As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbExpand As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbShrink As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbCSNG As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbCSPG As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbClose As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbCS As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbFuzzy As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbSearchText As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbNewTranslation As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbCleanUp As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbCompanion As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbbProfileOptions As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents cbFusionMenu As AddinExpress.MSO.ADXCommandBarPopup

    Friend WithEvents mbOpen As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbOpenGet As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbGetTranslation As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents smCopyAndRestore As AddinExpress.MSO.ADXCommandBarPopup

    Friend WithEvents mbRestoreSource As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCopySource As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCopyField As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCopyHyperlink As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCopyObject As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents smSegment As AddinExpress.MSO.ADXCommandBarPopup

    Friend WithEvents mbExpand As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbShrink As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbNextSegment As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbPrevSegment As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbClose As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCloseSave As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbSearchText As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents smReview As AddinExpress.MSO.ADXCommandBarPopup

    Friend WithEvents mbCSNG_Review As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCSPG_Review As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbClose_Review As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCS_Review As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbOpenNextForReview As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbNewTranslation As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbFuzzy As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents smMore As AddinExpress.MSO.ADXCommandBarPopup

    Friend WithEvents mbCSN As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCNG As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCN As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCSP As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCPG As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCP As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents smGuard As AddinExpress.MSO.ADXCommandBarPopup

    Friend WithEvents smView As AddinExpress.MSO.ADXCommandBarPopup

    Friend WithEvents smTools As AddinExpress.MSO.ADXCommandBarPopup

    Friend WithEvents smMisc As AddinExpress.MSO.ADXCommandBarPopup

    Friend WithEvents mbProfileOptions As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbGuard As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbUnguard As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbUnguardAll As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbViewFusion As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCompanion As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbAnalyse As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbPretranslate As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbQuickPretranslate As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbCleanup As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbWordCount As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbFixDocument As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbToggleProtection As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents mbShortcuts As AddinExpress.MSO.ADXCommandBarButton

    Friend WithEvents rtFusion As AddinExpress.MSO.ADXRibbonTab

    Friend WithEvents rgCommon As AddinExpress.MSO.ADXRibbonGroup

    Friend WithEvents rbCSNG As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents mbCSPG As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCS As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbResore As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbNewTranslation As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbSearch As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents AdxRibbonSeparator1 As AddinExpress.MSO.ADXRibbonSeparator

    Friend WithEvents AdxRibbonSeparator2 As AddinExpress.MSO.ADXRibbonSeparator

    Friend WithEvents AdxRibbonSeparator3 As AddinExpress.MSO.ADXRibbonSeparator

    Friend WithEvents AdxRibbonSeparator4 As AddinExpress.MSO.ADXRibbonSeparator

    Friend WithEvents rbOpen As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbOpenGet As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbGetNextResult As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbClose As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCSN As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCNG As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCN As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCSP As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCPG As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCP As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rgSegment As AddinExpress.MSO.ADXRibbonGroup

    Friend WithEvents AdxRibbonMenuSeparator1 As AddinExpress.MSO.ADXRibbonMenuSeparator

    Friend WithEvents AdxRibbonMenuSeparator2 As AddinExpress.MSO.ADXRibbonMenuSeparator

    Friend WithEvents rbExpand As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbShrink As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rgCopy As AddinExpress.MSO.ADXRibbonGroup

    Friend WithEvents rbCopySource As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCopyHyperlink As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCopyImage As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCopyField As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rgReview As AddinExpress.MSO.ADXRibbonGroup

    Friend WithEvents rbCSNG_Review As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbOpenNextReview As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCSPG_Review As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbClose_Review As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCS_Review As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rgGuard As AddinExpress.MSO.ADXRibbonGroup

    Friend WithEvents rbGuard As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbUnguard As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbUnguardAll As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rgTools As AddinExpress.MSO.ADXRibbonGroup

    Friend WithEvents rgView As AddinExpress.MSO.ADXRibbonGroup

    Friend WithEvents rgMisc As AddinExpress.MSO.ADXRibbonGroup

    Friend WithEvents rbCleanup As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbAnalyyse As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbPretranslate As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbQuickPretranslate As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents AdxRibbonMenuSeparator3 As AddinExpress.MSO.ADXRibbonMenuSeparator

    Friend WithEvents rbWordCount As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbCompanion As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbProfileOptions As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbFusion As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbFixDoc As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbToggleProtection As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rbShortcuts As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents rmCommonMore As AddinExpress.MSO.ADXRibbonMenu

    Friend WithEvents rmCopyMore As AddinExpress.MSO.ADXRibbonMenu

    Friend WithEvents rmReviewMore As AddinExpress.MSO.ADXRibbonMenu

    Friend WithEvents rmToolsMore As AddinExpress.MSO.ADXRibbonMenu

    Friend WithEvents ImageList32x32 As System.Windows.Forms.ImageList

    Friend WithEvents ALT_DOWN As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_UP As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents CTL_ALT_HOME As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_HOME As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents SHIFT_ALT_END As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_END As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents CTRL_ALT_H As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_MULTIPLY As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_SHIFT_N As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_DELETE As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_INSERT As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_SHIFT_L As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_SHIFT_H As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_SHIFT_Y As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_ADD As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_SUBTRACT As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_SHIFT_O As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents CTRL_ALT_F12 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_Q As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents CTRL_ALT_DOWN As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents CTRL_ALT_UP As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_G As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_U As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_SHIFT_DOWN As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_SHIFT_UP As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_C As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_M As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_R As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_1 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_2 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_3 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_4 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_5 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_6 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_7 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_8 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents ALT_9 As AddinExpress.MSO.ADXKeyboardShortcut

    Friend WithEvents mmFusion As AddinExpress.MSO.ADXMainMenu

    Friend WithEvents AdxRibbonButton1 As AddinExpress.MSO.ADXRibbonButton

    Friend WithEvents adxWordEvents As AddinExpress.MSO.ADXWordAppEvents

    Friend WithEvents AdxRibbonMenuSeparator4 As AddinExpress.MSO.ADXRibbonMenuSeparator

    Friend WithEvents rbTranslateFuzzy As AddinExpress.MSO.ADXRibbonButton


End Class
