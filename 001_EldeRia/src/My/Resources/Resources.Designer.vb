Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    '''<summary>
    '''  The resources embedded in this library: the seal images that SignatureSettings saves as the
    '''  default signature images (Resources\seal*.png, blank placeholders here).
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private Function GetBitmap(ByVal name As String) As Global.System.Drawing.Bitmap
            Dim buffer As New Global.System.IO.MemoryStream
            Using stream As Global.System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream(name)
                stream.CopyTo(buffer)
            End Using
            ' The stream stays open for as long as the image lives, as GDI+ needs it for Save.
            Return New Global.System.Drawing.Bitmap(buffer)
        End Function

        Friend ReadOnly Property seal1() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("seal1.png")
            End Get
        End Property

        Friend ReadOnly Property seal2() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("seal2.png")
            End Get
        End Property

        Friend ReadOnly Property seal3() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("seal3.png")
            End Get
        End Property

        Friend ReadOnly Property seal4() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("seal4.png")
            End Get
        End Property
    End Module
End Namespace
