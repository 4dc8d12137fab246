' Stand-in for the device's Microsoft.WindowsCE.Forms: the hidden message window that the device
' shell sends tray messages to. The shell is not rebuilt, so no message ever arrives here.
Public Class MessageWindow

    Public ReadOnly Property Hwnd() As IntPtr
        Get
            Return IntPtr.Zero
        End Get
    End Property

    Protected Overridable Sub WndProc(ByRef m As Message)
    End Sub

End Class

Public Structure Message
    Public Msg As Integer
End Structure
