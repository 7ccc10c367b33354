Imports System.Resources

Imports AddinExpress.MSO

Partial Public Class AddinModule
    Inherits ADXAddinModule


#Region "Controls"
    'RIBBON UI

#End Region

End Class
