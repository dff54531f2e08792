''' <summary>
''' Base form of the dialogs that fade in when they are shown.
''' </summary>
Public Class FaderForm
    Inherits System.Windows.Forms.Form

    Private WithEvents tmrFade As New System.Windows.Forms.Timer With {.Interval = 30}

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Me.Opacity = 0
        tmrFade.Start()
        MyBase.OnLoad(e)
    End Sub

    Private Sub tmrFade_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrFade.Tick
        Me.Opacity = Math.Min(1.0, Me.Opacity + 0.1)
        If Me.Opacity >= 1.0 Then tmrFade.Stop()
    End Sub
End Class
