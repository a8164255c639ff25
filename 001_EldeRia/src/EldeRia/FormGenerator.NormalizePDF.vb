' Runs PDF normalization through a fresh SelravioPDFNewLib built from the licence key, forwarding
' every argument and returning its Boolean result, with errors swallowed.
Imports System.Math
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports PeldeRex.PeldeRex
Imports EldeRia.EldeRia
Imports System.Security.Cryptography


Namespace EldeRia
Partial Public Class FormGenerator
    Public Shared Function NormalizePDF(ByVal InputPDFPath As String, Optional ByVal SelravioLicensekey As String = "", Optional ByVal InputPDFPassword As String = "", Optional ByVal Kill_AcroForm As Boolean = False, Optional ByVal OutputPDF As String = "", Optional ByRef XMPData As String = "") As Boolean
        ' Any failure, including a failed constructor leaving PDF as Nothing, skips ahead, so ret
        ' keeps its default False.
        On Error Resume Next
        Dim ret As Boolean

        Dim PDF As PeldeRex.PeldeRex.SelravioPDFNewLib
        PDF = New PeldeRex.PeldeRex.SelravioPDFNewLib(SelravioLicensekey, "", "", False, False)

        ret = PDF.NormalizePDF(InputPDFPath, SelravioLicensekey, InputPDFPassword, Kill_AcroForm, OutputPDF, XMPData)

        PDF = Nothing
        ' Clears the error swallowed above so it doesn't stay in Err after return.
        Err.Clear()

        Return ret
    End Function

    Private Sub enumFonts(ByRef PDF As PeldeRex.PeldeRex.SelravioPDFNewLib)

        On Error Resume Next

        ' Skips the call when no library object is given.
        If PDF IsNot Nothing Then
            PDF.SelectDocFont("", False, "", False, False)
        End If

        Err.Clear()


    End Sub


End Class
End Namespace
