''' <summary>
''' Keeps the form hidden and fully transparent once it loads.
''' </summary>
Public Class Form1
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Visible = False
        Me.Opacity = 0
    End Sub
End Class
