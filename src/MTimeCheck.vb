Imports Microsoft.Win32

Public Module MTimeCheck

    ''' <summary>
    ''' ロックタイム: the end of the licence period, which the collection kit stores as value "05"
    ''' ("yyyy/MM/dd HH:mm:ss"). "" when none is stored.
    ''' </summary>
    Function LockTime() As String
        Dim settei As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010")
        If settei Is Nothing Then Return ""
        Return settei.GetValue("05", "")
    End Function

    ''' <summary>
    ''' True only while now is within the lock time. With MsgFg a refusal is told first.
    ''' </summary>
    Public Function LicCheck(ByVal MsgFg As Boolean) As Boolean
        Dim lock As String = LockTime()
        If lock <> "" AndAlso My.Computer.Clock.LocalTime <= CDate(lock) Then
            Return True
        End If
        If MsgFg Then
            MsgBox("ライセンスの取得ができないため、組込を中止します。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
        End If
        Return False
    End Function

End Module
