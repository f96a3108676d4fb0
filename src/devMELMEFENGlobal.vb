''' <summary>
''' Holds shared application state (the program folder with a trailing backslash, translation and
''' configuration objects) and a helper that removes a leading "Location:" prefix.
''' </summary>
Module devMELMEFENGlobal
    Public gCurrPath As String = My.Application.Info.DirectoryPath & "\"
    Friend m_Translate As UCClient.Translation = Nothing
    Friend ConfigTemp As UCClient.dbPacket = Nothing

    Friend Function StripLocationPrefix(sText As String, Optional bAccelerator As Boolean = False, Optional sP1 As String = "", Optional sP2 As String = "") As String
        ' For example, "Location:Hall" returns "Hall", and any other text is returned unchanged.
        If Left$(sText, 9) = "Location:" Then
            StripLocationPrefix = Mid$(sText, 10)
        Else
            StripLocationPrefix = sText
        End If
    End Function
End Module
