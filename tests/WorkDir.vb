' A fresh working directory that stands for the Windows machine's drive: a Windows path is a file
' of that exact name in it. Tests in this process share its working directory, so xunit.runner.json
' turns parallel runs off, and Dispose removes the directory with every file that the test made.

Public Class WorkDir
    Implements IDisposable

    Private ReadOnly m_oldDir As String = Environment.CurrentDirectory
    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "pinchkt-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path)
        Environment.CurrentDirectory = Path
    End Sub

    Public Sub Write(ByVal fileName As String, ByVal ParamArray lines() As String)
        File.WriteAllText(fileName, String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Public Function Read(ByVal fileName As String) As String
        Return File.ReadAllText(fileName)
    End Function

    ' Starts the built PINChkT.exe with mono in this directory, as a user starts it.
    Public Sub Run(ByVal switches As String)
        Dim info As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PINChkT.exe") & """ " & switches)
        info.WorkingDirectory = Path
        info.UseShellExecute = False
        info.EnvironmentVariables("SystemRoot") = "C:\Windows"
        Using p As Process = Process.Start(info)
            Assert.True(p.WaitForExit(60000), "PINChkT.exe " & switches & " did not end")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = m_oldDir
        Directory.Delete(Path, True)
    End Sub
End Class
