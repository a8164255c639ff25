' Console start of the folder-signing service: DrareViaService.exe [SignFolder [CertificateHash]].
' Without arguments ServiceDrareVia takes both from the SignFolder and CertificateHash settings.
' Start keeps signing until the process is ended.
Module DrareViaService

    Sub Main(ByVal args() As String)
        Dim SignFolder As String = ""
        Dim CertHash As String = ""
        If args.Length > 0 Then SignFolder = args(0)
        If args.Length > 1 Then CertHash = args(1)
        Dim service As New DrareVia.ServiceDrareVia(SignFolder, CertHash)
        service.Start()
    End Sub

End Module
