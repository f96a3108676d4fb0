' Stand-in for the host's library (UCClient.Win32): a plain stand-in. There are no Windows
' windows here, so FindWindowClass finds none and the other calls do nothing.
Namespace UCClient

    Public Class Win32
        Public Shared Function FindWindowClass(sClassName As String, hWndAfter As Integer) As Integer
            Return 0
        End Function

        Public Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
            Return False
        End Function

        Public Shared Function FlashWindow(hWnd As IntPtr, bInvert As Boolean) As Boolean
            Return False
        End Function

        Public Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
            Return False
        End Function
    End Class

End Namespace
