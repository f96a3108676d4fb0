' Stand-in for the host's UCClientUI.Resources: hands out files embedded in this library.
Namespace UCClientUI

    Public Class Resources

        ''' <summary>The bytes of the embedded resource of that logical name (e.g. "ContactCache"), Nothing when there is none.</summary>
        Public Shared Function GetFile(sName As String) As Byte()
            If Len(sName) = 0 Then Return Nothing
            Using xStream As Stream = GetType(Resources).Assembly.GetManifestResourceStream(sName)
                If xStream Is Nothing Then Return Nothing
                Using xMemory As New MemoryStream
                    xStream.CopyTo(xMemory)
                    Return xMemory.ToArray()
                End Using
            End Using
        End Function

    End Class

End Namespace
