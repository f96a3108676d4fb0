Namespace My.Resources

    ''' <summary>
    ''' The plug-in's pictures, embedded from My Project\Images (blank placeholders).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private Function GetStream(ByVal sName As String) As Global.System.IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream(sName)
        End Function

        Friend ReadOnly Property telephone() As Global.System.Drawing.Icon
            Get
                Return New Global.System.Drawing.Icon(GetStream("telephone.ico"))
            End Get
        End Property

        Friend ReadOnly Property telephone1() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetStream("telephone1.png"))
            End Get
        End Property

        Friend ReadOnly Property License16() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetStream("License16.png"))
            End Get
        End Property

        Friend ReadOnly Property Unlicense16() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetStream("Unlicense16.png"))
            End Get
        End Property
    End Module
End Namespace
