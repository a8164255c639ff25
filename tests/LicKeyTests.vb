Imports EldeRia
Imports Microsoft.Win32

''' <summary>
''' Puts a test behind the licence check. LicKey keeps the evaluation's first-use date (days since
''' LicKey.BaseDate) in HKCU\Software and HKLM\Software under its GUID; this writes day 1, so the
''' 10-day evaluation has long ended, and Dispose puts back what both hives held before (LicKey copies
''' the older date into HKLM when it runs as administrator).
''' </summary>
Friend NotInheritable Class EvaluationOver
    Implements IDisposable

    Friend Const FirstUseValue As String = "69087cc2-3689-4d5f-a7a0-c569010c2122"
    Private ReadOnly _savedUser As Object = Registry.CurrentUser.OpenSubKey("Software")?.GetValue(FirstUseValue)
    Private ReadOnly _savedMachine As Object = Registry.LocalMachine.OpenSubKey("Software")?.GetValue(FirstUseValue)

    Public Sub New()
        Registry.CurrentUser.CreateSubKey("Software").SetValue(FirstUseValue, 1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Restore(Registry.CurrentUser, _savedUser)
        Restore(Registry.LocalMachine, _savedMachine)
    End Sub

    Private Shared Sub Restore(hive As RegistryKey, saved As Object)
        Using key As RegistryKey = hive.OpenSubKey("Software", True)
            If key Is Nothing Then Return
            If saved Is Nothing Then key.DeleteValue(FirstUseValue, False) Else key.SetValue(FirstUseValue, saved)
        End Using
    End Sub
End Class

Public Class LicKeyTests

    ' 26 characters of the Base32 alphabet, shaped like a key; no key.
    Private Const MadeUpKey As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    <Fact>
    Public Sub AfterTheEvaluationAMadeUpKeyLicensesNothing()
        Using evaluation As New EvaluationOver
            Dim check As New LicKey("AltaVex")
            Assert.False(check.IsEvalVersion)
            Assert.False(check.LicenseValid(MadeUpKey))
            Assert.False(check.LicenseValid("not a key!"))
            Assert.Equal(LicKey.LicenseType.none, LicKey.License_Type(MadeUpKey))
            Assert.Equal(LicKey.Products.unknown, LicKey.Licensed_Product(MadeUpKey))
            Assert.Equal(0, LicKey.Licensed_User(MadeUpKey & ",QRSTUVWXYZ234567ABCDEFGHIJ"))
        End Using
    End Sub

    <Fact>
    Public Sub NeitherADeletedUserDateNorAStaleErrorRestartsTheEvaluation()
        Using evaluation As New EvaluationOver
            ' Run as administrator (root here), the check copies the older date into HKLM ...
            Assert.False(New LicKey("AltaVex").IsEvalVersion)
            Assert.Equal(1, Registry.LocalMachine.OpenSubKey("Software").GetValue(EvaluationOver.FirstUseValue))
            ' ... and from there back to the user.
            Registry.CurrentUser.OpenSubKey("Software", True).DeleteValue(EvaluationOver.FirstUseValue)
            Assert.False(New LicKey("AltaVex").IsEvalVersion)
            Assert.Equal(1, Registry.CurrentUser.OpenSubKey("Software").GetValue(EvaluationOver.FirstUseValue))
            ' Nor does an error that earlier code left in Err.
            Err.Number = 5
            Assert.False(New LicKey("AltaVex").IsEvalVersion)
        End Using
    End Sub

    <Fact>
    Public Sub RegistryLicenceCsvIsKeptEncryptedUnderTheBase32ProductName()
        Dim createdKey As Boolean = Registry.CurrentUser.OpenSubKey("Software\Selravio") Is Nothing
        ' RFC 4648 Base32 of "ZUGFeRD" without padding.
        Const ValueName As String = "LJKUORTFKJCA"
        Using evaluation As New EvaluationOver
            Try
                Registry.CurrentUser.CreateSubKey("Software\Selravio").Close()
                LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD) = MadeUpKey
                Dim stored As String = CStr(Registry.CurrentUser.OpenSubKey("Software\Selravio").GetValue(ValueName))
                Assert.NotEmpty(stored)
                Assert.DoesNotContain(MadeUpKey, stored)
                Assert.Equal(MadeUpKey, LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD))
                ' Stored is not licensed: the stored key counts no users.
                Assert.Equal(0L, LicKey.LicensedUserFromRegistry(LicKey.Products.ZUGFeRD))
                Assert.False(LicKey.IsAnythingLicensed)
            Finally
                If createdKey Then
                    Registry.CurrentUser.DeleteSubKeyTree("Software\Selravio", False)
                Else
                    Registry.CurrentUser.OpenSubKey("Software\Selravio", True).DeleteValue(ValueName, False)
                End If
            End Try
        End Using
    End Sub

End Class
