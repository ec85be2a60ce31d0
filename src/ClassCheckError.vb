' Runs a set of checks on a built Windows machine and turns what it finds into report lines marked
' "passed", "FAILED" or as a warning. The checks look at flag files, logs, INI files, the registry
' or WMI. Most checks follow one pattern: call InitVal to reset the three shared result fields,
' inspect, then store a verdict in g_bResult, a status in g_nReturn and report text in
' g_strString, and return a Boolean. Every check overwrites those fields, so a caller must read
' GetErrStr after each check and before starting the next. INI values come through
' GetPrivateINIString over the Win32 profile API, and log scans use the private IsFailed/IsWarning
' helpers with en-US lowercasing.
Imports System.IO
Imports System.Text
Imports System.Security.Principal
Imports System.Management


''' <summary>
''' Holds no per-check state beyond the three result fields, so one instance can run every check in
''' turn as long as the caller collects results between calls.
''' </summary>
Public Class ClassCheckError

    '=====================================================
    '== Win32 API Calls for Getting and Setting INI files
    '== See MSNDN or Platform SDK for more information.
    '=====================================================
    Public Declare Auto Function WritePrivateProfileString Lib "Kernel32.dll" ( _
        ByVal lpAppName As String, ByVal lpKeyName As String, _
        ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Auto marshals strings as Unicode on current Windows. The call writes at most nSize
    ''' characters into lpReturnedString and returns how many it copied.
    ''' </summary>
    Public Declare Auto Function GetPrivateProfileString Lib "Kernel32.dll" ( _
        ByVal lpAppName As String, ByVal lpKeyName As String, _
        ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, _
        ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    '---- Error Handling Control ----
    Private g_bResult As Boolean
    ''' <summary>
    ''' Together with g_bResult above: -1 after InitVal, 0 once a check records its results, and
    ''' 9999 when the WMI activation query throws.
    ''' </summary>
    Private g_nReturn As Integer
    ''' <summary>
    ''' Report text handed out by GetErrStr: a "passed"/"FAILED"/warning line, often followed by
    ''' tab-indented detail lines.
    ''' </summary>
    Private g_strString As String

    ''' <summary>
    ''' Path of this program's own INI next to the executable, built from the startup folder and
    ''' assembly name. For an assembly named Foo started from D:\Tools it is D:\Tools\Foo.ini.
    ''' CheckCommonInfo reads it and CheckRegDevT passes it on.
    ''' </summary>
    Private g_strAppIni As String = Application.StartupPath + "\" + My.Application.Info.AssemblyName + ".ini"
    Private g_bFusion As Boolean = False

    ''' <summary>
    ''' Fixed absolute locations of the logs, INI files and bill-of-materials files the checks read;
    ''' none of them can be changed at run time.
    ''' </summary>
    Const FILE_PATH_INSTALL_LOG As String = "C:\System.sav\Util\Install.log"
    Const FILE_PATH_USER_RSTONE As String = "C:\IXVEVO\BIN\RStone_BBV.ini"
    Const FILE_PATH_FBI_RSTONE As String = "C:\IXVEVO\BIN\RStone1st.ini"
    Const FILE_PATH_RSTONE_INI As String = "C:\IXVEVO\BIN\RStone.ini"
    Const FILE_PATH_INFO_BOM As String = "C:\System.sav\Info.bom"
    Const FILE_PATH_FBI_INFO_BOM As String = "C:\Info.bom"
    Const FILE_PATH_QFE_OFFLINE As String = "C:\System.sav\Logs\Find4QFE.log"
    Const FILE_PATH_QFE_BB_OFFLINE As String = "C:\System.sav\Logs\BBFind4QFE.log"
    Const FILE_PATH_REGDEV_EXE As String = "C:\system.sav\util\regdev.exe"
    Const FILE_PATH_REGDEV_INI As String = "C:\system.sav\util\regdev.ini"
    Const FILE_PATH_CIA_INI As String = "C:\system.sav\util\cia.ini"

    Const DIR_PATH_QFE_OFFLINE As String = "C:\System.sav\Logs\QFEOff"
    Const DIR_PATH_WARNING_LOG As String = "C:\System.sav\Logs\WARNING.log"

    Const FILE_PATH_WARNING_LOG As String = "C:\system.sav\logs\Warning.log"

    ''' <summary>
    ''' Stage flag files; CheckProcessCompete treats the existence of each one as proof that the
    ''' matching stage was reached.
    ''' </summary>
    Const FILE_PATH_FBI_STAGE As String = "C:\system.sav\Flags\_0_FBI_S.flg"
    Const FILE_PATH_FUPDATE_STAGE As String = "C:\system.sav\Flags\_1_FUP_S.flg"
    Const FILE_PATH_BBV_STAGE As String = "C:\system.sav\Flags\_2_BBV_1.flg"
    Const FILE_PATH_BBV2_STAGE As String = "C:\system.sav\Flags\_3_BBV_2.flg"
    Const FILE_PATH_2NDCAP_STAGE As String = "C:\system.sav\Flags\_5_2NDCP.flg"
    Const FILE_PATH_2NDCAP_DONE_STAGE As String = "C:\system.sav\Flags\_9_2NDCP.flg"
    Const FILE_PATH_2ndSpc_DONE_STAGE As String = "C:\system.sav\Flags\2ndSPEC.don"
    Const FILE_PATH_LOGOUT_STAGE As String = "C:\system.sav\Flags\_A_LOGOUT.flg"

    ''' <summary>
    ''' Marker flags that change which checks apply. FILE_PATH_MIR_FLAG lets the install-log checks
    ''' pass without reading the log. FILE_PATH_RECOVERY_FLAG and FILE_BEARMETAL_FLAG relax parts of
    ''' CheckProcessCompete, and FILE_PATH_WINSAT_FAIL_FLAG fails CheckWinSAT.
    ''' </summary>
    Const FILE_PATH_MIR_FLAG As String = "C:\system.sav\Flags\RMinImg.flg"
    Const FILE_PATH_RECOVERY_FLAG As String = "C:\system.sav\Flags\RImage.flg"
    Const FILE_PATH_WINSAT_FAIL_FLAG As String = "C:\system.sav\Flags\WinSAT_Fail.flg"
    Const FILE_PBR_REFRESH_FLAG As String = "c:\system.sav\Flags\PBRRefresh.flg"
    Const FILE_PBR_RESET_FLAG As String = "c:\system.sav\Flags\PBRReset.flg"
    Const FILE_BEARMETAL_FLAG As String = "c:\system.sav\Flags\PBRBareMetal.flg"

    ''' <summary>
    ''' When present, this flag switches CheckCommonInfo to the BuildID/FeatureByte layout. It also
    ''' makes CheckInstallLog and CheckBadLine read Install.log even when FILE_PATH_MIR_FLAG exists.
    ''' </summary>
    Const FILE_PATH_FUSION_FLAG As String = "C:\system.sav\Flags\Fusion.flg"

    ''' <summary>
    ''' Hive selectors for cRegRead; any other value makes it return an empty string.
    ''' </summary>
    Const REG_HKLM_ID As Integer = 1
    Const REG_HKU_ID As Integer = 2
    Const REG_HKCU_ID As Integer = 3
    Const REG_HKCR_ID As Integer = 4

    ''' <summary>
    ''' Every case-insensitive match lowercases with these en-US rules, so results do not depend on
    ''' the culture of the machine running the checks.
    ''' </summary>
    Dim mCi As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")

    '-- Access functions
    Public Function GetErrStr()
        ' Returns the report text left by the latest check. It is declared without As, so it
        ' returns an Object holding a String.
        Return g_strString
    End Function

    Public Function CheckBSOD() As Boolean
        Dim bPassed As Boolean = True
        ' SystemRoot must be set, or ToString throws. With SystemRoot C:\Windows the files tested
        ' are C:\Windows\MEMORY.DMP and the folder C:\Windows\Minidump.
        Dim strOSDir As String = Environment.GetEnvironmentVariable("SystemRoot").ToString
        Dim strResultDetail As String = ""
        Dim strResultSummary As String = ""
        Dim CheckName As String = "checked for EXISTENCE OF *.DMP FILES"

        InitVal()

        ' Only existence is tested: any MEMORY.DMP, or a Minidump folder even when empty, fails
        ' the check, and both findings are listed when both exist.
        If File.Exists(strOSDir & "\MEMORY.DMP") Then
            strResultDetail += vbTab & "There is Memory.dmp" & vbNewLine
            bPassed = False
        End If
        If Directory.Exists(strOSDir & "\Minidump") Then
            strResultDetail += vbTab & "There is Minidump folder..." & vbNewLine
            bPassed = False
        End If
        If bPassed Then
            strResultSummary = strResultSummary & "passed : " & CheckName & vbNewLine
        Else
            strResultSummary = strResultSummary & "FAILED : " & CheckName & vbNewLine
        End If
        ' g_bResult is True here whatever the outcome; the verdict travels only in the return
        ' value and the report text.
        g_bResult = True
        g_nReturn = 0
        ' The summary line comes first, followed by the tab-indented reasons, e.g. "FAILED :
        ' checked for EXISTENCE OF *.DMP FILES" then "There is Memory.dmp".
        g_strString = strResultSummary & strResultDetail
        Return bPassed
    End Function

    Public Function CheckInstallLog() As Boolean
        Dim bResult As Boolean = False
        Dim arrLineOfInstallLog() As String
        Dim strLine, strResultDetail, strTempBTSName As String
        Dim bPassedAllBTS As Boolean
        Dim CheckName As String = "checked TIMEOUT in INSTALL.LOG"

        ' There are three routes. Without the MIR flag, the log must exist or the check ends as a
        ' warning returning False. With the MIR flag but no Fusion flag, it passes without
        ' reading. With both flags it falls through and reads the log.
        If Not File.Exists(FILE_PATH_MIR_FLAG) Then
            If Not File.Exists(FILE_PATH_INSTALL_LOG) Then
                g_strString = "WARNING:" & CheckName & vbNewLine & vbTab & "Couldn't find the .log file..." & vbNewLine
                GoTo CheckInstallLogExit
            End If
        Else
            If Not File.Exists(FILE_PATH_FUSION_FLAG) Then
                g_strString = CheckName & "PASSED(No need to check on MIR image)" & vbNewLine
                bResult = True
                g_nReturn = 0
                g_bResult = True
                GoTo CheckInstallLogExit
            End If
        End If

CheckInstallLogInFBI:
        arrLineOfInstallLog = File.ReadAllLines(FILE_PATH_INSTALL_LOG)
        bPassedAllBTS = True

        InitVal()

        strResultDetail = ""
        strTempBTSName = ""

        ' Remembers the latest line ending in ".bto" as the current section name and reports it
        ' with any line containing "timeout with" or "timeout wait". Example: "Setup.bto" then
        ' "Timeout with 600s" adds "  [Setup.bto]", that line and a dashed separator. The name is
        ' cleared after use, so a second timeout under the same .bto line gets an empty "[]"
        ' header.
        For Each strLine In arrLineOfInstallLog
            If strLine.ToLower(mCi).EndsWith(".bto") Then
                strTempBTSName = strLine
            ElseIf strLine.ToLower(mCi).Contains("timeout with") Then
                strResultDetail += "  [" & strTempBTSName & "]" & vbNewLine
                strResultDetail += "  " & strLine & vbNewLine
                strResultDetail += "  ----------------------------------------" & vbNewLine
                strTempBTSName = ""
                bPassedAllBTS = False
            ElseIf strLine.ToLower(mCi).Contains("timeout wait") Then
                strResultDetail += "  [" & strTempBTSName & "]" & vbNewLine
                strResultDetail += "  " & strLine & vbNewLine
                strResultDetail += "  ----------------------------------------" & vbNewLine
                strTempBTSName = ""
                bPassedAllBTS = False
            End If
        Next
        ' The detail built in the loop is kept only on failure; a pass replaces it with the single
        ' summary line.
        If bPassedAllBTS Then
            strResultDetail = "passed : " & CheckName & vbNewLine
            bResult = True
        Else
            strResultDetail = "FAILED : " & CheckName & vbNewLine & strResultDetail & vbNewLine
            bResult = False
        End If

        g_bResult = bPassedAllBTS
        g_nReturn = 0
        g_strString = strResultDetail
CheckInstallLogExit:
        Return bResult
    End Function

    ''' <summary>
    ''' bFBI only matters when RStone.ini is missing; it then picks RStone1st.ini instead of
    ''' RStone_BBV.ini.
    ''' </summary>
    Public Function CheckCommonInfo(Optional ByVal bFBI As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Dim strBrandName, strSKU, strSKUString, strModelName, strReturnedString, strHWSKU, strOption As String
        Dim strRevision As String
        Dim strResult As String
        Dim strInfoBom, strRstoneIni As String
        Dim bR113 As Boolean = False

        strResult = ""
        strRstoneIni = ""
        strInfoBom = ""

        ' The Fusion flag decides both where Info.bom is read from and which report layout is
        ' built below.
        If File.Exists(FILE_PATH_FUSION_FLAG) Then
            bR113 = True
        End If

        '--- SET RSTONE INI->default->Fusion
        If File.Exists(FILE_PATH_RSTONE_INI) Then
            strRstoneIni = FILE_PATH_RSTONE_INI
        Else
            If bFBI Then
                strRstoneIni = FILE_PATH_FBI_RSTONE
            Else
                strRstoneIni = FILE_PATH_USER_RSTONE
            End If
        End If

        ' With the Fusion flag, Info.bom is always taken from C:\System.sav. Otherwise C:\Info.bom
        ' is preferred whenever it exists.
        If bR113 Then
            strInfoBom = FILE_PATH_INFO_BOM
        Else
            If File.Exists(FILE_PATH_FBI_INFO_BOM) Then
                strInfoBom = FILE_PATH_FBI_INFO_BOM
            Else
                strInfoBom = FILE_PATH_INFO_BOM
            End If
        End If

        InitVal()

        strHWSKU = ""

        ' Both reference files must exist; otherwise the method returns False with only a warning
        ' line, and no INI value is read.
        If File.Exists(strRstoneIni) And File.Exists(strInfoBom) Then
            'Display BrandName(Model Name), Feature Byte and Build ID
            If bR113 Then
                strReturnedString = GetPrivateINIString("HEADER", "BuildID", "INVALID_BuildID", strInfoBom)
                If strReturnedString = "INVALID_BuildID" Then
                    strRevision = "??"
                Else
                    ' Mid counts from 1, so the revision is characters 10 and 11 of BuildID:
                    ' "ABCDEFGHIJKL" gives "JK". A BuildID shorter than 10 characters gives an
                    ' empty revision, and the missing-key default gives "??".
                    strRevision = Mid(strReturnedString, 10, 2)
                End If
                ' In this layout strHWSKU carries the FeatureByte string shown on the report's
                ' FeatureByte line, while strReturnedString keeps the whole BuildID.
                strHWSKU = GetPrivateINIString("BIOS Strings", "FeatureByte", "INVALID_FB", strRstoneIni)
            Else
                strReturnedString = GetPrivateINIString("Info", "SKUNumber", "INVALID_SKU", strInfoBom)
                ' SKUNumber is split on spaces: the revision is the text after the last space and
                ' the SKU is the text before the first. For example, "ABC123 X1" gives SKU
                ' "ABC123" and revision "X1". A value with no space, such as the INVALID_SKU
                ' default, gives itself as both.
                strRevision = strReturnedString.Substring(strReturnedString.LastIndexOf(" ") + 1)
                strReturnedString = strReturnedString.Split(" "c)(0).Trim
            End If

            strModelName = GetPrivateINIString("BIOS Strings", "FullProductName", "INVALID_MODEL_NAME", strRstoneIni)
            strBrandName = GetPrivateINIString("BIOS Strings", "BrandName", "INVALID_BRAND_NAME", strRstoneIni)
            strSKU = GetPrivateINIString("BIOS Strings", "ProdNum", "INVALID_HW_SKU", strRstoneIni)
            strOption = GetPrivateINIString("BIOS Strings", "SKUOptionConfig", "INVALID_OPTION_CODE", strRstoneIni)
            strSKUString = GetPrivateINIString("SKU_OPTION", strOption, "INVALID_OPTION_CODE", g_strAppIni)

            If bR113 Then
                ' The Fusion layout shows model, product number, FeatureByte, Build ID and
                ' revision. The other layout starts with the SKU number and has no FeatureByte
                ' line.
                strResult = " Model          : " + strModelName + vbNewLine _
                  + " Product Number : " + strSKU + vbNewLine _
                  + " FeatureByte    : " + strHWSKU + vbNewLine _
                  + " Build ID       : " + strReturnedString + vbNewLine _
                  + " Revison        : " + strRevision + vbNewLine

            Else
                strResult = " SKU Number     : " + strReturnedString + vbNewLine _
                  + " Revison        : " + strRevision + vbNewLine _
                  + " Model          : " + strModelName + vbNewLine _
                  + " Product Number : " + strSKU + vbNewLine
            End If
        Else
            g_strString = "WARNING : Couldn't find the reference files..." & vbNewLine
            GoTo CheckCommonInfoExit
        End If

        ' The OS name from My.Computer.Info is appended after two blank lines to whichever layout
        ' was built.
        strResult = strResult + vbNewLine + vbNewLine + " OS Info  : " + My.Computer.Info.OSFullName + vbNewLine
        g_bResult = True
        g_nReturn = 0
        g_strString = strResult
        bResult = True
CheckCommonInfoExit:
        Return bResult
    End Function

    Public Function CheckVistaActivation() As Boolean
        Dim bResult As Boolean = False
        Dim bActivate As Boolean = False
        Dim strResult As String
        Dim CheckName As String = "checked WINDOWS ACTIVATION"

        strResult = "FAILED : " & CheckName

        InitVal()

        ' Enumerates every SoftwareLicensingProduct instance over WMI. A LicenseStatus of "1" on
        ' any one of them marks the system activated, and later products that are not activated do
        ' not undo that.
        Try
            Dim searcher As New ManagementObjectSearcher( _
                "root\cimv2", "Select * From SoftwareLicensingProduct")

            For Each queryObj As ManagementObject In searcher.Get()
                If queryObj("LicenseStatus").ToString = "1" Then
                    strResult = "passed : " & CheckName
                    bActivate = True
                End If
            Next

        Catch ex As Exception
            ' A WMI failure ends with g_nReturn 9999 and a False return, which sets "could not
            ' check" apart from a completed check.
            g_bResult = bActivate
            g_nReturn = 9999
            g_strString = CheckName & "COULDN'T CHECK THE STATUS" & vbNewLine
            GoTo CheckVistaActivationExit
        End Try
        g_bResult = bActivate
        g_nReturn = 0
        g_strString = strResult + vbNewLine
        ' True here only means the query completed; whether Windows is activated is held in
        ' g_bResult and the report text.
        bResult = True
CheckVistaActivationExit:
        Return bResult
    End Function

    ''' <summary>
    ''' Always returns True and leaves the shared fields untouched, so GetErrStr still shows the
    ''' text of the check run before it.
    ''' </summary>
    Public Function CheckAAA() As Boolean
        Dim bResult As Boolean = True

        '-- just waster function in 5.1 related to ZBB. Not removing it for convenience.

        Return bResult
    End Function

    Public Function CheckHibernation() As Boolean
        Dim bResult As Boolean
        Dim strResult As String = ""
        Dim CheckName As String = "checked HIBERNATION File"

        InitVal()

        ' FFS.flg is accepted in place of C:\Hiberfil.sys and is tested first, so its note appears
        ' even when the hibernation file also exists.
        If File.Exists("C:\system.sav\Flags\FFS.flg") Then
            strResult = "passed : " & CheckName & vbNewLine & "  This system supports FFS." & vbNewLine
            bResult = True
        ElseIf File.Exists("C:\Hiberfil.sys") Then
            strResult = "passed : " & CheckName & vbNewLine
            bResult = True
        Else
            strResult = "FAILED : " & CheckName & vbNewLine
            bResult = False
        End If
        g_nReturn = 0
        g_strString = strResult
        Return bResult
    End Function

    Public Function CheckBadLine() As Boolean
        Dim arrLineOfInstallLog() As String
        Dim strLine, strResultDetail As String
        Dim bPassed As Boolean = False
        Dim bPassedAllBTS As Boolean
        Dim bFirstLinePassed As Boolean
        Dim strPreviousLine, strTempBTSName As String

        strResultDetail = ""
        Dim CheckName As String = "checked DATA CORRPUTIONS in INSTALL.log"

        InitVal()

        ' Reads the log when the MIR flag is missing or the Fusion flag is present; only a MIR
        ' image without Fusion passes without reading. A missing log gives a warning and a False
        ' return.
        If File.Exists(FILE_PATH_MIR_FLAG) = False _
            Or File.Exists(FILE_PATH_FUSION_FLAG) Then  '20090724, checking general image on R113
            If File.Exists(FILE_PATH_INSTALL_LOG) Then
                GoTo CheckDataCorruptOnInstallLog
            End If
            g_strString = CheckName & "WARNING(Couldn't find .log file...)" & vbNewLine
            GoTo CheckBadLineExit
        Else
            g_strString = CheckName & "PASSED(No need to check on MIR image)" & vbNewLine
            bPassed = True
            g_nReturn = 0
            g_bResult = True
            GoTo CheckBadLineExit
        End If

CheckDataCorruptOnInstallLog:
        arrLineOfInstallLog = File.ReadAllLines(FILE_PATH_INSTALL_LOG)
        bPassedAllBTS = True
        bFirstLinePassed = True

        strTempBTSName = ""
        strPreviousLine = ""

        ' A line starting with a space but not " **" marks a break. The first such line is
        ' ignored. Each later one reports the line just before it, unless that line starts with
        ' "using cpq_pe_restart from" or "total time since first start". Example: "Copying files"
        ' followed by a later " Step 2" reports "=> Copying files".
        For Each strLine In arrLineOfInstallLog
            If strLine.StartsWith(" ") And strLine.StartsWith(" **") = False Then
                If bFirstLinePassed Then
                    bFirstLinePassed = False
                Else
                    If strPreviousLine.ToLower(mCi).StartsWith("using cpq_pe_restart from") Then
                        GoTo SkipThisString
                    End If
                    If strPreviousLine.ToLower(mCi).StartsWith("total time since first start") Then
                        GoTo SkipThisString
                    End If

                    strResultDetail += "   => " & strPreviousLine & vbNewLine
                    bPassedAllBTS = False
                End If
            End If
' Every iteration reaches this label, including skipped ones, so strPreviousLine always holds the
' line read just before the current one.
SkipThisString:
            strPreviousLine = strLine
        Next
        If bPassedAllBTS Then
            strResultDetail = "passed : " & CheckName & vbNewLine
            bPassed = True
        Else
            strResultDetail = "FAILED : " & CheckName & vbNewLine _
                            & " FBI was terminated in INSTALL.LOG at line(s):" & vbNewLine _
                            & strResultDetail & vbNewLine
            bPassed = False
        End If

        g_bResult = bPassedAllBTS
        g_nReturn = 0
        g_strString = strResultDetail
CheckBadLineExit:
        Return bPassed
    End Function

    Public Function CheckPININSTatOOBE() As Boolean
        Dim bResult As Boolean = False
        Dim strResult As String = ""
        Dim CheckName As String = "checked PININST in INSTALL_OOBE.LOG"

        InitVal()

        ' A missing OOBE log counts as a pass. An existing one fails as soon as any line contains
        ' "=failed" in any case.
        If File.Exists("C:\System.sav\Logs\Install_OOBE.log") Then
            g_bResult = Not IsFailed("C:\System.sav\Logs\Install_OOBE.log")
            If g_bResult Then
                strResult = "passed : " & CheckName & vbNewLine
                bResult = True
            Else
                strResult = "FAILED : " & CheckName & vbNewLine
            End If
        Else
            strResult = "passed : " & CheckName & vbNewLine + vbTab + vbTab + "No C:\System.sav\Logs\Install_OOBE.log file." & vbNewLine
            g_bResult = True
            bResult = True
        End If
        g_nReturn = 0
        g_strString = strResult
        Return bResult
    End Function
    Public Function CheckPININSTLOG() As Boolean
        Dim bResult As Boolean = False
        Dim strResult As String = ""
        Dim CheckName As String = "checked PININST in PININST.LOG"

        InitVal()

        ' Uses the same "=failed" test as CheckPININSTatOOBE, applied to PININST.log.
        If File.Exists("C:\System.sav\Logs\PININST.log") Then
            g_bResult = Not IsFailed("C:\System.sav\Logs\PININST.log")
            If g_bResult Then
                strResult = "passed : " & CheckName & vbNewLine
                bResult = True
            Else
                strResult = "FAILED : " & CheckName & vbNewLine
            End If
        Else
            strResult = CheckName & "FAILED" & vbNewLine + vbTab + "    Couldn't find C:\System.sav\Logs\PININST.log file...." & vbNewLine
            g_bResult = True
            bResult = True
        End If
        g_nReturn = 0
        g_strString = strResult
        Return bResult
    End Function

    ''' <summary>
    ''' The two logs are checked independently and their report lines joined, and a missing log
    ''' counts as passed. The return value is False if either log fails. g_bResult is overwritten by
    ''' the second block, so afterwards it reflects only FILE_PATH_QFE_BB_OFFLINE.
    ''' </summary>
    Public Function CheckQFEOffline(Optional ByVal bFBI As Boolean = False) As Boolean
        Dim bResult As Boolean = True
        Dim strResult As String = ""
        Dim CheckNameAtFBI As String = "checked OFFLINE QFE INSTALLATION"
        Dim CheckNameAtBB As String = "checked OFFLINE QFE INSTALLATION at BB"

        InitVal()

        If File.Exists(FILE_PATH_QFE_OFFLINE) Then
            g_bResult = Not IsFailed(FILE_PATH_QFE_OFFLINE)
            If g_bResult Then
                strResult = "passed : " & CheckNameAtFBI & vbNewLine
            Else
                strResult = "FAILED : " & CheckNameAtFBI & vbNewLine
                bResult = False
            End If
        Else
            strResult = "passed : " & CheckNameAtFBI & vbNewLine + vbTab + "There was no QFE at FBI" & vbNewLine
            g_bResult = True
        End If

        If File.Exists(FILE_PATH_QFE_BB_OFFLINE) Then
            g_bResult = Not IsFailed(FILE_PATH_QFE_BB_OFFLINE)
            If g_bResult Then
                strResult = strResult + "passed : " & CheckNameAtBB & vbNewLine
            Else
                strResult = strResult + "FAILED : " & CheckNameAtBB & vbNewLine
                bResult = False
            End If
        Else
            strResult = strResult + "passed : " & CheckNameAtBB & vbNewLine + vbTab + "There was no QFE at BurnBoot." & vbNewLine
            g_bResult = True
        End If
        g_nReturn = 0
        g_strString = strResult
        Return bResult
    End Function

    Public Function CheckHDDFreeSpaceAtUnbundle() As Boolean
        Dim strResult As String
        Dim CheckName As String = "checked HDD FREE SPACE during UNBUNDLE"

        InitVal()

        ' This check can only warn: a "=warning" line or a missing log changes the text, but the
        ' method returns True and sets g_bResult True in every case.
        If File.Exists("c:\system.sav\Logs\ChkFreeSpace.log") Then
            If IsWarning("c:\system.sav\Logs\ChkFreeSpace.log") Then
                strResult = "warning: " & CheckName & vbNewLine
            Else
                strResult = "passed : " & CheckName & vbNewLine
            End If
        Else
            strResult = "warning:" & CheckName & vbNewLine + vbTab + "Couldn't find [c:\system.sav\Logs\ChkFreeSpace.log]" + vbNewLine
        End If
        g_bResult = True
        g_nReturn = 0
        g_strString = strResult
        Return True
    End Function

    Public Function CheckScreenSave() As Boolean
        Dim strResult As String

        InitVal()

        ' Reads HKCU\Control Panel\Desktop\ScreenSaveActive as text. Only the exact string "1"
        ' passes, and a missing value reads as "" and fails. The verdict appears only in the text;
        ' the method returns True either way.
        strResult = cRegRead(REG_HKCU_ID, "Control Panel\Desktop", "ScreenSaveActive")
        If strResult = "1" Then
            strResult = "passed : checked SCREEN SAVE" & vbNewLine
        Else
            strResult = "FAILED : checked SCREEN SAVE" & vbNewLine
        End If

        g_bResult = True
        g_nReturn = 0
        g_strString = strResult
        Return True
    End Function


    ''' <summary>
    ''' Wraps GetPrivateProfileString with a 512-character buffer, so longer values come back cut
    ''' short. The Win32 call returns strDefault when the file, section or key is missing, which is
    ''' why callers compare against sentinels such as "INVALID_SKU". The result is trimmed at both
    ''' ends.
    ''' </summary>
    Public Function GetPrivateINIString(ByVal strAppName As String, ByVal strKeyName As String, ByVal strDefault As String, ByVal strFileName As String) As String
        Dim strBuf As New StringBuilder(512)

        GetPrivateProfileString(strAppName, strKeyName, strDefault, strBuf, strBuf.Capacity, strFileName)
        Return strBuf.ToString.Trim
    End Function

    '20100719 changed make new instance for pintokens
    Public Function CheckRegDevT() As Boolean
        Dim bResult As Boolean = False
        Dim PINJob As New RegDevT3    '20100719 pintokens
        Dim strResult As String
        Dim CheckName As String = "checked DEVICE MANAGER for BANGED-OUT DEVICES"

        InitVal()

        ' The verdict comes entirely from RegDevT3.RegDevice, given this program's INI path; a new
        ' RegDevT3 is created on every call.
        If PINJob.RegDevice(g_strAppIni) Then
            strResult = "passed : " & CheckName & vbNewLine
            bResult = True
        Else
            strResult = "FAILED : " & CheckName & vbNewLine + vbTab + vbTab + "Check C:\system.sav\Logs\RegDevT.log" + vbNewLine
            bResult = False
        End If
        g_bResult = True
        g_nReturn = 0
        g_strString = strResult
        Return bResult
    End Function

    'Get System ID and BIOS Ver
    Public Function GetBIOSInfo() As String
        Dim searcher As ManagementObjectSearcher
        Dim queryObj As ManagementObject
        Dim strResult As String = ""
        Dim strRootName As String = "root\wmi"
        Dim strQueryString As String = "Select * From MS_SystemInformation"

        ' Appends a System ID line and a BIOS version line for each MS_SystemInformation instance
        ' in root\wmi, and returns "" when there are none. It has no error handling and does not
        ' touch the shared result fields, so a WMI failure reaches the caller.
        searcher = New ManagementObjectSearcher(strRootName, strQueryString)
        For Each queryObj In searcher.Get()
            strResult += " System ID    : " & queryObj("BaseBoardProduct") & vbNewLine
            strResult += " BIOS Ver     : " & queryObj("BIOSVersion") & " (" & queryObj("BIOSReleaseDate") & ")" & vbNewLine
        Next

        Return strResult
    End Function

    Public Function CheckISLog(Optional ByVal bFBI As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Dim strResult As String
        Dim CheckName As String = "checked INSTALLSHIELD APPs FOR ERROR"
        Dim strIsLogChkFileName As String = "C:\system.sav\Logs\IsLogChk_FBI.log"
        Dim strReturn As String

        ' bFBI replaces the default log under Logs with IsLogChk.log directly under C:\system.sav.
        If bFBI Then
            strIsLogChkFileName = "C:\system.sav\IsLogChk.log"
        End If
        InitVal()

        If File.Exists(strIsLogChkFileName) Then
            ' The log is read as an INI: the RESULT key of section IsLogCheck must start with
            ' "passed" in any case. A missing key yields INVALID_RESULT and fails.
            strReturn = GetPrivateINIString("IsLogCheck", "RESULT", "INVALID_RESULT", strIsLogChkFileName)
            If strReturn.ToLower(mCi).StartsWith("passed") Then
                strResult = "passed : " & CheckName & vbNewLine
                bResult = True
            Else
                strResult = "FAILED : " & CheckName & vbNewLine
            End If
        Else
            ' A missing log is reported as a warning but counts as a pass.
            strResult = CheckName & "warning:" & vbNewLine + vbTab + "(No " + strIsLogChkFileName + " file)" & vbNewLine
            g_bResult = True
            bResult = True
        End If
        g_bResult = True
        g_nReturn = 0
        g_strString = strResult
        Return bResult
    End Function

    Public Function CheckCDCLog() As Boolean
        Dim bRunThis As Boolean = False
        Dim bPassedAllRows As Boolean = False
        Dim bResults As Boolean = False
        Dim strLineData() As String
        Dim intCnt2 As Integer
        Dim ThisLine, ThisRowName, ThisRowResult, strResult, strResultAll As String
        Dim CheckName As String = "checked CDC-Check"

        InitVal()

        If Not File.Exists(FILE_PATH_CIA_INI) Then
            strResult = CheckName & "FAILED" & vbNewLine + vbTab + "Couldn't find [C:\system.sav\util\cia.ini]" + vbNewLine
            g_bResult = True
            g_nReturn = 0
            g_strString = strResult
            bRunThis = True
            GoTo CheckCDCLogExit
        End If

        strLineData = System.IO.File.ReadAllLines(FILE_PATH_CIA_INI)

        bPassedAllRows = True
        bResults = False

        InitVal()

        strResult = ""
        strResultAll = ""

        ' Scans for the first line ending in "[cdc]" in any case, then reads key=value lines until
        ' the next line that starts with "[". A row fails only when everything after the first "="
        ' is exactly "fail" in any case, so " FAIL" with a leading space does not count. Lines
        ' with no "=", or starting with it, are ignored. Example: "[CDC]", "Audio=FAIL",
        ' "Video=pass", "[Next]" lists "Audio=FAIL" and fails. Without a [cdc] section nothing is
        ' checked and the result is a pass.
        For Each ThisLine In strLineData
            If bResults Then
                If ThisLine.ToLower(mCi).StartsWith("[") Then
                    Exit For
                Else
                    intCnt2 = ThisLine.IndexOf("=")
                    If intCnt2 > 0 Then
                        ThisRowName = ThisLine.Substring(0, intCnt2)
                        ThisRowResult = ThisLine.Substring(intCnt2 + 1)
                        If ThisRowResult.ToLower(mCi) = "fail" Then
                            strResultAll = strResultAll & ThisLine & vbNewLine
                            bPassedAllRows = False
                        End If
                    End If
                End If
            Else
                If ThisLine.ToLower(mCi).EndsWith("[cdc]") Then
                    bResults = True
                End If
            End If
        Next

        If bPassedAllRows Then
            strResult = "passed : " & CheckName & vbNewLine
            bRunThis = True
        Else
            strResult = "FAILED : " & CheckName & vbNewLine & strResultAll & vbNewLine
        End If

        g_bResult = True
        g_nReturn = 0
        g_strString = strResult
CheckCDCLogExit:
        Return bRunThis
    End Function

    Public Function CheckBurnBoot() As Boolean
        Dim bResult As Boolean = False
        Dim strResult As String
        Dim CheckName As String = "checked BURNBOOT ERROR"

        InitVal()

        ' The presence of BurnBootWarn.log alone fails the check; its contents are never read.
        If File.Exists("c:\system.sav\Logs\BurnBootWarn.log") Then
            strResult = "FAILED : " & CheckName & vbNewLine + vbTab + vbTab + "Check c:\system.sav\Logs\BurnBootWarn.log" + vbNewLine
            bResult = False
        Else
            strResult = "passed : " & CheckName & vbNewLine
            bResult = True
        End If
        g_bResult = True
        g_nReturn = 0
        g_strString = strResult
        Return bResult
    End Function

    ''' <summary>
    ''' Unlike the Check methods, True here means Warning.log exists, that is, there is something to
    ''' report.
    ''' </summary>
    Public Function IsThereWarningLog() As Boolean
        Dim bResult As Boolean
        Dim strResult As String
        Dim CheckName As String = "checked WARNING.LOG"
        strResult = ""

        InitVal()

        If File.Exists(FILE_PATH_WARNING_LOG) Then
            strResult = "WARN!! : " & CheckName & vbNewLine + vbTab + vbTab + "Check C:\system.sav\logs\Warning.log" + vbNewLine
            bResult = True '20090629
        Else
            strResult = "passed : " & CheckName & vbNewLine
            bResult = False '20090629
        End If
        g_bResult = True
        g_nReturn = 0
        g_strString = strResult
        Return bResult
    End Function

    Public Function CheckCommonFiles() As Boolean
        Dim bPassAll As Boolean
        Dim strResultDetail As String = ""
        Dim strResultSummary As String = ""
        Dim CheckName As String = "checked for EXISTENCE of MAJOR LOG FILES :"

        bPassAll = True
        InitVal()

        ' Install.log is required only when the MIR flag is missing, while Info.bom and
        ' RStone_BBV.ini are required in every case. Each missing file adds its own line, so all
        ' of them are listed at once.
        If File.Exists(FILE_PATH_MIR_FLAG) = False AndAlso _
           File.Exists(FILE_PATH_INSTALL_LOG) = False Then
            strResultDetail += vbTab & " missing : C:\System.sav\Util\Install.log" & vbNewLine
            bPassAll = False
        End If

        If File.Exists(FILE_PATH_INFO_BOM) = False Then
            strResultDetail += vbTab & " missing : C:\System.sav\Info.bom" & vbNewLine
            bPassAll = False
        End If

        If File.Exists(FILE_PATH_USER_RSTONE) = False Then
            strResultDetail += vbTab & " missing : C:\IXVEVO\BIN\RStone_BBV.ini" & vbNewLine
            bPassAll = False
        End If

        If bPassAll = True Then
            strResultSummary = strResultSummary & "passed " & CheckName & vbNewLine
        Else
            strResultSummary = strResultSummary & "FAILED " & CheckName & vbNewLine
        End If

        g_bResult = bPassAll
        g_nReturn = 0
        g_strString = strResultSummary & strResultDetail

        Return bPassAll
    End Function

    Public Function CheckProcessCompete() As Boolean
        Dim bPassAll As Boolean
        Dim strResultDetail As String = ""
        Dim strResultSummary As String = ""
        Dim CheckName As String = "checked for PROCESS COMPLETE"

        bPassAll = True

        InitVal()

        ' The logout stage flag is needed only when neither the recovery flag nor the bare-metal
        ' flag exists.
        If File.Exists(FILE_PATH_RECOVERY_FLAG) = False And _
           File.Exists(FILE_BEARMETAL_FLAG) = False AndAlso _
           File.Exists(FILE_PATH_LOGOUT_STAGE) = False Then
            strResultDetail += vbTab & " Logout might not complete..." & vbNewLine
            bPassAll = False
        End If

        ' Each test from here on runs regardless of the earlier ones, so the report names every
        ' missing stage flag, not just the first.
        If File.Exists(FILE_PATH_2ndSpc_DONE_STAGE) = False Then
            strResultDetail += vbTab & " 2nd Specialize might not complete..." & vbNewLine
            bPassAll = False
        End If

        ' The "done" flag for the second capture is waived when the recovery flag exists. The
        ' entry flag _5_2NDCP.flg tested next is required in every case.
        If File.Exists(FILE_PATH_2NDCAP_DONE_STAGE) = False And _
           File.Exists(FILE_PATH_RECOVERY_FLAG) = False Then
            strResultDetail += vbTab & " 2nd Capture Phase might not complete..." & vbNewLine
            bPassAll = False
        End If

        If File.Exists(FILE_PATH_2NDCAP_STAGE) = False Then
            strResultDetail += vbTab & " Process hasn't entered 2nd Capture Phase..." & vbNewLine
            bPassAll = False
        End If


        If File.Exists(FILE_PATH_BBV2_STAGE) = False Then
            strResultDetail += vbTab & " Process hasn't entered BBV2 Phase..." & vbNewLine
            bPassAll = False
        End If

        If File.Exists(FILE_PATH_BBV_STAGE) = False Then
            strResultDetail += vbTab & " Process skipped BBV(1)..." & vbNewLine
            bPassAll = False
        End If

        If bPassAll Then
            strResultSummary += "passed : " & CheckName & vbNewLine
        Else
            strResultSummary += "FAILED : " & CheckName & vbNewLine '20090219
        End If

        g_bResult = bPassAll
        g_nReturn = 0
        g_strString = strResultSummary & strResultDetail

        Return bPassAll
    End Function

    Public Function CheckWinSAT() As Boolean
        Dim bPassAll As Boolean
        Dim strResultDetail As String = ""
        Dim CheckName As String = "checked for WinSAT"

        bPassAll = False

        InitVal()

        ' Fails only when the WinSAT fail flag exists; no WinSAT log or score is read.
        If File.Exists(FILE_PATH_WINSAT_FAIL_FLAG) = False Then
            strResultDetail = "passed : " & CheckName & vbNewLine
            bPassAll = True
        Else
            strResultDetail = "FAILED : " & CheckName & vbNewLine
        End If

        g_bResult = bPassAll
        g_nReturn = 0
        g_strString = strResultDetail

        Return bPassAll
    End Function

    Private Function cRegRead(ByVal nBase As Integer, ByVal strPath As String, ByVal strKey As String) As String
        Dim strReturn As String = ""
        Dim objHive As Microsoft.Win32.RegistryKey
        Dim strTemp As String = ""

        Try
            ' Maps the REG_*_ID selector to a hive. An unknown selector jumps past the Try and
            ' returns "".
            Select Case nBase
                Case REG_HKLM_ID
                    objHive = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strPath)
                Case REG_HKCR_ID
                    objHive = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(strPath)
                Case REG_HKCU_ID
                    objHive = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strPath)
                Case REG_HKU_ID
                    objHive = Microsoft.Win32.Registry.Users.OpenSubKey(strPath)
                Case Else
                    GoTo REG_READ_EXIT
            End Select
            ' A missing subkey leaves objHive as Nothing, and a missing value makes GetValue
            ' return Nothing. Either one throws here, the empty Catch swallows the exception, and
            ' the function returns "". Values that are not strings come back through ToString.
            strTemp = objHive.GetValue(strKey).ToString
        Catch ex As Exception
        End Try

        strReturn = strTemp
REG_READ_EXIT:
        Return strReturn
    End Function

    ''' <summary>
    ''' Reads the whole file and returns True at the first line containing "=failed" in any case,
    ''' e.g. "Step3=FAILED". The file must exist, so callers test File.Exists first. IsPassed and
    ''' IsWarning below do the same with "=passed" and "=warning".
    ''' </summary>
    Private Function IsFailed(ByVal strFilePath As String) As Boolean
        Dim bRes As Boolean = False
        Dim strTemp As String
        Dim arrLines() As String

        arrLines = File.ReadAllLines(strFilePath)
        For Each strTemp In arrLines
            If strTemp.ToLower(mCi).Contains("=failed") Then
                bRes = True
                Exit For
            End If
        Next

        Return bRes
    End Function
    Private Function IsPassed(ByVal strFilePath As String) As Boolean
        Dim bRes As Boolean = False
        Dim strTemp As String
        Dim arrLines() As String

        arrLines = File.ReadAllLines(strFilePath)
        For Each strTemp In arrLines
            If strTemp.ToLower(mCi).Contains("=passed") Then
                bRes = True
                Exit For
            End If
        Next

        Return bRes
    End Function
    Private Function IsWarning(ByVal strFilePath As String) As Boolean
        Dim bRes As Boolean = False
        Dim strTemp As String
        Dim arrLines() As String

        arrLines = File.ReadAllLines(strFilePath)
        For Each strTemp In arrLines
            If strTemp.ToLower(mCi).Contains("=warning") Then
                bRes = True
                Exit For
            End If
        Next

        Return bRes
    End Function

    '---- Utility Function ----
    Public Sub InitVal()
        ' Resets the shared results to False, -1 and "". A check that returns before assigning
        ' them leaves these values for GetErrStr and the caller.
        g_bResult = False
        g_nReturn = -1
        g_strString = ""
    End Sub

    Public Function CheckFAILURE_FLAG() As Boolean
        Dim bExistFailureFlg, bExistAllFailure As Boolean
        Dim CheckName As String = "checked FAILURE.flg File..."
        Dim strResult As String = ""

        bExistAllFailure = False
        bExistFailureFlg = False
        InitVal()

        Dim bRun As Boolean = False

        ' Two independent markers: either one fails the check, and each one present adds its own
        ' "Check ..." line. The method returns True only when neither file exists.
        If File.Exists("C:\system.sav\FAILURE.flg") Then
            bExistFailureFlg = True
        End If
        If File.Exists("C:\system.sav\Logs\AllFailure.log") Then
            bExistAllFailure = True
        End If

        If bExistFailureFlg Or bExistAllFailure Then
            strResult = "FAILED : " & CheckName & vbNewLine
            If bExistFailureFlg Then
                strResult += vbNewLine + vbTab + "Check C:\system.sav\FAILURE.flg..."
            End If
            If bExistAllFailure Then
                strResult += vbNewLine + vbTab + "Check C:\system.sav\Logs\AllFailure.log..."
            End If
            strResult += vbNewLine
        Else
            strResult = "passed : " & CheckName & vbNewLine + vbNewLine
            bRun = True
        End If

        g_nReturn = 0
        g_strString = strResult

CheckFAILURE_FLAG_EXIT:
        Return bRun

    End Function

End Class
