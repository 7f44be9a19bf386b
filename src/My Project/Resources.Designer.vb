Namespace My.Resources
    ' The images ship as embedded files (Resources\), read through the assembly.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources
        Private Function Stream(ByVal name As String) As Global.System.IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream("Zenvitor." & name)
        End Function

        Friend ReadOnly Property icon() As Global.System.Drawing.Icon
            Get
                Return New Global.System.Drawing.Icon(Stream("icon.ico"))
            End Get
        End Property

        Friend ReadOnly Property update() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(Stream("update.png"))
            End Get
        End Property
    End Module
End Namespace
