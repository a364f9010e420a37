Namespace My

	Partial Friend Class MyApplication

		Protected Overrides Sub OnCreateMainForm()
			Me.MainForm = Global.IOMbyRSC.FrIomRSC
		End Sub

	End Class

End Namespace
