Imports System.Xml
Public Class easyDrareVia

    ' ******************************************************************************************
    ' Nombre clase:  easyDrareVia
    ' Fecha:         Abril 2011
    ' Comentarios:   Clase para tratar con las librerias de sign de factura eletronica
    ' ******************************************************************************************

    ' ******************************************************************************************
    ' Funcion:       SignXML
    ' Fecha:         Abril 2011
    ' Comentarios:   Funcion que firma un archivo XML dado el hash de un certificado
    ' ******************************************************************************************
    Public Shared Function SignXML(ByVal XMLPath As String, ByVal CertHash As String, Optional ByRef XMLData As XmlElement = Nothing) As Byte()
        ' Any failure gives an empty array and never an exception; errors are swallowed and
        ' cleared before returning.
        On Error Resume Next

        Dim localReturn As Byte() = {}
        Dim localXMLLib As New DrareVia

        Array.Resize(localReturn, 0)
        SignXML = localReturn

        ' Spaces are stripped, so "AB CD" becomes "ABCD"; a blank hash leaves the library's
        ' CertHash untouched.
        CertHash = Trim(Replace(CertHash, " ", ""))

        Err.Clear()

        If localXMLLib Is Nothing Then
            Exit Function
        End If

        ' The ".xml" test matches anywhere in the path and ignores case, so "a.XML.bak" passes.
        If XMLPath = "" Then
            Exit Function
        End If
        ' validamos que sea un arrchivo de tipo XML, XSIG o similar, con contenido XML

        If InStr(LCase(XMLPath), ".xml") <= 0 Then
            Exit Function
        End If

        If Not IO.File.Exists(XMLPath) Then
            Exit Function
        End If

        If Err.Number <> 0 Then
            Exit Function
        End If

        If Trim(Replace(CertHash, " ", "")) <> "" Then
            localXMLLib.CertHash = CertHash
        End If

        localReturn = localXMLLib.ReturnXMLSignature(XMLPath, XMLData)

        SignXML = localReturn
        Err.Clear()
        Exit Function

    End Function

End Class
