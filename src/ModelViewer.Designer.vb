Partial Class ModelViewer
    Inherits System.Windows.Forms.Form

    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Button1 As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        ' 
        ' ModelViewer
        ' 
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(440, 358)
        Me.Name = "ModelViewer"

    End Sub

End Class
