''' <summary>A check box bound to a field of a CRM's database: its name, ADO type and the control
''' that it enables.</summary>
Public Class uiCheckBox
    Inherits CheckBox

    Public Property ADODataType As Integer
    Public Property ADOName As String = ""
    Public Property NextControl As Control
End Class
