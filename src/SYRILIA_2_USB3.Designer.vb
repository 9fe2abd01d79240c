Partial Class SYRILIA_2_USB3

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'SYRILIA_2_USB3
        '
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.Name = "SYRILIA_2_USB3"
        Me.ResumeLayout(False)

    End Sub

End Class
