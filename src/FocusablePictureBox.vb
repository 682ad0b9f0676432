''' <summary>
''' A PictureBox that takes the keyboard focus when clicked, so that its key events fire.
''' </summary>
Public Class FocusablePictureBox
    Inherits PictureBox

    Public Sub New()
        SetStyle(ControlStyles.Selectable, True)
        TabStop = True
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        Focus()
        MyBase.OnMouseDown(e)
    End Sub
End Class
