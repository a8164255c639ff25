' Holds a shared DoForceUniCode flag, which starts False, and SafeDictionary, a Dictionary that
' takes one private lock object for each indexer get, set and TryGetValue call.
Option Explicit On
Option Strict On
'-----
Imports System

<Serializable>
Public Module IniFileCache
  Public DoForceUniCode As Boolean = False
End Module

<Serializable()>
Friend Class SafeDictionary(Of TKey, TValue)

  Private ReadOnly _Padlock As New Object()
  Private ReadOnly _Dictionary As New Dictionary(Of TKey, TValue)()


  Public Sub New()
  End Sub


  ''' <summary>
  ''' Setting an existing key replaces its value, and setting a new key adds it, both while holding
  ''' the lock.
  ''' </summary>
  Default Public Property Item(ByVal key As TKey) As TValue
    Get
      On Error Resume Next

      SyncLock _Padlock
        Return _Dictionary(key)
      End SyncLock

      Err.Clear()
    End Get
    Set(ByVal value As TValue)
      On Error Resume Next

      SyncLock _Padlock
        _Dictionary(key) = value
      End SyncLock

      Err.Clear()
    End Set
  End Property


  Public Function TryGetValue(ByVal key As TKey, ByRef value As TValue) As Boolean
    On Error Resume Next

    SyncLock _Padlock
      Return _Dictionary.TryGetValue(key, value)
    End SyncLock

    Err.Clear()
  End Function ' TryGetValue

End Class
