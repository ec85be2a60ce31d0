' Checks the Plug and Play devices WMI reports for any ConfigManagerErrorCode other than 0 or 45,
' skipping devices that match an ignore list, and records the verdict in RegDevT.log.
' GetIgnoreList must run first: it fills g_arrStrIgnoreDev and g_nIgnoreList from the
' [IgnoredDevices] section of the INI, which IsIgnore reads while SearchImagingDevice walks
' Win32_PnPEntity. Main and RegDevice both keep this order and write a Result key, CHECKING before
' the scan and PASSED or FAILED after. RegDevice also takes the INI path and clears the previous
' log.
Imports System.IO
Imports System.Diagnostics
Imports System.Timers
Imports System.Management
Imports System.Text

Public Class RegDevT3

    Public Declare Auto Function WritePrivateProfileString Lib "Kernel32.dll" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Public Declare Auto Function GetPrivateProfileString Lib "Kernel32.dll" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Function GetPrivateINIString(ByVal strAppName As String, _
                                          ByVal strKeyName As String, _
                                          ByVal strDefault As String, _
                                          ByVal strFileName As String) As String
        Dim sTemp As New System.Text.StringBuilder(512)

        GetPrivateProfileString(strAppName, strKeyName, strDefault, sTemp, sTemp.Capacity, strFileName)

        Return sTemp.ToString().Trim
    End Function

    ''' <summary>
    ''' Holds both the appended result lines and, through WritePrivateProfileString, the
    ''' [RegistryDevicesCheck] Result key.
    ''' </summary>
    Private g_strLogFile As String = "c:\system.sav\Logs\RegDevT.log"
    Private g_strDBGLogFile As String = "c:\system.sav\Logs\RegDevTDebug.log"
    ''' <summary>
    ''' Relative to the current working directory, not the executable's folder; RegDevice replaces
    ''' it only with a path that exists.
    ''' </summary>
    Private g_strINIFile As String = ".\RegDevT.ini"

    Private g_bDebug As Boolean = False

    ''' <summary>
    ''' Numbers failed devices from 0 in the log; it is never reset, so repeated calls on one
    ''' instance keep counting.
    ''' </summary>
    Private g_nFailNumber As Integer = 0

    Private g_nIgnoreList As Integer = 0
    ''' <summary>
    ''' Holds up to 100 patterns in slots 0 to 99; the slot after the last pattern is kept as "",
    ''' which IsIgnore treats as the end of the list.
    ''' </summary>
    Private g_arrStrIgnoreDev(100) As String
    Sub Main()


        g_arrStrIgnoreDev(0) = ""

        '--[READ PREINCHK.INI]--- START
        Dim sTemp As New System.Text.StringBuilder(512)
        ' Main reads DEBUG from .\PINChkT.ini, a different file from the g_strINIFile that
        ' supplies the ignore list.
        GetPrivateProfileString("PreinChk", "DEBUG", "0", sTemp, sTemp.Capacity, ".\PINChkT.ini")
        ' Only 1 turns on debug logging; a blank or non-numeric DEBUG counts as 0.
        If Val(sTemp.ToString()) = 1 Then g_bDebug = True
        '--[READ PREINCHK.INI]--- END

        '--[GET IGNORE LIST]-- START
        If GetIgnoreList() = False Then
            'FAILED TO READ/PROCESS IGNORE LIST
            LogInfo("FAILED INITIALIZATION...")
            Exit Sub
        End If
        '--[GET IGNORE LIST]-- END

        WritePrivateProfileString("RegistryDevicesCheck", "Result", "CHECKING", g_strLogFile)

        If SearchImagingDevice() = True Then
            WritePrivateProfileString("RegistryDevicesCheck", "Result", "PASSED", g_strLogFile)
        Else
            WritePrivateProfileString("RegistryDevicesCheck", "Result", "FAILED", g_strLogFile)
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when no device fails. An empty or nonexistent strFilepath leaves
    ''' g_strINIFile unchanged, and the result of GetIgnoreList is not checked, so a missing INI
    ''' simply means nothing is ignored.
    ''' </summary>
    Public Function RegDevice(Optional ByVal strFilepath As String = "") As Boolean
        RegDevice = False

        g_arrStrIgnoreDev(0) = ""

        If strFilepath <> "" Then
            If File.Exists(strFilepath) Then g_strINIFile = strFilepath
        End If
        '--[READ REGDEVT.INI]--- START
        Dim sTemp As New System.Text.StringBuilder(512)
        GetPrivateProfileString("PreinChk", "DEBUG", "0", sTemp, sTemp.Capacity, g_strINIFile)
        If Val(sTemp.ToString()) = 1 Then g_bDebug = True
        '--[READ REGDEVT.INI]--- END

        '--[DELETE LOG FILE]-- START
        If File.Exists(g_strLogFile) = True Then File.Delete(g_strLogFile)
        '--[DELETE LOG FILE]-- END

        '--[GET IGNORE LIST]-- START
        GetIgnoreList()
        '--[GET IGNORE LIST]-- END

        WritePrivateProfileString("RegistryDevicesCheck", "Result", "CHECKING", g_strLogFile)

        If SearchImagingDevice() = True Then
            WritePrivateProfileString("RegistryDevicesCheck", "Result", "PASSED", g_strLogFile)
            RegDevice = True
        Else
            WritePrivateProfileString("RegistryDevicesCheck", "Result", "FAILED", g_strLogFile)
        End If

    End Function

    ''' <summary>
    ''' Starts True and turns False for any device whose ConfigManagerErrorCode is neither 0 nor 45
    ''' and whose PNPDeviceID matches no ignore entry; the scan continues so every such device is
    ''' logged with its description, ID and code.
    ''' </summary>
    Private Function SearchImagingDevice() As Boolean
        SearchImagingDevice = True
        Dim objItem As ManagementObject
        Dim objWmi As ManagementClass = New ManagementClass("Win32_PnPEntity")
        Dim strLogInfo As String = ""

        LogInfo("")
        For Each objItem In objWmi.GetInstances
            If objItem("ConfigManagerErrorCode") <> "0" And objItem("ConfigManagerErrorCode") <> "45" Then
                If IsIgnore(objItem("PNPDeviceID").ToString()) = False Then
                    strLogInfo = "FAILED DEVICE #" + g_nFailNumber.ToString() + ":" + vbCrLf
                    If Not objItem("Description") = Nothing Then
                        strLogInfo = strLogInfo + "Description  : " + objItem("Description").ToString() + vbCrLf
                    Else
                        strLogInfo = strLogInfo + "Description  : Unknown Device" + vbCrLf
                    End If
                    strLogInfo = strLogInfo + "PNPDeviceID  : " + objItem("PNPDeviceID").ToString() + vbCrLf
                    strLogInfo = strLogInfo + "Code         : [" + objItem("ConfigManagerErrorCode").ToString() + "]"
                    LogInfo(strLogInfo)
                    LogInfo("")

                    SearchImagingDevice = False
                    g_nFailNumber = g_nFailNumber + 1
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Case-insensitive substring match: an entry "ROOT\LEGACY_X" ignores the ID
    ''' "root\legacy_x\0000". Returns False at once when the list is empty.
    ''' </summary>
    Private Function IsIgnore(ByVal strPath As String) As Boolean
        IsIgnore = False
        If g_nIgnoreList = 0 Then
            Exit Function
        End If
        If g_bDebug = True Then LogDebugInfo("DEBUG : Checking if [" + strPath + "] is in Ignore List")

        Dim cultures As New System.Globalization.CultureInfo("en-US"), strIgnore As String
        For Each strIgnore In g_arrStrIgnoreDev
            If strIgnore = "" Then Exit For
            If InStr(strPath.ToLower(cultures), strIgnore.ToLower(cultures)) > 0 Then
                IsIgnore = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Reads lines after a line that is exactly [IgnoredDevices] in any case, up to the next "["
    ''' line, skipping blank lines, ";" comments and lines of 6 characters or fewer. A missing INI
    ''' returns True with an empty list; reaching 100 entries returns False before the debug dump.
    ''' </summary>
    Private Function GetIgnoreList() As Boolean
        GetIgnoreList = False
        Dim cultures As New System.Globalization.CultureInfo("en-US"), bFound As Boolean, i As Integer
        If File.Exists(g_strINIFile) = False Then
            GetIgnoreList = True
            Exit Function
        End If

        bFound = False
        Dim line As String
        Dim arrFile As String() = System.IO.File.ReadAllLines(g_strINIFile)
        For Each line In arrFile
            If bFound = False Then
                If line.ToLower(cultures) = "[ignoreddevices]" Then
                    bFound = True
                End If
            ElseIf line.StartsWith(";") = True Then
                'skip comment
            ElseIf line.StartsWith("[") = True Then
                Exit For    'No more keys, exit
            Else
                If line.Length <> 0 Then
                    If line.Length <= 6 Then
                        Continue For  '6 characters or less not valid
                    End If
                    ' Each add moves the "" end marker one slot forward, so the list stays
                    ' terminated even if the loop stops early.
                    g_arrStrIgnoreDev(g_nIgnoreList) = line
                    g_nIgnoreList = g_nIgnoreList + 1
                    g_arrStrIgnoreDev(g_nIgnoreList) = ""
                    If g_nIgnoreList >= 100 Then
                        'Read only 100
                        Exit Function
                    End If
                End If
            End If 'bFound = False
        Next
        If g_bDebug = True Then
            LogDebugInfo("DEBUG")
            ' Runs to g_nIgnoreList inclusive, so the last debug line is the empty end marker.
            For i = 0 To g_nIgnoreList
                LogDebugInfo(g_arrStrIgnoreDev(i))
            Next
        End If
        GetIgnoreList = True
    End Function

    ''' <summary>
    ''' Write errors are swallowed so a logging failure cannot abort the device check.
    ''' </summary>
    Private Sub LogInfo(ByVal strMessage As String)
        Try
            My.Computer.FileSystem.WriteAllText(g_strLogFile, strMessage + vbCrLf, True)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LogDebugInfo(ByVal strMessage As String)
        Try
            My.Computer.FileSystem.WriteAllText(g_strDBGLogFile, strMessage + vbCrLf, True)
        Catch ex As Exception
        End Try
    End Sub

End Class
