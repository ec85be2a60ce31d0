' One test a job, each through the built PINChkT.exe started with mono as a user starts it.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own empty working directory, which PINChkT.exe is also started in.
    ''' </summary>
    Private ReadOnly m_dir As New WorkDir

    Public Sub Dispose() Implements IDisposable.Dispose
        m_dir.Dispose()
    End Sub

    Private Sub WriteDevices()
        ' Two instances: one with code 0, which should not be reported, and one with code 28 and a
        ' description.
        m_dir.Write("Win32_PnPEntity.txt", "ConfigManagerErrorCode=0", "PNPDeviceID=PCI\VEN_8086&DEV_0001", "",
                    "ConfigManagerErrorCode=28", "PNPDeviceID=USB\VID_0BAD&PID_0001", "Description=Broken camera")
    End Sub

    ' The files that CheckCommonFiles requires before the report is made.
    Private Sub WriteReferenceFiles()
        ' This SKU has no REV part; the report is still expected to show ABC123.
        m_dir.Write("C:\System.sav\Info.bom", "[Info]", "SKUNumber=ABC123 X1")
        m_dir.Write("C:\IXVEVO\BIN\RStone_BBV.ini", "[BIOS Strings]", "ProdNum=P123")
    End Sub

    ' Also with the INI beside the exe naming a bare LOGFILE and a blank DEBUG.
    <Fact>
    Public Sub Report()
        m_dir.Write("C:\System.sav\Util\Install.log", "setup.bto", "step timeout with 30s")
        ' The searcher reads instances of MS_SystemInformation from this file, and
        ' BaseBoardProduct is expected to appear as System ID.
        m_dir.Write("MS_SystemInformation.txt", "BaseBoardProduct=8A1B", "BIOSVersion=F.10", "BIOSReleaseDate=01/02/2026")
        WriteReferenceFiles()
        WriteDevices()
        ' This INI lies outside the WorkDir, so the Finally deletes it even when Run's assert
        ' fails; otherwise it would outlive the test.
        Dim appIni As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "\PINChkT.ini"
        File.WriteAllText(appIni, "[PreinChk]" & vbCrLf & "LOGFILE=PINChkT.log" & vbCrLf & "DEBUG=" & vbCrLf)
        Try
            ' Run waits up to 60 seconds for the exe to end.
            m_dir.Run("/s")
        Finally
            File.Delete(appIni)
        End Try
        Dim report As String = m_dir.Read("C:\System.sav\Logs\PINChkT.txt")
        Assert.Contains(" SKU Number     : ABC123", report)
        Assert.Contains(" System ID    : 8A1B", report)
        Assert.Contains("FAILED : checked DEVICE MANAGER for BANGED-OUT DEVICES", report)
        Assert.Contains("FAILED : checked TIMEOUT in INSTALL.LOG", report)
        ' One failed check is expected to make the overall result FAILED.
        Assert.EndsWith("RESULT=FAILED", report)
    End Sub

    <Fact>
    Public Sub FbiReportLeavesOutDevicesAndInstallLogTimeouts()
        ' These are the same failing inputs as in Report, but /fbi is expected to skip the device
        ' and timeout checks, so the result is PASSED.
        m_dir.Write("C:\System.sav\Util\Install.log", "setup.bto", "step timeout with 30s")
        WriteReferenceFiles()
        WriteDevices()
        m_dir.Run("/fbi /s")
        Dim report As String = m_dir.Read("C:\System.sav\Logs\PINChkT.txt")
        Assert.Contains("passed : checked for EXISTENCE OF *.DMP FILES", report)
        Assert.DoesNotContain("DEVICE MANAGER", report)
        Assert.DoesNotContain("TIMEOUT in INSTALL.LOG", report)
        Assert.EndsWith("RESULT=PASSED", report)
    End Sub

    <Fact>
    Public Sub DeviceCheck()
        WriteDevices()
        m_dir.Write(".\RegDevT.ini", "[PreinChk]", "DEBUG=")
        m_dir.Run("/dev")
        Dim log As String = m_dir.Read("c:\system.sav\Logs\RegDevT.log")
        Assert.Contains("[RegistryDevicesCheck]" & vbCrLf & "Result=FAILED", log)
        ' A banged-out device is expected to be logged as Description, PNPDeviceID and the code in
        ' brackets, in that order.
        Assert.Contains("Description  : Broken camera" & vbCrLf & "PNPDeviceID  : USB\VID_0BAD&PID_0001" & vbCrLf & "Code         : [28]", log)
        Assert.DoesNotContain("VEN_8086", log)
    End Sub

    Private Sub WriteSetup(ByVal folder As String, ByVal withIss As Boolean, ByVal ParamArray setupLog() As String)
        Directory.CreateDirectory(folder)
        ' Leaving setup.iss out is what makes the check pass over a folder.
        If withIss Then m_dir.Write(folder & "\setup.iss", "")
        m_dir.Write(folder & "\setup.log", setupLog)
    End Sub

    ' The cia.ini key may be of any length.
    <Fact>
    Public Sub InstallShieldLogCheck()
        WriteSetup("C:\SWSetup\App1", True, "[ResponseResult]", "ResultCode=0")
        ' ResultCode 0 is expected to pass and -3 to fail, which fails the whole check.
        WriteSetup("C:\SWSetup\App2", True, "[ResponseResult]", "ResultCode=-3")
        ' App2 appears again under a key that is not BTOS-numbered; it is still expected to be
        ' checked, as LogFile3.
        m_dir.Write("C:\System.sav\util\cia.ini", "[BTOSProcessed]",
                    "BTOS0001=C:\SWSetup\App1\setup.exe -s", "BTOS0002=C:\SWSetup\App2\setup.exe -s", "App2=C:\SWSetup\App2\setup.exe -s")
        m_dir.Run("/islog")
        Dim log As String = m_dir.Read("c:\system.sav\Logs\ISLogChkT.log")
        Assert.StartsWith("[IsLogCheck]" & vbCrLf & "RESULT=FAILED" & vbCrLf, log)
        Assert.Contains("LogFile1: C:\SWSetup\App1\setup.log => PASSED", log)
        Assert.Contains("LogFile2: C:\SWSetup\App2\setup.log => FAILED", log)
        Assert.Contains("LogFile3: C:\SWSetup\App2\setup.log => FAILED", log)
    End Sub

    ' A setup.log without ResultCode counts as FAILED; a folder without setup.iss is passed over.
    <Fact>
    Public Sub InstallShieldLogCheckRules()
        ' This setup.log has no ResultCode line, so it is expected to count as FAILED.
        WriteSetup("C:\SWSetup\NoCode", True, "[ResponseResult]")
        WriteSetup("C:\SWSetup\NoIss", False, "[ResponseResult]", "ResultCode=-3")
        m_dir.Write("C:\System.sav\util\cia.ini", "[BTOSProcessed]",
                    "BTOS0001=C:\SWSetup\NoIss\setup.exe -s", "BTOS0002=C:\SWSetup\NoCode\setup.exe -s")
        m_dir.Run("/islog")
        Dim log As String = m_dir.Read("c:\system.sav\Logs\ISLogChkT.log")
        Assert.Contains("RESULT=FAILED", log)
        Assert.Contains("LogFile1: C:\SWSetup\NoCode\setup.log => FAILED", log)
        Assert.DoesNotContain("NoIss", log)
    End Sub
End Class
