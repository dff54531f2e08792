''' <summary>
''' The notice that a dialog sends its parent through ParentNotify: Message says what happened
''' ("Loops Closing", "Loops Table Changed", "Loops Table Edit", "Deactivate Loop"), BatchName
''' names the run or recipe, and X carries a number such as the deactivated LoopID.
''' </summary>
Public Class ChildFormEventArgs
    Inherits EventArgs

    Public Message As String
    Public BatchName As String
    Public X As Single

    Public Sub New(ByVal Message As String)
        Me.Message = Message
    End Sub
End Class
