Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

#Region "控件设置"

#End Region

End Class
