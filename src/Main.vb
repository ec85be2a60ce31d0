''' <summary>
''' Entry point that dispatches on the lowercased command line: any argument containing "/dev" runs
''' the RegDevT3 device check against an INI named after the assembly in the startup folder;
''' otherwise mainForm is created.
''' </summary>
Public Class Main
    Public Shared Sub Main()
        Dim cultures As New System.Globalization.CultureInfo("en-US")
        Dim myMain As System.Windows.Forms.Form
        Dim strRegDevTINIFile As String = System.Windows.Forms.Application.StartupPath & "\" & My.Application.Info.AssemblyName & ".ini"
        Dim strCommand As String = Command().ToLower(cultures)

        If InStr(strCommand, "/dev") > 0 Then
            Dim mDevice As New RegDevT3()
            Call mDevice.RegDevice(strRegDevTINIFile)
        Else
            myMain = New mainForm()
            ' Containing "/s" shows the form modelessly; anything else shows it modally.
            If InStr(strCommand, "/s") > 0 Then
                Call myMain.Show()
            ElseIf InStr(strCommand, "/dev") > 0 Then
                Dim mDevice As New RegDevT3()
                Call mDevice.RegDevice(strRegDevTINIFile)
            Else
                Call myMain.ShowDialog()
            End If
            myMain = Nothing
        End If
    End Sub
End Class
