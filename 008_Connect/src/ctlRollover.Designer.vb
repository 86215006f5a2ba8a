<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlRollover
    Inherits System.Windows.Forms.PictureBox

End Class
