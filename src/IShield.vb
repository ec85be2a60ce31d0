' Checks whether InstallShield setups succeeded by reading ResultCode under [ResponseResult] in
' each setup.log and writing PASSED or FAILED lines to one log file.
' SearchInstallSheildSetupFromReg starts a fresh log, picks the Uninstall key by IsOS64bit, and
' hands each InstallShield_{ entry's InstallSource to CheckLogFile. CheckInstallLog instead takes
' setup folders from the [BTOSProcessed] section of cia.ini. It records its verdict as an INI
' RESULT key in that same log.
Imports System.Globalization
Imports System.IO
Module IShield
    Private Const REGPATH_UNINSTALL32 As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\"
    Private Const REGPATH_UNINSTALL64 As String = "Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\"
    ''' <summary>
    ''' LogInfo appends plain lines here, and WritePrivateProfileString also writes an [IsLogCheck]
    ''' section into it, so the file serves as both log and INI.
    ''' </summary>
    Private Const PATH_LOGFILE As String = "c:\system.sav\Logs\ISLogChkT.log"

    Private Const FILE_PATH_INSTALL_LOG As String = "C:\System.sav\util\install.log"
    Private Const FILE_PATH_CIA_INI As String = "C:\System.sav\util\cia.ini"

    Public Declare Auto Function GetPrivateProfileString Lib "Kernel32.dll" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Declare Auto Function WritePrivateProfileString Lib "Kernel32.dll" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Fixed en-US culture for case conversions, so keyword matches don't vary with the machine's
    ''' regional settings.
    ''' </summary>
    Private mCi As CultureInfo = New CultureInfo("en-US")

    Public Function GetPrivateINIString(ByVal strAppName As String, _
                                          ByVal strKeyName As String, _
                                          ByVal strDefault As String, _
                                          ByVal strFileName As String) As String
        ' GetPrivateProfileString copies at most 511 characters into this 512-character buffer;
        ' the result is trimmed before callers compare it.
        Dim sTemp As New System.Text.StringBuilder(512)

        GetPrivateProfileString(strAppName, strKeyName, strDefault, sTemp, sTemp.Capacity, strFileName)

        Return sTemp.ToString().Trim
    End Function
    Public Function Init() As Boolean
        Init = True
    End Function

    Private Function IsOS64bit() As Boolean
        IsOS64bit = False
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim strInfo As String = ""
        Try
            ' Failing to open the key or read the value, including a missing key that leaves
            ' regKey Nothing, is caught and reported as UNKNOWN. The function then returns False,
            ' so the caller searches the 32-bit Uninstall path.
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Session Manager\Environment")
            strInfo = regKey.GetValue("PROCESSOR_ARCHITECTURE")
        Catch ex As Exception
            strInfo = "FAILED"
        End Try

        If strInfo = "FAILED" Then
            System.Console.WriteLine("OS BIT      : UNKNOWN")
            Exit Function
        End If

        ' Only AMD64 counts as 64-bit; any other value, such as x86, is treated as 32-bit.
        If strInfo.ToUpper(mCi) = "AMD64" Then
            System.Console.WriteLine("OS BIT      : 64-bit")
            IsOS64bit = True
        Else
            System.Console.WriteLine("OS BIT      : 32-bit")
            IsOS64bit = False
        End If

    End Function

    Public Function SearchInstallSheildSetupFromReg() As Boolean
        SearchInstallSheildSetupFromReg = False
        Dim regMyKey As Microsoft.Win32.RegistryKey, regMyKeyVal As Microsoft.Win32.RegistryKey

        Dim strRegSubKey = "", bIsOS64bit As Boolean

        Dim strInstallSource As String = "", arrSubKeys() As String

        If File.Exists(PATH_LOGFILE) = True Then File.Delete(PATH_LOGFILE)

        Call LogInfo(" ================================================== ")
        Call LogInfo(" This log file is for testing. ")
        Call LogInfo(" DO NOT OPEN OBS.")
        Call LogInfo(" ================================================== ")
        Call LogInfo("")

        bIsOS64bit = IsOS64bit()

        If bIsOS64bit = True Then
            strRegSubKey = REGPATH_UNINSTALL64
        Else
            strRegSubKey = REGPATH_UNINSTALL32
        End If

        'Get Software\Microsoft\Windows\CurrentVersion\Uninstall
        Try
            regMyKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strRegSubKey)
        Catch ex As Exception
            Call LogInfo(" WARNING : got exception... exit")
            Exit Function
        End Try
        '****************************************************************
        'HKLM/Software/Microsoft/Windows/CurrentVersion/Uninstall/*
        'Search Uninstall for "InstallShield_{"
        arrSubKeys = regMyKey.GetSubKeyNames()


        For Each strPath As String In arrSubKeys
            ' Only subkeys beginning with InstallShield_{ in any case are checked; others are
            ' skipped without logging.
            If Not strPath.ToLower(mCi).StartsWith("installshield_{") Then
                Continue For
            End If
            Call LogInfo(" strRegSubKey = " + strPath)
            regMyKeyVal = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strRegSubKey & strPath)
            ' "setup.log" is appended directly to InstallSource. The file is only found when
            ' InstallSource ends with a backslash. A missing InstallSource reads as "".
            strInstallSource = regMyKeyVal.GetValue("InstallSource", "").ToString()
            regMyKeyVal.Close()
            Call LogInfo(" InstallSource = " + strInstallSource)
            Call CheckLogFile(strInstallSource)
            Call LogInfo("")
        Next

        ' True once the loop ends, whatever the per-entry verdicts were; those are only in the
        ' log.
        SearchInstallSheildSetupFromReg = True

    End Function

    ''' <summary>
    ''' Logs one verdict for strPath &amp; "setup.log": WARN when the file is missing, PASSED for
    ''' ResultCode "0", FAILED for any other value such as "-3". A missing ResultCode reads as ""
    ''' and returns with no Result line. Every path returns True.
    ''' </summary>
    Private Function CheckLogFile(ByVal strPath As String) As Boolean
        Dim strResult As String = ""

        If Not File.Exists(strPath & "setup.log") Then
            Call LogInfo(" Result = WARN [no setup.log found]")
        Else
            strResult = GetPrivateINIString("ResponseResult", "ResultCode", "", strPath & "setup.log")
            If strResult = "" Then
                Return True
            End If
            If strResult = "0" Then
                Call LogInfo(" Result = PASSED")
            Else
                Call LogInfo(" Result = FAILED")
            End If
        End If

        Return True
    End Function


    Private Sub LogInfo(ByVal strMessage As String)
        Try
            My.Computer.FileSystem.WriteAllText(PATH_LOGFILE, strMessage + vbCrLf, True)
        Catch ex As Exception
        End Try
    End Sub

    '-- ENTRY POINT
    Public Function CheckInstallLog() As Boolean
        Dim bFoundBTOS As Boolean
        Dim bPassed As Boolean, nLogNum As Integer

        ' Returns False only when cia.ini is missing; otherwise it ends True and the verdict is in
        ' the RESULT key.
        CheckInstallLog = False
        If Not File.Exists(FILE_PATH_CIA_INI) Then
            Call LogInfo("Couldn't find C:\System.sav\util\cia.ini file...")
            Exit Function
        End If

        Dim strlines() As String = System.IO.File.ReadAllLines(FILE_PATH_CIA_INI)
        bFoundBTOS = False
        nLogNum = 0 : bPassed = True

        Dim line As String, sTemp As String, sLogPath As String, strResult As String = ""
        ' CHECKING is overwritten with PASSED or FAILED after the loop, so a CHECKING left in the
        ' log means the scan did not complete.
        WritePrivateProfileString("IsLogCheck", "RESULT", "CHECKING", PATH_LOGFILE)

        LogInfo(vbCrLf & "[IsLogFilesChecked]")
        For Each line In strlines
            ' Lines are ignored until the [BTOSProcessed] header (any case) is seen; after it, the
            ' next line starting with "[" ends the scan.
            If bFoundBTOS = True Then
                'CHECK FOR ANY NEW SECTION, IF FOUND RETURN TO MAIN THREAD
                If line.StartsWith("[") Then
                    Exit For
                End If

                ' The trailing space in "\setup.exe " means only command lines with text after
                ' setup.exe qualify; a line ending in setup.exe is skipped.
                If Not line.ToLower(mCi).Contains("\setup.exe ") Then
                    Continue For
                End If
                'Make sure setup.exe does not passed... this is valid log path
                sTemp = line.Substring(line.IndexOf("=") + 1, line.ToLower(mCi).IndexOf("\setup.exe ") - line.IndexOf("=") - 1)
                If Not Directory.Exists(sTemp) Then
                    Continue For
                End If
                If Not File.Exists(sTemp & "\setup.iss") Then
                    Continue For
                End If
                'OOK-OKI, get log path
                sLogPath = sTemp & "\setup.log"
                sLogPath = sLogPath.Replace("\\", "\")
                If File.Exists(sLogPath) = False Then
                    Continue For
                End If
                'oOK- OKI
                nLogNum = nLogNum + 1
                ' A missing ResultCode reads as "-1", so a setup.log without one is logged as
                ' FAILED.
                strResult = GetPrivateINIString("ResponseResult", "ResultCode", "-1", sLogPath)
                If strResult.Trim = "0" Then
                    LogInfo("LogFile" + nLogNum.ToString + ": " + sLogPath + " => PASSED")
                Else
                    LogInfo("LogFile" + nLogNum.ToString + ": " + sLogPath + " => FAILED")
                    bPassed = False
                    Continue For
                End If

            Else
                If line.ToLower(mCi).StartsWith("[btosprocessed]") Then
                    bFoundBTOS = True
                End If
            End If
        Next

        ' bPassed starts True and is cleared only by a failing log, so a cia.ini with no section
        ' or no qualifying setup lines still ends as PASSED.
        If bPassed = True Then
            WritePrivateProfileString("IsLogCheck", "RESULT", "PASSED", PATH_LOGFILE)
        Else
            WritePrivateProfileString("IsLogCheck", "RESULT", "FAILED", PATH_LOGFILE)
        End If

        CheckInstallLog = True

    End Function

End Module
