Partial Class SYRILIAInfo

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'SYRILIAInfo
        '
        Me.Name = "SYRILIAInfo"
        Me.ResumeLayout(False)

    End Sub

End Class
