''' <summary>
''' A hidden form runs one unattended scan and then closes itself. A short timer lets loading finish
''' before the tick handler starts the work. The handler reads the target folder from the command
''' line, opens the scanner control and scans to a time-stamped file name in that folder. It then
''' closes the scanner, reports the outcome in a message box and closes the form. Every failure
''' shows the scanner's error code in hex and closes the form.
''' </summary>
Public Class FormDummy

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Zero size keeps the window out of sight, and the timer defers the scan until loading is
        ' done.
        Me.Width = 0
        Me.Height = 0

        Me.Timer1.Interval = 100
        Me.Timer1.Start()
    End Sub

    Private Function GenerateDirectoryName() As String
        Dim S_RET As String, S_TMP As String
        Dim S_CMD As String

        ' Only a command line starting exactly with "/DIR:" counts. For example, /DIR:"C:\scan"
        ' becomes C:\scan once the five-character prefix is removed and quotes are trimmed from
        ' both ends. Anything else yields "", which the caller treats as missing.
        S_CMD = Command()
        If S_CMD.Length = 0 Then
            S_RET = ""
        Else
            If S_CMD.StartsWith("/DIR:") = False Then
                S_RET = ""
            Else
                S_TMP = S_CMD.Remove(0, 5)
                S_RET = S_TMP.Trim(Chr(&H22))
            End If
        End If
        Return S_RET
    End Function

    ' 関数名    : HexString
    ' 機能      : int⇒Hex 文字列に変換
    ' 返り値    : String  - "0x********" 形式の文字列
    ' 機能説明  : 10進の数値を 16進8ケタの文字列に変換
    Private Function HexString(ByRef ErrorCode As Integer) As String
        Dim strResult As Object

        ' Hex gives digits with no leading zeros, so 255 gives "FF", which becomes "0x000000FF".
        ' Negative codes already have eight digits and take the Else branch.
        strResult = Hex(ErrorCode)
        If Len(strResult) = 1 Then
            strResult = "0x0000000" & strResult
        ElseIf Len(strResult) = 2 Then
            strResult = "0x000000" & strResult
        ElseIf Len(strResult) = 3 Then
            strResult = "0x00000" & strResult
        ElseIf Len(strResult) = 4 Then
            strResult = "0x0000" & strResult
        ElseIf Len(strResult) = 5 Then
            strResult = "0x000" & strResult
        ElseIf Len(strResult) = 6 Then
            strResult = "0x00" & strResult
        ElseIf Len(strResult) = 7 Then
            strResult = "0x0" & strResult
        Else
            strResult = "0x" & strResult
        End If

        HexString = strResult
    End Function

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim Ret As Integer, ErrorCode As Integer, S_TMP As String, S_DST As String
        ' Stopping first makes the tick run only once.
        Timer1.Stop()
        ' Mono ignores Close on a disabled form, and the designer disables this one.
        Enabled = True

        S_TMP = Format(Now, "yyyy_MM_dd_HH_mm_ss-#####")
        S_DST = GenerateDirectoryName()
        If S_DST.Length = 0 Then
            MsgBox("必要なパラメタ""/DIR:""が指定されていません。", CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle), "fi-5000N Sample Program")
            Close()
            Exit Sub
        End If

        Ret = AxFiScn1.OpenScanner(Handle.ToInt32)
        If Ret <> 0 Then
            ErrorCode = AxFiScn1.ErrorCode
            MsgBox("スキャナのオープンでエラーが発生しました。" & vbCr & vbTab & "エラーコード：" & HexString(ErrorCode), CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle), "fi-5000N Sample Program")
            Close()
            Exit Sub
        End If

        AxFiScn1.ShowSourceUI = False
        AxFiScn1.FileName = S_DST & "\" & S_TMP

        Ret = AxFiScn1.StartScan(Handle.ToInt32)
        ' The code is read before CloseScanner so the reported value comes from the scan. The
        ' scanner is closed whether or not the scan succeeded.
        ErrorCode = AxFiScn1.ErrorCode
        AxFiScn1.CloseScanner(Handle.ToInt32)

        If Ret <> 0 Then
            MsgBox("読み取りでエラーが発生しました。" & vbCr & vbTab & "エラーコード：" & HexString(ErrorCode), CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle), "fi-5000N Sample Program")
        Else
            MsgBox("読み取りが完了しました。" & vbCr & vbCr & "格納先：" & S_DST, CType(MsgBoxStyle.Information + MsgBoxStyle.OkOnly, MsgBoxStyle), "fi-5000N Sample Program")
        End If

        Close()
    End Sub
End Class
