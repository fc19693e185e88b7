''' <summary>
''' Returns how wide a string renders by putting it into a label on a form moved far off-screen at
''' load, refreshing the label, and reading its width through the default property.
''' </summary>
Friend Class FormGetFontSize
    Inherits System.Windows.Forms.Form

	Private Sub FormGetFontSize_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Me.Left = 60000
	End Sub

    Friend Default ReadOnly Property TextWidth(ByVal s As String) As Long
        Get
            Dim swd As Long
			lblTextWidth.Text = " "
            lblTextWidth.Refresh()
            swd = lblTextWidth.Width
            lblTextWidth.Text = s
            lblTextWidth.Refresh()
            TextWidth = lblTextWidth.Width
        End Get
    End Property

End Class
