' Stand-in for the COM library Selravio_ZUGFeRD of another product, which can't be had here.
' InstallLib32 only creates its two classes by ProgId (CreateObject) to see whether the library is
' registered, and calls no member of them.

Public Class XML
End Class

Public Class PDFForms
End Class
