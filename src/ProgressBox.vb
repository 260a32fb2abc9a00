''' <summary>Shows Extract Map's progress; closing it cancels the export.</summary>
Public Class ProgressBox
    Inherits System.Windows.Forms.Form

    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label

    ''' <summary>
    ''' Lays the controls out by hand: the bar across the top at 8,8 and the two labels stacked at
    ''' 28 and 48. Each is 304 wide, which leaves an 8-pixel margin inside the 320 by 72 client
    ''' area.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 8)
        Me.ProgressBar1.Size = New System.Drawing.Size(304, 16)
        Me.Label1.Location = New System.Drawing.Point(8, 28)
        Me.Label1.Size = New System.Drawing.Size(304, 18)
        Me.Label2.Location = New System.Drawing.Point(8, 48)
        Me.Label2.Size = New System.Drawing.Size(304, 18)
        Me.ClientSize = New System.Drawing.Size(320, 72)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        ' A fixed tool window can't be resized, so the hand-placed layout keeps its fit, and the
        ' title bar still offers a close button.
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Text = "Extract Map"
    End Sub
End Class
