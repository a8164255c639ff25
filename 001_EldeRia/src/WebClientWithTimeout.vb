Imports System.Net

''' <summary>
''' WebClient with 5 seconds timeout
''' </summary>
Public Class WebClientWithTimeout
    Inherits WebClient

    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As System.Net.WebRequest
        Dim wr As WebRequest = MyBase.GetWebRequest(address)
        ' Timeout is in milliseconds and covers synchronous requests only; async WebClient methods
        ' ignore it.
        wr.Timeout = 5000 ' timeout in milliseconds , so 5 seconds here
        Return wr
    End Function

End Class
