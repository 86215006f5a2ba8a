''' <summary>
''' Dialog that edits the shared ConfigTemp packet through a ConfigControl. On load it copies
''' ConfigTemp into the control, OK replaces ConfigTemp with the control's values plus a fixed
''' caption, and Cancel leaves ConfigTemp as it was loaded.
''' </summary>
Friend Class frmConfig
	Private Sub frmConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		On Error GoTo ERR_Renamed
		GoTo EndSub
ERR_Renamed: 
		Call DealError(Err.Description & " @ devUC.frmConfig.Form_Load")
		Resume Next
EndSub: 
		ConfigControl1.SetValues(ConfigTemp)
	End Sub
	
	Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
		On Error GoTo ERR_Renamed
		GoTo EndSub
ERR_Renamed: 
		Call DealError(Err.Description & " @ devUC.frmConfig.OK_Click")
		Resume Next
EndSub: 
		' GetValues returns a new packet, so ConfigTemp holds only the keys set here and in
		' GetValues.
		ConfigTemp = ConfigControl1.GetValues
		ConfigTemp.Value("Caption", Nothing) = "UC"
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Close()
	End Sub
	
	Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
		On Error GoTo ERR_Renamed
		GoTo EndSub
ERR_Renamed: 
		Call DealError(Err.Description & " @ devUC.frmConfig.Cancel_Click")
		Resume Next
EndSub: 
		' ConfigTemp is not touched, so the caller keeps its earlier values.
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub
End Class
