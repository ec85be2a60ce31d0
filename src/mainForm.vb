' Runs a fixed sequence of post-install checks through one PINChkT.ClassCheckError instance and
' shows each check's text in txtBox. It then writes a pass/fail result line and shows the names of
' failed checks in lblsummary. The Load handler writes a timestamp header and reads the mode
' flags: the /fbi switch and the flag files under C:\system.sav\Flags. The Shown handler then
' picks the INI file and sets up the log name. It handles the /dev and /islog modes, which close
' the form at once, and otherwise calls CheckEachError and saves the text box to a file. The g_b*
' mode fields decide which checks CheckEachError runs, so they must be set before it is called.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Public Class mainForm


    ''' <summary>
    ''' Set by GetLogFilename, then overwritten in mainForm_Shown with the raw LOGFILE value of the
    ''' INI file chosen there.
    ''' </summary>
    Private g_strLogFile As String
    ''' <summary>
    ''' One instance serves every check; after each Check* call its GetErrStr is read straight away
    ''' to append that check's text.
    ''' </summary>
    Private clsCErr As PINChkT.ClassCheckError = New PINChkT.ClassCheckError
    Private g_bDebug As Boolean = False
    ''' <summary>
    ''' Gets one line per failed check, plus a warning line when a warning log exists.
    ''' </summary>
    Private g_strSummary As String = ""

    ''' <summary>
    ''' The mode flags are only ever set to True, so detecting them again in mainForm_Shown after
    ''' mainForm_Load changes nothing.
    ''' </summary>
    Private g_bFBI As Boolean = False
    Private g_bMIR As Boolean = False
    Private g_bFusion As Boolean = False
    Private g_bWin7 As Boolean = False

    ''' <summary>
    ''' Evaluated when the form is built; GetLogFilename reads only this path and never the
    ''' PATH_APP_INI fallback that mainForm_Shown uses.
    ''' </summary>
    Private g_strINIFile As String = Application.StartupPath & "\" & My.Application.Info.AssemblyName & ".ini"

    ' INI
    Public Declare Auto Function WritePrivateProfileString Lib "Kernel32.dll" _
        (ByVal lpAppName As String, _
         ByVal lpKeyName As String, _
         ByVal lpString As String, _
         ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Callers pass a StringBuilder with its Capacity as nSize, so the API cuts off values longer
    ''' than 511 characters.
    ''' </summary>
    Public Declare Auto Function GetPrivateProfileString Lib "Kernel32.dll" _
        (ByVal lpAppName As String, _
         ByVal lpKeyName As String, _
         ByVal lpDefault As String, _
         ByVal lpReturnedString As System.Text.StringBuilder, _
         ByVal nSize As Integer, _
         ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Used by mainForm_Shown only when no INI file sits next to the executable.
    ''' </summary>
    Private Const PATH_APP_INI = "C:\system.sav\util\PinChkT.ini"
    ''' <summary>
    ''' Only whether these flag files exist matters; their contents are never read.
    ''' </summary>
    Private Const FILE_PATH_MIR_FLAG = "C:\system.sav\Flags\RMinImg.flg"
    Private Const FILE_PBR_FLAG = "c:\system.sav\Flags\PBR.flg"
    Private Const FILE_PBR_REFRESH_FLAG = "c:\system.sav\Flags\PBRRefresh.flg"
    Private Const FILE_PBR_RESET_FLAG = "c:\system.sav\Flags\PBRReset.flg"
    Private Const FILE_BEARMETAL_FLAG = "c:\system.sav\Flags\PBRBareMetal.flg"
    Private Const FILE_PATH_FUSION_FLAG = "c:\system.sav\Flags\Fusion.flg"
    Private Const FILE_WIN7_FLAG As String = "c:\system.sav\Flags\Win7.flg"

    ''' <summary>
    ''' Reads LOGFILE and DEBUG from g_strINIFile and makes sure the log's folder exists. An
    ''' existing log is renamed aside. LastIndexOf gives -1 for a name without a backslash; Math.Max
    ''' turns that into 0, so Substring returns "" instead of throwing. Returns False only when the
    ''' folder cannot be created.
    ''' </summary>
    Private Function GetLogFilename() As Boolean

        Dim sb As StringBuilder = New StringBuilder(512)
        GetPrivateProfileString("PreinChk", "LOGFILE", "NO_LOG", sb, sb.Capacity, g_strINIFile)
        g_strLogFile = sb.ToString

        ' DEBUG mode
        GetPrivateProfileString("PreinChk", "DEBUG", "0", sb, sb.Capacity, g_strINIFile)
        ' The INI value is compared to the number 1, so "1" and "01" both turn debug on, and a
        ' blank or non-numeric value counts as 0.
        If Val(sb.ToString) = 1 Then
            g_bDebug = True
        End If

        ' "NO_LOG" is the default returned when the key is absent. An INI value that is literally
        ' NO_LOG also falls back to the built-in path.
        If g_strLogFile = "NO_LOG" Then
            ' NOT FOUND... SO USE HERE...
            g_strLogFile = "C:\System.sav\Logs\PINChkT.log"
        End If

        ' C:\System.sav\Logs\PINChkT.log --> C:\System.sav\Logs\
        Dim dir As String = g_strLogFile.Substring(0, Math.Max(g_strLogFile.LastIndexOf("\"), 0))
        ' A log at a drive root, e.g. "C:\PINChkT.log", gives "C:". The backslash is added so the
        ' check and create act on the root "C:\" and not on the drive's current directory. A bare
        ' file name gives "", so the current drive's root "\" is checked.
        If dir.Length < 3 Then
            dir = dir & "\"
        End If
        ' In debug mode the resolved log path and folder are shown in the text box.
        If g_bDebug = True Then
            txtBox.Text = txtBox.Text & vbCrLf & "LogFile: " & g_strLogFile & vbCrLf & "Directory: " & dir & vbCrLf
        End If

        ' if the folder is not in system... create one...
        If Not System.IO.Directory.Exists(dir) Then
            ' On failure the user sees a message and the function returns early, so an existing
            ' log is not renamed.
            Try
                ' Create the directory
                System.IO.Directory.CreateDirectory(dir)

            Catch Ex As Exception
                MsgBox("Couldn't create the folder for log file....")

                Return False
            End Try

        End If

        ' if log file exists
        ' change filename
        If File.Exists(g_strLogFile) Then
            ' Appends the time and another ".log". For example, at 14:05:09 "PINChkT.log" becomes
            ' "PINChkT.log140509.log", which leaves the original name free for a new log.
            File.Move(g_strLogFile, g_strLogFile & Hour(Now).ToString("00") & Minute(Now).ToString("00") & Second(Now).ToString("00") & ".log")
        End If

        Return True
    End Function


    ''' <summary>
    ''' Writes the header block and sets the mode flags from the command line and the flag files
    ''' before the form is shown.
    ''' </summary>
    Private Sub mainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim fdate As DateTime = Now
        Dim strCui As New System.Globalization.CultureInfo("en-US")
        ' Fixed en-US keeps month names English on any locale. "HH" is the 24-hour clock.
        Dim date_time As String = "[" & fdate.ToString("MMM dd, yyyy  HH:mm:ss.fff", strCui) & "]  "

        ' Check the FBI mode - commandline
        If InStr(Command.ToLower(strCui), "/fbi") > 0 Then
            ' A case-insensitive substring match, so "/fbi" anywhere on the command line turns on
            ' FBI mode.
            g_bFBI = True
        End If

        ' RMInimg.flg
        If File.Exists(FILE_PATH_MIR_FLAG) Then
            g_bMIR = True
        End If

        If File.Exists(FILE_PATH_FUSION_FLAG) Then
            g_bFusion = True
        End If

        If File.Exists(FILE_WIN7_FLAG) Then
            g_bWin7 = True
        End If

        txtBox.Text = txtBox.Text & "==================================================" & vbCrLf
        txtBox.Text = txtBox.Text & "Created : " & date_time & vbCrLf
        txtBox.Text = txtBox.Text & "==================================================" & vbCrLf

    End Sub

    ''' <summary>
    ''' Runs each check in a fixed order and appends its text plus a separator. A failed check adds
    ''' a summary line and clears bPass. Which checks run depends on g_bFBI, g_bMIR, g_bFusion,
    ''' g_bWin7 and the PBR flag files.
    ''' </summary>
    Public Function CheckEachError() As Integer
        Dim bRet As Boolean
        Dim bPass As Boolean = True

        ' This result is not counted toward bPass; its error text and BIOS info are only
        ' displayed.
        bRet = clsCErr.CheckCommonInfo(g_bFBI)
        txtBox.Text = txtBox.Text & clsCErr.GetErrStr
        txtBox.Text = txtBox.Text & clsCErr.GetBIOSInfo
        txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf

        ' Either the Refresh or the Reset flag sets this, and both cause the same checks to be
        ' skipped. The Bare Metal flag only prints a note and skips nothing.
        Dim bIsPBRRefresh As Boolean = False
        If File.Exists(FILE_PBR_REFRESH_FLAG) Then
            txtBox.Text = txtBox.Text & vbCrLf & "This is PBR Refresh." & vbCrLf & "Some checking will be skipped..." & vbCrLf & "--------------------------------------------------" & vbCrLf & vbCrLf
            bIsPBRRefresh = True
        End If
        If File.Exists(FILE_PBR_RESET_FLAG) Then
            txtBox.Text = txtBox.Text & vbCrLf & "This is PBR Reset image (but, not Bare Metal case)." & vbCrLf & "Some checking will be skipped..." & vbCrLf & "--------------------------------------------------" & vbCrLf & vbCrLf
            bIsPBRRefresh = True
        End If
        If File.Exists(FILE_BEARMETAL_FLAG) Then
            txtBox.Text = txtBox.Text & vbCrLf & "This is PBR Reset image (Bare Metal case)." & vbCrLf & "--------------------------------------------------" & vbCrLf & vbCrLf
        End If

        ' Exclude RegDevICE from FBI
        If g_bFBI = False Then
            bRet = clsCErr.CheckRegDevT
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            If bRet = False Then
                g_strSummary = g_strSummary & "FAILED : DEVICE MANAGER for BANGED-OUT DEVICES" & vbCrLf
                bPass = False
            End If
        End If

        ' Fusion forces this check. With only the MIR flag present it is skipped; with MIR and
        ' Fusion both present it runs.
        If (g_bMIR = False And Not bIsPBRRefresh) Or g_bFusion = True Then
            bRet = clsCErr.CheckCDCLog
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            If bRet = False Then
                g_strSummary = g_strSummary & "FAILED : CDC -Check" & vbCrLf
                bPass = False
            End If
        End If

        If g_bFusion = True Then
            bRet = clsCErr.CheckFAILURE_FLAG
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            If bRet = False Then
                g_strSummary = g_strSummary & "FAILED : Found FAILURE.flg..." & vbCrLf
                bPass = False
            End If
        End If

        ' Same gate as the CDC check, but never run in FBI mode.
        If g_bFBI = False AndAlso ((g_bMIR = False And Not bIsPBRRefresh) Or g_bFusion = True) Then
            bRet = clsCErr.CheckInstallLog
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            If bRet = False Then
                g_strSummary = g_strSummary & "FAILED : TIMEOUT in INSTALL.LOG" & vbCrLf
                bPass = False
            End If
        End If

        ' Runs in every mode and image type.
        bRet = clsCErr.CheckBSOD
        txtBox.Text = txtBox.Text & clsCErr.GetErrStr
        txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
        If bRet = False Then
            g_strSummary = g_strSummary & "FAILED : EXISTENCE OF *.DMP FILES" & vbCrLf
            bPass = False
        End If

        If g_bFBI = False AndAlso ((g_bMIR = False And Not bIsPBRRefresh) Or g_bFusion = True) Then
            bRet = clsCErr.CheckBadLine
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            If bRet = False Then
                g_strSummary = g_strSummary & "FAILED : DATA CORRPUTIONS in INSTALL.log" & vbCrLf
                bPass = False
            End If
        End If

        ' Both PININST checks run only on systems with the Win7 flag, and not in FBI mode.
        If g_bWin7 = True Then
            If g_bFBI = False Then
                bRet = clsCErr.CheckPININSTLOG
                txtBox.Text = txtBox.Text & clsCErr.GetErrStr
                txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
                If bRet = False Then
                    g_strSummary = g_strSummary & "FAILED : PININST in PININST.LOG" & vbCrLf
                    bPass = False
                End If
            End If

            If g_bFBI = False Then
                bRet = clsCErr.CheckPININSTatOOBE
                txtBox.Text = txtBox.Text & clsCErr.GetErrStr
                txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
                If bRet = False Then
                    g_strSummary = g_strSummary & "FAILED : PININST in INSTALL_OOBE.LOG" & vbCrLf
                    bPass = False
                End If
            End If
        End If

        ' Unlike the log checks, Fusion here skips the check rather than forcing it.
        If g_bFusion = False And g_bFBI = False And Not bIsPBRRefresh Then
            bRet = clsCErr.CheckBurnBoot
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            If bRet = False Then
                g_strSummary = g_strSummary & "FAILED : BURNBOOT ERROR" & vbCrLf
                bPass = False
            End If
        End If

        If Not bIsPBRRefresh Then
            ' The only check outside the first that takes the FBI flag; it runs in FBI mode too
            ' and is skipped only for PBR images.
            bRet = clsCErr.CheckQFEOffline(g_bFBI)
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            If bRet = False Then
                g_strSummary = g_strSummary & "FAILED : OFFLINE QFE INSTALLATION" & vbCrLf
                bPass = False
            End If
        End If

        If g_bFBI = False And Not bIsPBRRefresh Then
            ' Its result is not checked, so free disk space only adds text and never fails the
            ' run.
            bRet = clsCErr.CheckHDDFreeSpaceAtUnbundle()
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
        End If

        ' Exclude Hibernation check from FBI
        If g_bFBI = False Then
            bRet = clsCErr.CheckHibernation
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            If bRet = False Then
                g_strSummary = g_strSummary & "FAILED : HIBERNATION File" & vbCrLf
                bPass = False
            End If
        End If

        If Not g_bFBI And Not bIsPBRRefresh Then
            bRet = clsCErr.CheckWinSAT
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            If bRet = False Then
                g_strSummary = g_strSummary & "FAILED : WinSAT execution" & vbCrLf
                bPass = False
            End If
        End If

        If g_bFBI = False Then
            bRet = clsCErr.IsThereWarningLog
            txtBox.Text = txtBox.Text & clsCErr.GetErrStr
            txtBox.Text = txtBox.Text & "--------------------------------------------------" & vbCrLf
            ' The meaning is reversed here: True means a warning log exists. That adds a warning
            ' line to the summary but leaves bPass alone.
            If bRet = True Then
                g_strSummary = g_strSummary & "warning : WARNING.LOG file exists" & vbCrLf
            End If
        End If

        txtBox.Text = txtBox.Text & "==================================================" & vbCrLf
        txtBox.Text = txtBox.Text & vbCrLf & vbCrLf
        ' The "[PINChkT]" and "RESULT=" lines are written as an INI-style section at the end of
        ' the text.
        If bPass = True Then
            txtBox.Text = txtBox.Text & "[PINChkT]" & vbCrLf & "RESULT=PASSED"
        Else
            txtBox.Text = txtBox.Text & "[PINChkT]" & vbCrLf & "RESULT=FAILED"
        End If

        ' Show the Results...
        If g_strSummary <> "" Then
            lblsummary.ForeColor = Color.Red
            lblsummary.Text = g_strSummary
        End If

        ' Always returns 0; the outcome exists only in the text box, the label and the saved file.
        Return 0
    End Function

    ''' <summary>
    ''' Uses the INI next to the executable, or else PATH_APP_INI, for the log name and the /dev
    ''' registration. The /dev and /islog modes close the form before any checks run.
    ''' </summary>
    Private Sub mainForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim strCui As New System.Globalization.CultureInfo("en-US")

        ' Get the Command Line Options
        Dim cmd As String = Command.ToLower(strCui)

        ' Get the INI file.
        Dim strINIFile As String = Application.StartupPath & "\" & My.Application.Info.AssemblyName & ".ini"
        ' If the INI next to the executable is missing, PATH_APP_INI is used here, while
        ' GetLogFilename still reads only g_strINIFile.
        If Not File.Exists(strINIFile) Then
            strINIFile = PATH_APP_INI
        End If

        Dim sb As StringBuilder = New StringBuilder(512)

        ' GET LOG FILENAME
        GetLogFilename()
        ' This replaces the value GetLogFilename just set with the chosen INI's raw LOGFILE value,
        ' which is "NO_LOG" when the key is absent.
        GetPrivateProfileString("PreinChk", "LOGFILE", "NO_LOG", sb, sb.Capacity, strINIFile)
        g_strLogFile = sb.ToString

        ' /DEV - Register the Tools - DEVICE TOOL
        If InStr(cmd, "/dev") > 0 Then
            ' The /dev mode passes the chosen INI path to RegDevT3 and returns without running any
            ' checks.
            Dim devT As RegDevT3 = New RegDevT3
            devT.RegDevice(strINIFile)
            Me.Close()
            Exit Sub
        End If

        ' /ISLOG - check the install log
        If InStr(cmd, "/islog") > 0 Then
            IShield.CheckInstallLog()
            Me.Close()
            Exit Sub
        End If

        ' Check the FBI mode - commandline
        If InStr(Command.ToLower(strCui), "/fbi") > 0 Then
            g_bFBI = True
        End If


        ' RMInimg.flg
        If File.Exists(FILE_PATH_MIR_FLAG) Then
            g_bMIR = True
        End If

        If File.Exists(FILE_PATH_FUSION_FLAG) Then
            g_bFusion = True
        End If

        If File.Exists(FILE_WIN7_FLAG) Then
            g_bWin7 = True
        End If

        ' Checks run only when the required common files are present. The whole text box, header
        ' included, is then written to PINChkT.txt, replacing any earlier content because append
        ' is False.
        If clsCErr.CheckCommonFiles() = True Then
            CheckEachError()
            ' File Output
            My.Computer.FileSystem.WriteAllText("C:\System.sav\Logs\PINChkT.txt", txtBox.Text, False)
        Else
            txtBox.Text = txtBox.Text & "required folder(s)/file(s) are not in system..." & vbCrLf
            txtBox.Text = txtBox.Text & "couldn't check the ..." & vbCrLf
        End If

        ' /s - close the Window
        If InStr(cmd, "/s") > 0 Then
            ' A substring match, so any option that contains "/s" also closes the window once the
            ' checks are done.
            Me.Close()
        End If


    End Sub
End Class
