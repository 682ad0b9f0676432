''' <summary>
''' Registers a form's window with user32's clipboard listener; the form's WndProc then gets
''' WM_CLIPBOARDUPDATE (&H31D) on each change and calls RaiseClipboardChanged.
''' </summary>
Public Module ClipboardMonitor
    Public Event ClipboardChanged()

    Private Declare Function AddClipboardFormatListener Lib "user32" (hwnd As IntPtr) As Boolean
    Private Declare Function RemoveClipboardFormatListener Lib "user32" (hwnd As IntPtr) As Boolean

    Public Sub StartMonitoring(form As Form)
        AddClipboardFormatListener(form.Handle)
    End Sub

    Public Sub StopMonitoring(form As Form)
        RemoveClipboardFormatListener(form.Handle)
    End Sub

    Public Sub RaiseClipboardChanged()
        RaiseEvent ClipboardChanged()
    End Sub
End Module
