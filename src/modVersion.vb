''' <summary>
''' Builds version strings from constants: GetVersion returns "3.0.12", and GetVersionFull appends
''' Revision to give "3.0.12.18128".
''' </summary>
Public Module modVersion
    ' {Major}.{Minor}.{Revision}
    Public Const Major As String = "3.0"
    Public Const Minor As Integer = 12
    Public Const Revision As Integer = 18128

    Public Function GetVersion() As String
        Return Major & "." & Minor
    End Function
    Public Function GetVersionFull() As String
        Return Major & "." & Minor & "." & Revision
    End Function
End Module
