Imports Microsoft.Win32

' The public checks of ClassCheckError that the window does not call, then the rules that the
' report's checks rest on, each run in a fresh working directory in this process.
Public Class CheckTests
    Implements IDisposable

    ''' <summary>
    ''' Declared before m_check, so the working directory has already been switched when
    ''' ClassCheckError is built; xunit makes a new instance for each test, so every test starts in
    ''' an empty directory.
    ''' </summary>
    Private ReadOnly m_dir As New WorkDir
    Private ReadOnly m_check As New ClassCheckError

    Public Sub Dispose() Implements IDisposable.Dispose
        m_dir.Dispose()
    End Sub

    <Fact>
    Public Sub CheckISLog()
        ' With no FBI log at all the check is expected to pass, and the missing file is only noted
        ' in the text.
        Assert.True(m_check.CheckISLog())
        Assert.Contains("(No C:\system.sav\Logs\IsLogChk_FBI.log file)", m_check.GetErrStr)

        ' A RESULT=Passed FBI log passes. With True, a FAILED result in C:\system.sav\IsLogChk.log
        ' is expected to give False, and GetErrStr is expected to hold only the one FAILED line.
        m_dir.Write("C:\system.sav\Logs\IsLogChk_FBI.log", "[IsLogCheck]", "RESULT=Passed")
        Assert.True(m_check.CheckISLog())
        m_dir.Write("C:\system.sav\IsLogChk.log", "[IsLogCheck]", "RESULT=FAILED")
        Assert.False(m_check.CheckISLog(True))
        Assert.Equal("FAILED : checked INSTALLSHIELD APPs FOR ERROR" & vbCrLf, m_check.GetErrStr)
    End Sub

    <Fact>
    Public Sub CheckProcessCompete()
        ' Only the second capture flag is present. Three phases are expected to be reported as
        ' missing, but not the 2nd Capture one.
        m_dir.Write("C:\system.sav\Flags\_5_2NDCP.flg", "")
        Assert.False(m_check.CheckProcessCompete())
        Assert.Contains("Logout might not complete", m_check.GetErrStr)
        Assert.Contains("Process hasn't entered BBV2 Phase", m_check.GetErrStr)
        Assert.Contains("Process skipped BBV(1)", m_check.GetErrStr)
        Assert.DoesNotContain("hasn't entered 2nd Capture", m_check.GetErrStr)

        ' Once the four remaining flags are written, the check is expected to pass.
        m_dir.Write("C:\system.sav\Flags\RImage.flg", "")
        m_dir.Write("C:\system.sav\Flags\2ndSPEC.don", "")
        m_dir.Write("C:\system.sav\Flags\_2_BBV_1.flg", "")
        m_dir.Write("C:\system.sav\Flags\_3_BBV_2.flg", "")
        Assert.True(m_check.CheckProcessCompete())
    End Sub

    <Fact>
    Public Sub CheckScreenSave()
        ' CreateSubKey opens the key or makes it. The Finally removes the value even when an
        ' assert throws, so no later test sees it.
        Dim desktop As RegistryKey = Registry.CurrentUser.CreateSubKey("Control Panel\Desktop")
        Try
            desktop.SetValue("ScreenSaveActive", "1")
            Assert.True(m_check.CheckScreenSave())
            Assert.Equal("passed : checked SCREEN SAVE" & vbCrLf, m_check.GetErrStr)
            ' With the value gone, the method still returns True but reports FAILED. Its return
            ' value is not the verdict here; the text is.
            desktop.DeleteValue("ScreenSaveActive")
            Assert.True(m_check.CheckScreenSave())
            Assert.Equal("FAILED : checked SCREEN SAVE" & vbCrLf, m_check.GetErrStr)
        Finally
            desktop.DeleteValue("ScreenSaveActive", False)
        End Try
    End Sub

    <Fact>
    Public Sub CheckVistaActivation()
        ' The blank line parts two instances, with status 0 and status 1. One product with status
        ' 1 among them is expected to be enough to pass.
        m_dir.Write("SoftwareLicensingProduct.txt", "LicenseStatus=0", "", "LicenseStatus=1")
        Assert.True(m_check.CheckVistaActivation())
        Assert.Equal("passed : checked WINDOWS ACTIVATION" & vbCrLf, m_check.GetErrStr)

        ' A product without LicenseStatus: the status can't be checked.
        m_dir.Write("SoftwareLicensingProduct.txt", "Name=Windows")
        ' A block that does not name LicenseStatus reads as Nothing through ManagementObject.Item.
        Assert.False(m_check.CheckVistaActivation())
        Assert.Contains("COULDN'T CHECK THE STATUS", m_check.GetErrStr)
    End Sub

    <Fact>
    Public Sub CheckInstallLogReportsEachTimeoutUnderItsBtoBlock()
        ' With no Install.log, the result is False and the text starts with a warning.
        Assert.False(m_check.CheckInstallLog())
        Assert.StartsWith("WARNING:", m_check.GetErrStr)

        ' Block names ending in .BTO and .bto are both expected to head their timeouts. The third
        ' timeout line sits under Second.bto too, yet it is expected to be left out.
        m_dir.Write("C:\System.sav\Util\Install.log", "First.BTO", "job Timeout With 10", "Second.bto", "job timeout wait 5", "third timeout now")
        Assert.False(m_check.CheckInstallLog())
        Assert.Contains("  [First.BTO]" & vbCrLf & "  job Timeout With 10", m_check.GetErrStr)
        Assert.Contains("  [Second.bto]" & vbCrLf & "  job timeout wait 5", m_check.GetErrStr)
        Assert.DoesNotContain("third", m_check.GetErrStr)

        ' On a MIR image the log is checked only under the Fusion flag.
        m_dir.Write("C:\system.sav\Flags\RMinImg.flg", "")
        Assert.True(m_check.CheckInstallLog())
        m_dir.Write("C:\system.sav\Flags\Fusion.flg", "")
        Assert.False(m_check.CheckInstallLog())
    End Sub

    <Fact>
    Public Sub CheckBadLineReportsTheLineBeforeAnInterruption()
        ' Only step one, the line above an indented line, is expected in the report. The leading
        ' indented line has nothing above it, and the restart and total-time lines are expected
        ' not to count even though indented lines follow them. The ** line after step two is
        ' expected not to mark it.
        m_dir.Write("C:\System.sav\Util\Install.log", " first indented line", "step one", " resumed",
                    "using cpq_pe_restart from X", " resumed", "Total time since first start 5", " resumed", "step two", " ** note")
        Assert.False(m_check.CheckBadLine())
        Dim result As String = m_check.GetErrStr
        Assert.Contains("   => step one", result)
        Assert.DoesNotContain("first indented", result)
        Assert.DoesNotContain("cpq_pe_restart", result)
        Assert.DoesNotContain("Total time", result)
        Assert.DoesNotContain("step two", result)
    End Sub

    <Fact>
    Public Sub CheckCDCLogFailsOnlyOnExactlyFailInTheCdcSection()
        ' Only Row1 is expected to fail. A value with a leading space, the value failed, and a
        ' fail under [Other] are all expected to be passed over.
        m_dir.Write("C:\system.sav\util\cia.ini", "[CDC]", "Row1=FAIL", "Row2= fail", "Row3=failed", "[Other]", "Row4=fail")
        Assert.False(m_check.CheckCDCLog())
        Assert.Equal("FAILED : checked CDC-Check" & vbCrLf & "Row1=FAIL" & vbCrLf & vbCrLf, m_check.GetErrStr)

        m_dir.Write("C:\system.sav\util\cia.ini", "[CDC]", "Row1=pass", "[Other]", "Row4=fail")
        Assert.True(m_check.CheckCDCLog())
    End Sub

    <Fact>
    Public Sub CheckCommonInfoTakesSkuAndRevision()
        ' Values from RStone.ini are expected to be trimmed, and "ABC123 REV X1" is expected to
        ' split into the SKU ABC123 and the revision X1.
        m_dir.Write("C:\IXVEVO\BIN\RStone.ini", "[BIOS Strings]", "FullProductName = Model Z ", "ProdNum=P123", "FeatureByte=FB9")
        m_dir.Write("C:\System.sav\Info.bom", "[Info]", "SKUNumber=ABC123 REV X1", "[HEADER]", "BuildID=ABCDEFGHIJKL")
        Assert.True(m_check.CheckCommonInfo())
        Assert.StartsWith(" SKU Number     : ABC123" & vbCrLf & " Revison        : X1" & vbCrLf &
                          " Model          : Model Z" & vbCrLf & " Product Number : P123" & vbCrLf, m_check.GetErrStr)

        ' Under Fusion, FeatureByte is added, and the revision is expected to come from BuildID.
        ' For ABCDEFGHIJKL that is the 10th and 11th characters, JK.
        m_dir.Write("C:\system.sav\Flags\Fusion.flg", "")
        Assert.True(m_check.CheckCommonInfo())
        Assert.Contains(" FeatureByte    : FB9", m_check.GetErrStr)
        Assert.Contains(" Revison        : JK", m_check.GetErrStr)
    End Sub

    <Fact>
    Public Sub CheckQFEOfflineFailsOnAFailedLineInEitherLog()
        ' "KB1 = Failed", with spaces around the =, is expected not to count as failed, while
        ' "KB1=Failed" below is.
        m_dir.Write("C:\System.sav\Logs\Find4QFE.log", "KB1 = Failed", "KB2=Passed")
        Assert.True(m_check.CheckQFEOffline())
        m_dir.Write("C:\System.sav\Logs\BBFind4QFE.log", "KB3=FAILED")
        Assert.False(m_check.CheckQFEOffline())
        Assert.Contains("FAILED : checked OFFLINE QFE INSTALLATION at BB", m_check.GetErrStr)
        ' The Windows path is the file's exact name in the working directory, so File.Delete
        ' removes it there.
        File.Delete("C:\System.sav\Logs\BBFind4QFE.log")
        m_dir.Write("C:\System.sav\Logs\Find4QFE.log", "KB1=Failed")
        Assert.False(m_check.CheckQFEOffline())
    End Sub

    <Fact>
    Public Sub CheckCommonFilesNeedsInstallLogOnlyWithoutTheMirFlag()
        ' In the empty directory, all three files are expected to be reported as missing.
        Assert.False(m_check.CheckCommonFiles())
        Assert.Contains("missing : C:\System.sav\Util\Install.log", m_check.GetErrStr)
        Assert.Contains("missing : C:\System.sav\Info.bom", m_check.GetErrStr)
        Assert.Contains("missing : C:\IXVEVO\BIN\RStone_BBV.ini", m_check.GetErrStr)
        m_dir.Write("C:\System.sav\Info.bom", "")
        m_dir.Write("C:\IXVEVO\BIN\RStone_BBV.ini", "")
        ' The RMinImg flag is expected to drop the need for Install.log, which was never written.
        m_dir.Write("C:\system.sav\Flags\RMinImg.flg", "")
        Assert.True(m_check.CheckCommonFiles())
    End Sub

    <Fact>
    Public Sub DeviceIgnoreList()
        ' There are three devices with codes 28, 45 and 10. The code 45 device is expected to be
        ' left out with no ignore entry at all.
        m_dir.Write("Win32_PnPEntity.txt", "ConfigManagerErrorCode=28", "PNPDeviceID=USB\VID_0BAD&PID_0001", "",
                    "ConfigManagerErrorCode=45", "PNPDeviceID=USB\VID_0045", "",
                    "ConfigManagerErrorCode=10", "PNPDeviceID=PCI\VEN_1234&DEV_5678")
        ' The ; line is expected to be skipped. The lower-case vid_0bad&pid is expected to hide
        ' the USB device. DEV_56, and VEN_1234 under [Other], are expected not to hide the PCI
        ' device.
        m_dir.Write("RegDevT.ini", "[IgnoredDevices]", "; PCI\VEN_1234", "vid_0bad&pid", "DEV_56", "[Other]", "VEN_1234")
        Assert.False(New RegDevT3().RegDevice("RegDevT.ini"))
        ' The lower-case c: matters: paths are exact file names here, so this must be the name
        ' RegDevice writes.
        Dim log As String = m_dir.Read("c:\system.sav\Logs\RegDevT.log")
        Assert.Contains("PNPDeviceID  : PCI\VEN_1234&DEV_5678", log)
        Assert.DoesNotContain("VID_0BAD", log)
        Assert.DoesNotContain("VID_0045", log)

        m_dir.Write("RegDevT.ini", "[IgnoredDevices]", "vid_0bad&pid", "VEN_1234&")
        Assert.True(New RegDevT3().RegDevice("RegDevT.ini"))
    End Sub
End Class
