Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    '''<summary>
    '''  The resources embedded in this program: the native PDF libraries that DoInstallChecks writes
    '''  into the system folders (Resources\*.dll, blank placeholders here).
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private Function GetBytes(ByVal name As String) As Byte()
            Using stream As Global.System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream(name)
                Dim buffer As New Global.System.IO.MemoryStream
                stream.CopyTo(buffer)
                Return buffer.ToArray()
            End Using
        End Function

        Friend ReadOnly Property PDFLib1115() As Byte()
            Get
                Return GetBytes("PDFLib1115.dll")
            End Get
        End Property

        Friend ReadOnly Property PDFLib64_1115() As Byte()
            Get
                Return GetBytes("PDFLib64_1115.dll")
            End Get
        End Property
    End Module
End Namespace
