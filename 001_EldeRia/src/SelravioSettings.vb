Imports System.IO
''' <summary>
''' Settings containers for default settings (local configuration)
''' </summary>
<Serializable>
Module SelravioSettings

  Public Enum aSetting
    TempPath = 0
  End Enum

  ''' <summary>
  ''' Returns settings from Registry (areas see registry documentation)
  ''' </summary>
  ''' <param name="Setting">area (Key) of registry settings</param>
  Public Property Settings(ByVal Setting As aSetting) As String
    Get
      On Error Resume Next
      Settings = ""

      Dim SettingDBKey As String = ""

      ' Select Case
      Select Case Setting
        Case aSetting.TempPath
          SettingDBKey = "temppath"

      End Select ' Setting

      ' Only a mapped setting gets a registry key; an unmapped value skips the read and falls
      ' through to the defaults.
      If Not LCase(Trim(SettingDBKey)) = "" Then
        Settings = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Settings\" & LCase(Trim(SettingDBKey)), True, False)
      End If

      If Trim(Settings) = "" Then
        ' Defaults:
        ' -> Selravio Engine path is temp folder
        If Setting = aSetting.TempPath Then
          Settings = PlainHelper.TempFolder

          If Not Trim(Settings) = "" Then
            ' Only a value that contains a backslash is treated as a folder to create and
            ' normalise.
            If InStr(Settings, "\") > 0 Then
              If Not Directory.Exists(Settings) Then
                Directory.CreateDirectory(Settings)
              End If
              ' The value is written back only when the backslash had to be added, e.g. "C:\Temp"
              ' is stored as "C:\Temp\".
              If Not Settings.EndsWith("\") Then
                Settings = Settings & "\"
                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Settings\" & LCase(Trim(SettingDBKey)), True, False) = Settings
              End If
            End If
          End If
        End If
      End If

      Err.Clear()
    End Get

    Set(ByVal value As String)
      ' Failures are swallowed, so the caller cannot tell whether the registry value was stored.
      On Error Resume Next
      Dim SettingDBKey As String = ""

      ' Select Case
      Select Case Setting
        Case aSetting.TempPath
          SettingDBKey = "temppath"

      End Select ' Setting

      If Not LCase(Trim(SettingDBKey)) = "" Then
        PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Settings\" & LCase(Trim(SettingDBKey)), True, False) = value
      End If

      Err.Clear()
    End Set
  End Property


End Module
