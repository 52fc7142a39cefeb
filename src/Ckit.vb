Imports Microsoft.Win32

Public Module Ckit

    ''' <summary>
    ''' 1 while this add-in owns the licence menu items ライセンス返却 and 残期間表示, else 0.
    ''' </summary>
    Public g_AddinMenuSW As Integer

    ''' <summary>
    ''' 残期間表示: the days left and the lock time.
    ''' </summary>
    Public Sub Lkcheck()
        Dim lock As String = MTimeCheck.LockTime()
        If lock = "" Then
            MsgBox("ライセンスを保有していません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
        ElseIf Not MTimeCheck.LicCheck(False) Then
            MsgBox("ライセンスの期限が切れています。" & vbCr & "ロックタイム：" & lock, MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
        Else
            MsgBox("残期間：" & (CDate(lock) - My.Computer.Clock.LocalTime).Days & "日" & vbCr & "ロックタイム：" & lock, MsgBoxStyle.Information, "ＣＡＤ便利ツール")
        End If
    End Sub

    ''' <summary>
    ''' ライセンス返却: deletes the lock time once the user agrees.
    ''' </summary>
    Public Sub Henkyaku()
        If MTimeCheck.LockTime() = "" Then
            MsgBox("返却するライセンスがありません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
        ElseIf MsgBox("ライセンスを返却しますか？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "ＣＡＤ便利ツール") = MsgBoxResult.Yes Then
            Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True).DeleteValue("05")
            MsgBox("ライセンスを返却しました。", MsgBoxStyle.Information, "ＣＡＤ便利ツール")
        End If
    End Sub

End Module
