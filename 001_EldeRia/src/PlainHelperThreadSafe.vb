Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Contains miscellaneous functions usable in any context, many of them need not be instanciated, can be called directly
''' </summary>
''' <remarks></remarks>
<System.Serializable()> _
Public Class PlainHelperThreadSafe

    ''' <summary>
    ''' Generates a MD5 as HEX String (Lowercase without "-"
    ''' </summary>
    ''' <param name="strSource"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateMD5_HEX(ByVal strSource As String) As String
        Err.Clear()

        Return PlainHelper.GenerateMD5_HEX(strSource)


    End Function

    ''' <summary>
    ''' Returns wheter the Value is a number 0 to 9
    ''' </summary>
    ''' <param name="ToCheck"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property IsNumberChar(ByVal ToCheck As Char) As Boolean
        Get

            On Error Resume Next

            Return PlainHelper.IsNumberChar(ToCheck)

        End Get
    End Property

    ''' <summary>
    ''' Returns wheter running with Administrator role or equivalent (works also on Windows 2000 machines)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property IsElevated() As Boolean
        Get

            On Error Resume Next

            Return PlainHelper.IsElevated

        End Get
    End Property

    ''' <summary>
    ''' Write a message in the specified event log (default is "Selravio"), use it for Compliance messages
    ''' </summary>
    ''' <param name="Value">Message to be written</param>
    ''' <param name="AModule">Eventlog to be used</param>
    ''' <param name="EType">Event type according the values defined for the .NET class</param>
    ''' <param name="EventID">Event ID</param>
    ''' <remarks></remarks>
    Public Shared Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
        On Error Resume Next

        ' The managed thread ID prefix separates lines written by concurrent threads.
        PlainHelper.WriteEventLog(CStr(System.Threading.Thread.CurrentThread.ManagedThreadId) & ": " & Value, AModule, EType, EventID)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Write a message in the specified solar event log (default is "Selravio") depending on the provided ID
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <param name="EventID"></param>
    ''' <remarks></remarks>
    Public Shared Sub WriteEventLog4Solar(ByVal Value As String, Optional ByVal EventID As Integer = 0)
        On Error Resume Next

        Dim DoLog As Boolean = False

        If Trim(Value) <> "" Then
            ' Only a non-blank message with an ID below 1000, one of the listed IDs, or text
            ' containing "Procsessing took" is logged. The text match ignores case and uses the
            ' spelling shown here.
            If EventID < 1000 Then DoLog = True
            If EventID = 5011 Then DoLog = True
            If InStr(LCase(Value), LCase("Procsessing took")) > 0 Then DoLog = True
            If EventID = 9001 Then DoLog = True
            If EventID = 9002 Then DoLog = True
            If EventID = 5050 Then DoLog = True

            If DoLog Then
                ' The message is prefixed with process and thread IDs, e.g. "4120:7: text". It
                ' always goes to the "Selravio" log as Information.
                PlainHelper.WriteEventLog(CStr(System.Diagnostics.Process.GetCurrentProcess.Id) & ":" & CStr(System.Threading.Thread.CurrentThread.ManagedThreadId) & ": " & Value, "Selravio", EventLogEntryType.Information, EventID)
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Converts a provided string to a double value. This value cay contain only numbers, any point represents a decimal separtor
    ''' (convert the decimal separator to the #."# value if needed before calling the method).
    ''' </summary>
    ''' <param name="InputString">The string that represents the double </param>
    ''' <param name="Trouble">True in the output variable Trouble means that some charactes are not compatible with a double value.</param>
    ''' <returns>The double conversion of the provided string</returns>
    ''' <remarks>Input string values can be just ")", "(", any other character represent an error. Do not use thousands separator, does not support
    ''' Infinity, +Infinity or NaN. SO caracter "," is accepted just as a decima separator charecter.</remarks>
    Public Shared Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
        On Error Resume Next

        Return PlainHelper.Str2Double(InputString, Trouble)

    End Function

    ''' <summary>
    ''' Converts the input value to the output string that represents the value, decimal separotor is "."
    ''' </summary>
    ''' <param name="InputVal">The double value to be converted</param>
    ''' <param name="AfterCommaDigits">0 allows Mantisse representation, other values are bings converted to ALL digits repected. Decimal is always "."
    '''  against regional settings.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
        On Error Resume Next

        Return PlainHelper.Double2Str(InputVal, AfterCommaDigits)

    End Function

    ''' <summary>
    ''' Returns a unique ID that is usable as Filename for PDFs, this value is unique
    ''' </summary>
    ''' <value></value> 
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property GUIDstr() As String
        Get

            On Error Resume Next

            Return PlainHelper.GUIDstr
        End Get
    End Property

    ''' <summary>
    ''' Reads a String (not dword) value from the registry (typically for redirect
    ''' </summary>
    ''' <param name="Hive"></param>
    ''' <param name="Force32Bit">If running on 64 bit MS Office, getting values from 64 bit keys are avoided, so values set by 32 bit Adobe Reader werebes store is taken into consdieration too </param>
    ''' <param name="ForceAsDword">Convert to HEX and force as REG_DDWORD even if originally a REG_SZ is used</param> 
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False, Optional ByVal ForceAsDword As Boolean = False) As String
        Get

            On Error Resume Next

            Return PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword)
        End Get
        Set(ByVal value As String)

            ' Unlike the getter, the setter has no error trap, so exceptions reach the caller.
            PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword) = value
        End Set
    End Property
    Public Shared Function Base64ToHEX(ByVal Base64Number As String) As String
        On Error Resume Next

        Return StringModule.Base64ToHEX(Base64Number)
    End Function

    ''' <summary>
    ''' Transforms a Base64 string value in an array of bytes.
    ''' </summary>
    ''' <param name="Base64Number">Base64 representation of a number, can contain also abcdefghijlkmnopqrstuvwxyz chars and +-/_= but not other chars.</param>
    ''' <returns></returns>
    ''' <remarks>Notation A-Z = 0 till 51, a-z = 52 till 103, + =104, - =105, / =106, _ =107, = =108</remarks>
    Public Shared Function Base64ToBA(ByVal Base64Number As String) As Byte()
        On Error Resume Next

        Return StringModule.Base64ToBA(Base64Number)
    End Function

    ''' <summary>
    ''' Function to transform from Base64 representation of integer to numerical value in decimal notation, note that this function returns a double value
    ''' that is not able to represent the exact value for values >= 253. Use other methods for converting result of Base64ToHEX() instead of this 
    ''' function for bigger values to be converted. 32 bit integer Values >= 2 ^ 22 shall not be sent to this function.
    ''' </summary>
    ''' <param name="Base64Number">Base64 representation of a number, can contain also abcdefghijlkmnopqrstuvwxyz chars and +-/_= but not other chars.</param>
    ''' <returns>Numeric representation as double of the base64 samed value. Returns 0 in case of an error.</returns>
    ''' <remarks>Notation A-Z = 0 till 51, a-z = 52 till 103, + =104, - =105, / =106, _ =107, = =108</remarks>
    Public Shared Function Base64ToInteger(ByVal Base64Number As String) As Long
        On Error Resume Next

        Return StringModule.Base64ToInteger(Base64Number)
    End Function

    ''' <summary>
    ''' Return the number of seconds from midnight of current day
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property SecondsFromMidnight() As Long
        Get

            On Error Resume Next

            Return PlainHelper.SecondsFromMidnight

        End Get
    End Property


    ''' <summary>
    ''' Write the string was into SelraVio Logfiles, returns true if the file was written, false if error occurs
    ''' </summary>
    ''' <param name="was"></param>
    ''' <param name="LogPath">The path can have a suffix that  is going to be used as final part of the logfile name in case it does not contain a drive, slashes or back-slashes.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Logge(ByVal was As String, Optional ByVal LogPath As String = "") As Boolean
        On Error Resume Next

        Dim lResult As Boolean = True
        Dim lLogFile As String = ""
        Dim LogSuffix As String = ""

        ' A value without "\" or ":" is taken as a file name suffix rather than a directory.
        If LogPath <> "" Then
            If InStr(LogPath, "\") = 0 Then
                If InStr(LogPath, ":") = 0 Then
                    LogSuffix = LogPath
                    LogPath = ""
                End If
            End If
        End If

        ' Any directory passed in is replaced here, so only a suffix found above survives.
        ' Built with the system's separator, so that the folder created is the folder written to.
        LogPath = "c:" & Path.DirectorySeparatorChar & "log"

        If LogPath <> "" Then
            ' A blank or whitespace-only message writes nothing.
            If Trim(was) <> "" Then

                ' The seconds since midnight are prefixed to the message, e.g. "3725: text" at
                ' 01:02:05.
                was = SecondsFromMidnight & ": " & was
                If Right(LogPath, 1) <> Path.DirectorySeparatorChar Then LogPath = LogPath & Path.DirectorySeparatorChar

                ' If the directory cannot be created, the error is swallowed and the check below
                ' skips the write and returns False.
                If Directory.Exists(LogPath) = False Then
                    Directory.CreateDirectory(LogPath)
                End If

                If Directory.Exists(LogPath) Then

                    If Right(LogPath, 1) <> Path.DirectorySeparatorChar Then LogPath = LogPath & Path.DirectorySeparatorChar

                    If Trim(LogSuffix) = "" Then
                        ' There is one file per process and thread, so threads never share a file.
                        ' For example: c:\log\4120_7.txt, or c:\log\4120_7_ocr.txt with the suffix
                        ' "ocr".
                        lLogFile = LogPath & CStr(Process.GetCurrentProcess.Id) & "_" & CStr(System.Threading.Thread.CurrentThread.ManagedThreadId) & ".txt"
                    Else
                        lLogFile = LogPath & CStr(Process.GetCurrentProcess.Id) & "_" & CStr(System.Threading.Thread.CurrentThread.ManagedThreadId) & "_" & LogSuffix & ".txt"
                    End If
                    ' A CRLF is added only when missing, so each call produces exactly one line
                    ' ending.
                    If Right(was, 2) <> vbCrLf Then was = was & vbCrLf
                    Err.Clear()
                    File.AppendAllText(lLogFile, was)
                    If Err.Number <> 0 Then lResult = False
                Else
                    lResult = False
                End If

            End If

        End If
        Err.Clear()

        Return lResult
    End Function

    ''' <summary>
    ''' Returns a random integer number from 0 to the value specified
    ''' </summary>
    ''' <param name="toVal"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property RandomNumberFromTo(ByVal toVal As Integer) As Integer
        Get
            On Error Resume Next

            Return PlainHelper.RandomNumberFromTo(toVal)

        End Get
    End Property

    ''' <summary>
    ''' Number of CPUS (logical processors) or next 2 power available
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property CoreCount() As Integer
        Get

            On Error Resume Next

            Return PlainHelper.CoreCount
        End Get
    End Property

    ''' <summary>
    ''' Return the minutes from midnight for the current day
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property MinuteOfDay() As Integer
        Get

            On Error Resume Next

            Return PlainHelper.MinuteOfDay
        End Get
    End Property

End Class
