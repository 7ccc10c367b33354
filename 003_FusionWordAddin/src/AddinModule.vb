Imports AddinExpress.MSO
Imports Word = Microsoft.Office.Interop.Word
Imports Microsoft.Office.Core
Imports System.Windows.Forms

Partial Public Class AddinModule
    Inherits ADXAddinModule

#Region "cbbOpen "
#End Region


#Region "ImageList1"
#End Region


#Region "cbbOpenGet"
#End Region


#Region "cbbGetTranslation"
#End Region


#Region "cbbRestoreSource"
#End Region


#Region "cbbCopySource"
#End Region


#Region "cbbExpand"
#End Region


#Region "cbbShrink"
#End Region


#Region "cbbCSNG"
#End Region


#Region "cbbCSPG"
#End Region


#Region "cbbClose"
#End Region


#Region "cbbCS"
#End Region


#Region "cbbFuzzy"
#End Region


#Region "cbbSearchText"
#End Region


#Region "cbbNewTranslation"
#End Region


#Region "cbbCleanUp"
#End Region


#Region "cbbCompanion"
#End Region


#Region "cbbProfileOptions"
#End Region


#Region "cbFusionMenu"
#End Region


#Region "mbOpen"
#End Region


#Region "mbOpenGet"
#End Region


#Region "mbGetTranslation"
#End Region


#Region "smCopyAndRestore"
#End Region


#Region "mbRestoreSource"
#End Region


#Region "mbCopySource"
#End Region


#Region "mbCopyField"
#End Region


#Region "mbCopyHyperlink"
#End Region


#Region "mbCopyObject"
#End Region


#Region "smSegment"
#End Region


#Region "mbExpand"
#End Region


#Region "mbShrink"
#End Region


#Region "mbNextSegment"
#End Region


#Region "mbPrevSegment"
#End Region


#Region "mbClose"
#End Region


#Region "mbCloseSave"
#End Region


#Region "mbSearchText"
#End Region


#Region "menu for review"


#Region "smReview"
#End Region


#Region "mbCSNG_Review"
#End Region


#Region "mbCSPG_Review"
#End Region


#Region "mbClose_Review"
#End Region


#Region "mbCS_Review"
#End Region


#Region "mbOpenNextForReview"
#End Region

#End Region


#Region "mbNewTranslation"
#End Region

End Class
