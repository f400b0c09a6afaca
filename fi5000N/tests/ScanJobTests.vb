Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Xunit

' fi5000N.exe をユーザと同じく起動するテスト (xvfb-run の下で実行する)
' The built program runs under mono as a user starts it. Mono's call trace of MessageBox.Show tells
' which message was shown; xdotool presses OK on it.
Public Class ScanJobTests
    Implements IDisposable

    ' Xvfb resets, and may refuse a connection, whenever its last client leaves: the runner stays one.
    Private Shared ReadOnly Display As Screen = Screen.PrimaryScreen

    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "fi5000N-" & Guid.NewGuid().ToString("N"))

    Private Function Feeder(ParamArray pages As String()) As String
        Dim dir As String = Path.Combine(Work, "feeder")
        Directory.CreateDirectory(dir)
        For Each page As String In pages
            Using b As New Bitmap(8, 8)
                b.Save(Path.Combine(dir, page), If(page.EndsWith(".png"), ImageFormat.Png, ImageFormat.Bmp))
            End Using
        Next
        Return dir
    End Function

    ' Runs fi5000N.exe with the arguments, presses OK until it ends, returns the trace of the message.
    Private Function Run(args As String, feederDir As String) As String
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "fi5000N.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.StandardOutputEncoding = Encoding.UTF8
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("FISCN_FEEDER") = feederDir
        psi.EnvironmentVariables("MONO_ENV_OPTIONS") = "--trace=M:System.Windows.Forms.MessageBox:Show"
        Using p As Process = Process.Start(psi)
            Dim output As Task(Of String) = p.StandardOutput.ReadToEndAsync()
            Dim tries As Integer = 0
            Do Until p.WaitForExit(1000)
                tries += 1
                If tries > 60 Then p.Kill()
                ' The hidden form, also matched, takes no keys.
                Dim key As New ProcessStartInfo("xdotool", "search --name ""fi-5000N Sample Program"" key --window %@ Return")
                key.UseShellExecute = False
                key.RedirectStandardError = True
                Using x As Process = Process.Start(key)
                    x.StandardError.ReadToEnd()
                    x.WaitForExit()
                End Using
            Loop
            Assert.True(tries <= 60, "the program did not end")
            Return output.Result
        End Using
    End Function

    <Fact>
    Public Sub ScansEachPageIntoTheFolder()
        Dim dst As String = Path.Combine(Work, "scans")
        Dim shown As String = Run("/DIR:""" & dst & """", Feeder("1.bmp", "2.png"))
        Assert.Contains("読み取りが完了しました。" & vbCr & vbCr & "格納先：" & dst, shown)
        Dim names As String() = Directory.GetFiles(dst).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
        Assert.Equal(2, names.Length)
        Assert.Matches("^\d{4}(_\d\d){5}-00001\.bmp$", names(0))
        Assert.Equal(names(0).Substring(0, 20) & "00002.png", names(1))
    End Sub

    <Theory>
    <InlineData(False, "必要なパラメタ""/DIR:""が指定されていません。")>
    <InlineData(True, "読み取りでエラーが発生しました。" & vbCr & vbTab & "エラーコード：0x00000201")>
    Public Sub ShowsTheErrorAndWritesNothing(withDir As Boolean, message As String)
        Dim dst As String = Path.Combine(Work, "scans")
        Assert.Contains(message, Run(If(withDir, "/DIR:""" & dst & """", ""), Feeder()))
        Assert.False(Directory.Exists(dst))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Work) Then Directory.Delete(Work, True)
    End Sub
End Class
