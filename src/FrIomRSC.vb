''' <summary>
''' Form owning the MSComm1 link, which its Load handler opens.
''' </summary>
Friend Class FrIomRSC
	Inherits System.Windows.Forms.Form
	
	Public MSComm1 As New AxMSCommLib.AxMSComm
	
	Private Sub FrIomRSC_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		MSComm1.PortOpen = True
	End Sub
End Class
