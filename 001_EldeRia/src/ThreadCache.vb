''' <summary>
''' Keeps a process-wide cache of strings by key, stamping each entry when it is written so that
''' reads can reject entries older than a given number of seconds. Both dictionaries are created
''' lazily and are read and written together under CacheLock, which keeps each value paired with its
''' timestamp. Safe_Dictionary adds its own lock on each access and swallows errors, so a missing
''' key yields the type's default value instead of an exception.
''' </summary>
<Serializable()>
Module ThreadCache

    Private Structure vCache
        Public Cache As Safe_Dictionary(Of String, String)
        Public CacheAge As Safe_Dictionary(Of String, Date)
    End Structure

    Public _pathCache As String = ""
    Public _FormTempDir As String = ""
    Public _UserTempDir As String = ""
    Public HighestLicenseNumber As Integer = 0
    Public HighestLicenseType As LicKey.LicenseType = LicKey.LicenseType.none

    Private Cache As vCache

    Private ReadOnly CacheLock As New Object

    Public Property CacheItem(Key As String, Optional MaxAgeInSec As Integer = 0) As String
        Get
            On Error Resume Next
            Dim NewVal As String
            Dim iReturnStale As Boolean = False
            Dim dtCacheDate As Date

            NewVal = ""
            dtCacheDate = Now()

            SyncLock (CacheLock)

                If Cache.Cache Is Nothing Then
                    Cache.Cache = New Safe_Dictionary(Of String, String)
                    Cache.CacheAge = New Safe_Dictionary(Of String, Date)
                End If

                ' For a missing key both lookups yield defaults, Nothing and Date.MinValue; with a
                ' max age that date reads as stale and "" is returned, and without one the result
                ' is Nothing.
                NewVal = Cache.Cache(Key)
                dtCacheDate = Cache.CacheAge(Key)

                If MaxAgeInSec > 0 Then
                    Dim _seconds As TimeSpan

                    _seconds = Now() - dtCacheDate

                    ' Math.Abs also treats a timestamp in the future as stale; e.g. an entry
                    ' written 90 seconds ago with MaxAgeInSec 60 returns "".
                    If Math.Abs(_seconds.TotalSeconds) > MaxAgeInSec Then
                        iReturnStale = True
                    End If

                End If

            End SyncLock

            If iReturnStale Then
                Return ""
            End If

            Return NewVal
            Err.Clear()
        End Get
        Set(value As String)
            On Error Resume Next
            SyncLock (CacheLock)

                If Cache.Cache Is Nothing Then
                    Cache.Cache = New Safe_Dictionary(Of String, String)
                    Cache.CacheAge = New Safe_Dictionary(Of String, Date)
                End If

                Cache.Cache(Key) = value
                Cache.CacheAge(Key) = Now()
            End SyncLock
            Err.Clear()
        End Set
    End Property

End Module

<Serializable()> Friend Class Safe_Dictionary(Of TKey, TValue)
    Private ReadOnly _Padlock As Object
    Private ReadOnly _Dictionary As Dictionary(Of TKey, TValue)

    Public Sub New()
        _Padlock = New Object()
        _Dictionary = New Dictionary(Of TKey, TValue)()
    End Sub

    Default Public Property Item(ByVal key As TKey) As TValue
        Get
            On Error Resume Next
            SyncLock _Padlock
                ' Returning inside SyncLock still releases the lock.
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
            ' A missing key returns False and sets value to the type's default.
            Return _Dictionary.TryGetValue(key, value)
        End SyncLock
        Err.Clear()
    End Function

End Class
