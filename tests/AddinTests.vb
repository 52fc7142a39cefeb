Imports System.Reflection
Imports System.Windows.Forms
Imports DranoRo
Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports Xunit

''' <summary>
''' Each test gets its own sw and addin, and Dispose deletes the kit key, so registry values written
''' by one test do not reach the next.
''' </summary>
Public Class AddinTests
    Implements IDisposable

    Const KitKey As String = "Software\CKIT\BTKIT0010100SWCK2010"
    Private ReadOnly sw As New SldWorks("32.1.0")
    Private ReadOnly addin As New SwAddin

    Public Sub Dispose() Implements IDisposable.Dispose
        ' False makes a missing key no error, for tests that never created it.
        Registry.CurrentUser.DeleteSubKeyTree(KitKey, False)
    End Sub

    ' Runs act, answering each message box that it shows; returns their texts.
    Private Shared Function Boxes(ByVal act As Action, Optional ByVal answer As DialogResult = DialogResult.OK) As String()
        Dim texts As New List(Of String)
        ' A WinForms timer ticks only while messages are pumped, which the modal message box loop
        ' does, so boxes get answered while act is blocked in them.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                       ' Reads each open box's text from its private msgbox_text
                                       ' field, then closes it with answer; boxes shown one after
                                       ' another are answered on later ticks, so texts keep their
                                       ' order.
                                       texts.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                       box.DialogResult = answer
                                   Next
                               End Sub
        timer.Start()
        act()
        ' Stops the timer so it cannot answer boxes shown after this call.
        timer.Dispose()
        Return texts.ToArray()
    End Function

    Private Shared Function NewFolder() As String
        ' A random folder under the temp path keeps each test's files apart.
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    End Function

    Private Shared Sub ExpireLockTime()
        ' One day in the past, so LockTime is non-empty but LicCheck fails; quoting / and : keeps
        ' the culture's separators out of the stored text.
        Registry.CurrentUser.CreateSubKey(KitKey).SetValue("05", Format(Now.AddDays(-1), "yyyy'/'MM'/'dd HH':'mm':'ss"))
    End Sub

    <Fact>
    Public Sub RegistrationWritesAndRemovesTheAddinKeys()
        Dim guid As String = "{" & GetType(SwAddin).GUID.ToString() & "}"
        SwAddin.RegisterFunction(GetType(SwAddin))
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & guid)
        Assert.Equal({0, "SWDSM description", "DranoRo"}, {key.GetValue(""), key.GetValue("Description"), key.GetValue("Title")})
        Assert.Equal(1, Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & guid).GetValue(""))
        SwAddin.UnregisterFunction(GetType(SwAddin))
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & guid))
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & guid))
    End Sub

    <Fact>
    Public Sub UnsupportedRevisionIsRefusedWithANoticeAtMostEvery30Seconds()
        Dim loaded As Boolean = True
        ' Revision 33 is refused with a notice naming SolidWorks2025, and the time of that notice
        ' is written as value 99.
        Assert.Contains("SolidWorks2025は、未対応バージョンのため", Boxes(Sub() loaded = addin.ConnectToSW(New SldWorks("33.0.0"), 1)).Single())
        Assert.False(loaded)
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(KitKey, True)
        Assert.InRange(CDate(key.GetValue("99")), Now.AddSeconds(-5), Now)
        ' Deleting 99 lets the next refusal show its notice again.
        key.DeleteValue("99")
        Assert.Equal({"現在、使用中のツールはSolidWorks2024対応版です。" & vbCr & vbCr & "未対応バージョンのため、組込を中止します。"},
                     Boxes(Sub() loaded = addin.ConnectToSW(New SldWorks("29.0.0"), 1)))
        Assert.False(loaded)
        ' A notice 12 seconds old suppresses the next one, so this refusal shows no box.
        Registry.CurrentUser.OpenSubKey(KitKey, True).SetValue("99", Format(Now.AddSeconds(-12), "yyyy'/'MM'/'dd HH':'mm':'ss"))
        Assert.Empty(Boxes(Sub() loaded = addin.ConnectToSW(New SldWorks("29.0.0"), 1)))
        Assert.False(loaded)
    End Sub

    <Fact>
    Public Sub LoadWithoutLockTimeIsRefusedAfterTheLicenceNotice()
        Dim loaded As Boolean = True
        ' No kit key means an empty lock time, so loading stops at the licence notice and no menu
        ' item is added.
        Assert.Equal({"ライセンスの取得ができないため、組込を中止します。"}, Boxes(Sub() loaded = addin.ConnectToSW(sw, 1)))
        Assert.False(loaded)
        Assert.Empty(sw.MenuItems)
    End Sub

    <Fact>
    Public Sub DisconnectRemovesTheLicenceItemsUnlessTheKitIsInstalled()
        ' The connect only prepares the add-in; the menu items are added by hand below.
        Boxes(Sub() addin.ConnectToSW(sw, 1))
        Dim kitDir As String = NewFolder()
        ' Value 06 names the folder in which the presence of PririmexSWCKit.dll decides whether
        ' the licence items survive a disconnect.
        Registry.CurrentUser.CreateSubKey(KitKey).SetValue("06", kitDir)
        ' First pass without the DLL, second with it.
        For Each kitFound As Boolean In {False, True}
            If kitFound Then IO.File.WriteAllText(IO.Path.Combine(kitDir, "PririmexSWCKit.dll"), "")
            For Each item As String In {"ＤＳＭ作成@ﾕｰﾃｨﾘﾃｨ", "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ"}
                sw.AddMenuItem3(0, 1, item, -1, "", "", "", "")
            Next
            Ckit.g_AddinMenuSW = 1
            addin.DisconnectFromSW()
            Assert.DoesNotContain("ＤＳＭ作成@ﾕｰﾃｨﾘﾃｨ", sw.MenuItems.Keys)
            ' With the DLL, exactly the two licence items remain; without it, all three are
            ' removed.
            Assert.Equal(If(kitFound, 2, 0), sw.MenuItems.Count)
        Next
        Assert.Equal(0, Ckit.g_AddinMenuSW)
        IO.Directory.Delete(kitDir, True)
    End Sub

    <Fact>
    Public Sub CreateCubeExtrudesA01mSquareBy01m()
        Boxes(Sub() addin.ConnectToSW(sw, 1))
        addin.CreateCube()
        ' Single also asserts that exactly one extrusion was made.
        Dim cube = CType(sw.ActiveDoc, ModelDoc2).FeatureManager.Extrusions.Single()
        ' The rectangle's corners are the origin and 0.1 on each axis.
        Assert.Equal({0, 0, 0, 0.1, 0.1, 0.1}, cube.Item1.Single())
        Assert.Equal(0.1, cube.Item2)
    End Sub

    <Fact>
    Public Sub DsmCommandWithExpiredLockTimeStopsAtTheLicenceNotice()
        ExpireLockTime()
        ' A command refused for the licence shows a different text from the one shown on load.
        Assert.Equal({"ライセンスの取得ができないため実行できません。"}, Boxes(AddressOf addin.PririmexDSM))
    End Sub

    <Fact>
    Public Sub RemainingPeriodTellsWhenNoneIsHeldOrItHasExpired()
        Assert.Equal({"ライセンスを保有していません。"}, Boxes(AddressOf addin.PririmexLkcheck))
        ExpireLockTime()
        Assert.StartsWith("ライセンスの期限が切れています。", Boxes(AddressOf addin.PririmexLkcheck).Single())
    End Sub

    <Fact>
    Public Sub LicenceReturnDeletesTheLockTimeOnlyOnYes()
        Assert.Equal({"返却するライセンスがありません。"}, Boxes(AddressOf addin.PririmexLHenkyaku))
        ExpireLockTime()
        ' Answering No must leave value 05 in place.
        Assert.Equal({"ライセンスを返却しますか？"}, Boxes(AddressOf addin.PririmexLHenkyaku, DialogResult.No))
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(KitKey).GetValue("05"))
        Assert.Equal({"ライセンスを返却しますか？", "ライセンスを返却しました。"}, Boxes(AddressOf addin.PririmexLHenkyaku, DialogResult.Yes))
        Assert.Null(Registry.CurrentUser.OpenSubKey(KitKey).GetValue("05"))
    End Sub

    <Fact>
    Public Sub DsmMarksTheMatedTopLevelComponents()
        DSM.swApplication = sw
        ' Nothing is open yet, so ActiveDoc is Nothing and only the notice is shown.
        Assert.Equal({"保存済みのアセンブリを開いてから実行してください。"}, Boxes(AddressOf DSM.DSMSAK))
        Dim dir As String = NewFolder()
        Dim asm As New AssemblyDoc With {.PathName = IO.Path.Combine(dir, "Asm.SLDASM")}
        Dim a As New Component2 With {.Name2 = "A"}, b As New Component2 With {.Name2 = "B"}, c As New Component2 With {.Name2 = "C"}
        asm.Components.AddRange({a, b, c})
        ' Creating a mate registers it with each component; D is outside the assembly, so the C–D
        ' mate marks nothing.
        Dim mates = {New Mate2(a, b), New Mate2(b, c), New Mate2(c, New Component2 With {.Name2 = "D"})}
        sw.Open(asm)
        Dim csv As String = IO.Path.Combine(dir, "Asm_DSM.csv")
        Assert.Equal({"ＤＳＭを作成しました。" & vbCr & csv}, Boxes(AddressOf DSM.DSMSAK))
        ' A–B and B–C give B a 1 in both the A and C columns, while A and C get only the B column.
        Assert.Equal({",A,B,C", "A,,1,", "B,1,,1", "C,,1,"}, IO.File.ReadAllLines(csv))
        IO.Directory.Delete(dir, True)
    End Sub
End Class
