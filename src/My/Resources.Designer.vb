Namespace My.Resources

    'The art ships as plain files embedded in the program (src/Resources), read here by name.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private Function GetStream(name As String) As Global.System.IO.Stream
            Return Global.System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("SyroVia.Resources." & name)
        End Function

        Friend ReadOnly Property apowerpdf() As Global.System.Drawing.Icon
            Get
                Return New Global.System.Drawing.Icon(GetStream("apowerpdf.ico"))
            End Get
        End Property

        Friend ReadOnly Property btn_close() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetStream("btn_close.png"))
            End Get
        End Property
    End Module
End Namespace
