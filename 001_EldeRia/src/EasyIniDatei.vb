''' <summary>
''' Use this as replacement for easyini.vb
''' </summary>
<Serializable()>
Public Class EasyIniDatei


  ''' <summary>
  '''   liest Wert
  ''' </summary>
  ''' <param name="IniPath">Pfad</param>
  ''' <param name="Sektion">Sektion</param>
  ''' <param name="Schlüssel">Schlüssel (Key)</param>
  ''' <param name="Standardwert">Standard, falls kein bestehender Wert gelesen wird</param>
  Public Shared Function WertLesen(ByVal IniPath As String, ByVal Sektion As String, ByVal Schlüssel As String, Optional ByVal Standardwert As String = "", Optional ByVal BufferSize As Integer = 10240) As String
    ' Any runtime error from here on is skipped instead of raised, so the caller gets whatever the
    ' result held when the error occurred, which starts as "".
    On Error Resume Next
    WertLesen = ""
    ' An empty path returns "" at once, without looking at the disk and ignoring Standardwert.
    If Not (IniPath = "") Then
      If System.IO.File.Exists(IniPath) Then
        With New INIDatei(IniPath, False, False, Nothing)
          WertLesen = .WertLesen(Sektion, Schlüssel, Standardwert, BufferSize, Nothing, "")
        End With
      Else
        ' If the file does not exist, Standardwert is returned only when it is not blank after
        ' trimming; for example "  " gives "" rather than the spaces.
        If Not (Trim(Standardwert) = "") Then
          WertLesen = Standardwert
        End If
      End If
    End If
    ' Clears the error state so that errors swallowed here stay out of the caller's Err object.
    Err.Clear()
  End Function

  ''' <summary>
  '''   schreibt Wert
  ''' </summary>
  ''' <param name="IniPath">ConfigurationPath</param>
  ''' <param name="Sektion">Sektion unter <code>[....]</code></param>
  ''' <param name="Schlüssel">Der key</param>
  ''' <param name="Wert">Das was reinsoll</param>
  Public Shared Function WertSchreiben(ByVal IniPath As String, ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String) As String
    On Error Resume Next
    ' The result is always "", so callers get no sign of whether the write worked; unlike
    ' WertLesen, there is no check that the file exists.
    WertSchreiben = ""
    If Not (IniPath = "") Then
      With New INIDatei(IniPath, False, False, Nothing)
        .WertSchreiben(Sektion, Schlüssel, Wert, "")
      End With
    End If
    Err.Clear()
  End Function


  ''' <summary>
  ''' Each get or set builds a fresh INIDatei and goes through its mem cache methods; an exception
  ''' makes the getter return "" and the setter do nothing.
  ''' </summary>
  Public Shared Property MemProperty(ByVal sSection As String, Optional sKey As String = "") As String
    Get
      Try
        Dim x As New INIDatei

        MemProperty = ""
        If x Is Nothing Then
          Exit Property
        End If
        MemProperty = x.GetFromMemCache(sSection, sKey, "")

        x = Nothing
      Catch ex As Exception
        Dim sErr As String

        sErr = ex.Message
        MemProperty = ""
        Err.Clear()
      End Try
    End Get

    Set(ByVal value As String)
      Try
        Dim x As New INIDatei

        If x Is Nothing Then
          Exit Property
        End If
        x.Add2Memcache(sSection, sKey, value, "")
        x = Nothing

      Catch ex As Exception
        Dim sErr As String

        sErr = ex.Message
      End Try
    End Set
  End Property

End Class
