Imports System.Runtime.InteropServices
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports System.Collections
Imports WPF = System.Windows
Imports Microsoft.Win32



''' <summary>
''' SolidWorks tools (macros) can be written as add-ins. Add-ins are more complex than tools
''' and exist until they are unloaded. There are separate processes for connecting and 
''' disconnecting add-ins.
''' 
''' Add-ins are registered under the following:
''' HKEY_LOCAL_MACHINE\SOFTWARE\SolidWorks\Addins 
''' or 
''' HKEY_CURRENT_USER\SOFTWARE\SolidWorks\Addins
''' 
''' Since a COM object can be registered under HKLM or HKCU, during callbacks and save/restore 
''' operations of add-ins the proper hive must be used. The 64-bit OS has a different registry
''' structure than the 32-bit OS, therefore the proper platform should be targeted. Since the 
''' registry is case-sensitive the registry entries must be created with the exact strings.
''' 
''' For a more simple add-in example refer to SolidWorks Macro Add-in.
''' 
''' </summary>
''' 
<Guid("4C5A5F06-CCCD-454f-B6BD-C386F552120E"), ComVisible(True)> <SwAddinAttribute(Description:="SWDSM description", Title:="DranoRo", LoadAtStartup:=True)> Partial Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin

    '   The System.Runtime.InteropServices.ComVisibleAttribute(true) exposes the .NET assembly 
    '   for use by the COM component registered under the registry.
    '   When this attribute is set to false, the .NET assembly will be registered under the registry 
    '   but not exposed for use by the COM component. This prevents clients such as VBA and C++ 
    '   from directly accessing the .NET assembly, but the class is available to SOLIDWORKS.

#Region " Public Properties "

    Private WithEvents iSwApp As SldWorks

    Public ReadOnly Property SwApp() As SldWorks
        Get
            Return iSwApp
        End Get
    End Property

    Private iCmdMgr As ICommandManager

    Public ReadOnly Property CmdMgr() As ICommandManager
        Get
            Return iCmdMgr
        End Get
    End Property

#End Region

#Region " SolidWorks Registration "

    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)
        ' Requires SwAddinAttribute on SwAddin, since swAttr is read without a null check.
        Dim addinKey As RegistryKey
        Dim attributes() As Object
        Dim hkcu, hklm As RegistryKey
        Dim keyName As String
        Dim swAttr As SwAddinAttribute = Nothing

        attributes = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))
        If attributes.Length > 0 Then
            swAttr = DirectCast(attributes(0), SwAddinAttribute)
        End If

        hklm = Registry.LocalMachine
        hkcu = Registry.CurrentUser

        ' The key paths must match UnregisterFunction exactly, or unregistering leaves keys
        ' behind.
        keyName = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
        addinKey = hklm.CreateSubKey(keyName)
        addinKey.SetValue(Nothing, 0)
        addinKey.SetValue("Description", swAttr.Description)
        addinKey.SetValue("Title", swAttr.Title)
        addinKey.Close()

        keyName = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"
        addinKey = hkcu.CreateSubKey(keyName)
        addinKey.SetValue(Nothing, swAttr.LoadAtStartup, RegistryValueKind.DWord)
        addinKey.Close()
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Dim hkcu As RegistryKey
        Dim hklm As RegistryKey = Registry.LocalMachine
        hkcu = Registry.CurrentUser

        Dim keyName As String = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
        ' DeleteSubKey throws when the key does not exist, so unregistering twice fails.
        hklm.DeleteSubKey(keyName)

        keyName = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"
        hkcu.DeleteSubKey(keyName)
    End Sub

#End Region

#Region " Public Methods "

    Private addinID As Integer

    Private openDocs As New Hashtable

    Private SwEventPtr As SldWorks


#Region "SWCKit"

    ''' <summary>
    ''' Menu callback named in the AddMenuItem3 call below. The menu finds it by this name through
    ''' SetAddinCallbackInfo, so keep the name and keep it Public.
    ''' </summary>
    Public Sub PririmexDSM()

        '========ロックチェック==================
        Dim LicFg As Boolean

        LicFg = MTimeCheck.LicCheck(False)

        If (LicFg) Then
            '使用時間がロックタイム以内の場合　2005.03.29調整
        Else
            '使用時間がロックタイム以降の場合　2005.03.29 
            MsgBox("ライセンスの取得ができないため実行できません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
            ' No licence means no tool run. The notice is shown and DSM.DSMSAK is never reached.
            Exit Sub
        End If
        '--------- End -------------------------

        DSM.DSMSAK()

    End Sub


    ''' <summary>
    ''' Menu callback for the remaining-period item. Its name must match the string passed to
    ''' AddMenuItem3.
    ''' </summary>
    Public Sub PririmexLkcheck()
        Ckit.Lkcheck()
    End Sub

    ''' <summary>
    ''' Menu callback for the licence-return item. Its name must match the string passed to
    ''' AddMenuItem3.
    ''' </summary>
    Public Sub PririmexLHenkyaku()
        Ckit.Henkyaku()
    End Sub

#End Region


    ' Handles the addin object initialization
    '
    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW

        iSwApp = CType(ThisSW, SldWorks)
        ' DSM works on the same application object as this class, so it must be set before any
        ' menu command can run.
        DSM.swApplication = CType(ThisSW, SldWorks)

        ' The cookie identifies this add-in to AddMenuItem3 and SetAddinCallbackInfo. It must be
        ' kept for the whole session.
        addinID = Cookie

        Dim timedata As Date


        timedata = "2010/03/01"
        '-- SWGCフォームを開くイベント追加.
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)

        '--- 2023.11.28 SW2024対応　Start ---
        Dim revision As String
        revision = iSwApp.RevisionNumber
        ' The major version is the first two characters of the revision, e.g. "32.1.0" gives 32.
        ' Only 30 to 32 pass; anything else refuses the load.
        Dim sw_ver As Double = Val(Left(revision, 2))
        If sw_ver < 30 Or sw_ver > 32 Then
            Dim settei2 As Microsoft.Win32.RegistryKey

            settei2 = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If settei2 IsNot Nothing Then
                ' If no earlier time is stored, the default is now. The elapsed time is then under
                ' 0.5 s, so the notice is shown.
                timedata = settei2.GetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))

                Dim elapsed As TimeSpan

                ' Both times are cut to whole seconds. For example, a notice at 10:00:00 and
                ' another load at 10:00:12 gives 12 s. That falls in the window, so the second
                ' refusal is silent.
                elapsed = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - timedata

                If elapsed.TotalSeconds >= 0.5 And elapsed.TotalSeconds <= 30 Then
                    settei2.Close()
                    ConnectToSW = False
                    Exit Function
                End If
            End If

            Dim msgstr As String

            msgstr = "現在、使用中のツールはSolidWorks2024対応版です。" &
                      vbCr & vbCr
            ' Version 33 gets its own wording. Every other unsupported version gets the generic
            ' one.
            If sw_ver = 33 Then
                msgstr &= "SolidWorks2025は、未対応バージョンのため、組込を中止します。"
            Else
                msgstr &= "未対応バージョンのため、組込を中止します。"
            End If

            MsgBox(msgstr, MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")

            If settei2 IsNot Nothing Then
                ' Storing the time of this notice is what lets a refusal within the next 30
                ' seconds skip the message box.
                settei2.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                settei2.Close()
            Else
                Dim settei3 As Microsoft.Win32.RegistryKey

                settei3 = Registry.CurrentUser.CreateSubKey("Software\CKIT\BTKIT0010100SWCK2010")
                settei3.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                settei3.Close()
            End If

            ConnectToSW = False
            Exit Function
        End If
        '--- 2023.11.28 SW2024対応　End ---

        ' ロックタイムチェック
        If MTimeCheck.LicCheck(True) = False Then
            Return False
        End If
        AttachEventHandlers()
        ' Add the main add-in menu into the SOLIDWORKS Tools menu
        '   Tools menu item
        iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ＤＳＭ作成@ﾕｰﾃｨﾘﾃｨ", 0, _
                            "PririmexDSM", "", "ＤＳＭ作成", "")
        '2012.11.27　ライセンス返却対応に伴い追加 　Start
        Dim settei As Microsoft.Win32.RegistryKey
        Dim ret As String
        Dim kit_path As String
        'レジストリが既に作成されている(2.2.7系統)場合：SWDIS用EXLACT.EXEのパスを取得
        settei = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
        ret = settei.GetValue("10", "")
        ' Value "10" holds the menu name and this DLL's path. It is rewritten only when the
        ' install folder has changed.
        If ret <> "DSM作成," & My.Application.Info.DirectoryPath & "\DranoRo.dll" Then
            settei.SetValue("10", "DSM作成," & My.Application.Info.DirectoryPath & "\DranoRo.dll")
        End If
        ' 1 means this add-in owns the two licence menu items and must remove them on disconnect.
        g_AddinMenuSW = 1
        Dim subMenuCount As Integer
        subMenuCount = iSwApp.Frame().GetSubMenuCount(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")
        ' If the licence-return item already exists in the submenu, something else added it.
        ' Adding it again would duplicate it.
        If subMenuCount > 0 Then
            Dim sbnm As Object
            sbnm = iSwApp.Frame().GetSubMenus(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")
            For ii As Integer = 0 To subMenuCount - 1
                If sbnm(ii) = "ライセンス返却" Then
                    g_AddinMenuSW = 0
                    Exit For
                End If
            Next
        End If
        If g_AddinMenuSW = 1 Then
            kit_path = settei.GetValue("06", "")
            ' The items are added only when value "06" is empty or PririmexSWCKit.dll is missing
            ' there. Otherwise the kit provides them.
            If kit_path = "" Then
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, _
                                                  "PririmexLHenkyaku", "", "コレクションキットツール", "")
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, _
                                                  "PririmexLkcheck", "", "コレクションキットツール", "")
            ElseIf Dir(kit_path + "\PririmexSWCKit.dll") = "" Then
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, _
                                                  "PririmexLHenkyaku", "", "コレクションキットツール", "")
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, _
                                                  "PririmexLkcheck", "", "コレクションキットツール", "")
            Else
                g_AddinMenuSW = 0
            End If
        End If
        settei.Close()
        '2012.11.27　ライセンス返却対応に伴い追加 　End

        Return True

    End Function

    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW

        ' The DSM item is always added when the licence check passes, so it is removed
        ' unconditionally.
        iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "ＤＳＭ作成@ﾕｰﾃｨﾘﾃｨ", "")

        '2012.11.26　ライセンス返却対応に伴い追加 　Start
        Dim kit_path As String
        If g_AddinMenuSW = 1 Then
            Dim settei As Microsoft.Win32.RegistryKey
            settei = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            kit_path = settei.GetValue("06", "")
            settei.Close()
            '2016.11.16　AddInのキット本体の有無の条件を追加 　Start
            If kit_path <> "" Then
                ' If the kit DLL appeared since connect, the items are left for it and ownership
                ' is dropped.
                If Dir(kit_path + "\PririmexSWCKit.dll") <> "" Then
                    g_AddinMenuSW = 0
                    Return True
                End If
            End If
            '2016.11.16　AddInのキット本体の有無の条件を追加 　End
            iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", "")
            iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", "")
        End If
        '2012.11.26　ライセンス返却対応に伴い追加 　End
        Return True

    End Function

    Sub AttachSWEvents()
        AddHandler iSwApp.ActiveDocChangeNotify, AddressOf SldWorks_ActiveDocChangeNotify
        AddHandler iSwApp.DocumentLoadNotify2, AddressOf SldWorks_DocumentLoadNotify
        AddHandler iSwApp.FileNewNotify2, AddressOf SldWorks_FileNewNotify2
    End Sub

    Public Sub AttachEventHandlers()
        AttachSWEvents()

        ' Listen for events on all currently open docs
        Dim modDoc As ModelDoc2 = iSwApp.GetFirstDocument()
        ' Documents already in openDocs are skipped so that none gets a second handler.
        While Not modDoc Is Nothing
            If Not openDocs.Contains(modDoc) Then
                AttachModelDocEventHandler(modDoc)
            End If
            modDoc = modDoc.GetNext()
        End While
    End Sub

    Public Function AttachModelDocEventHandler(ByVal modDoc As ModelDoc2) As Boolean
        AttachModelDocEventHandler = False
    End Function

    Public Sub DetachModelEventHandler(ByVal modDoc As ModelDoc2)

    End Sub

#Region " Event Method Examples "

    'Example showing how to handle Sldworks Events
    Function SldWorks_ActiveDocChangeNotify() As Integer


        SldWorks_ActiveDocChangeNotify = 0
    End Function

    'Example showing how to handle Sldworks Events
    Function SldWorks_DocumentLoadNotify(ByVal docTitle As String, ByVal docPath As String) As Integer

        Dim modDoc As ModelDoc2 = iSwApp.GetFirstDocument()
        While Not modDoc Is Nothing
            ' Only the document whose title matches the loaded one is considered.
            If modDoc.GetTitle = docTitle Then
                If Not openDocs.Contains(modDoc) Then
                    AttachModelDocEventHandler(modDoc)
                End If
            End If
            modDoc = modDoc.GetNext()
        End While
        SldWorks_DocumentLoadNotify = 0
    End Function

    Function SldWorks_FileNewNotify2(ByVal newDoc As Object, ByVal doctype As Integer, ByVal templateName As String) As Integer
        SldWorks_FileNewNotify2 = 0
    End Function

    Public Sub CreateCube()
        Dim swModel As ModelDoc2
        Dim swFeatMgr As FeatureManager
        Dim strTemplateName As String

        strTemplateName = iSwApp.GetUserPreferenceStringValue(swUserPreferenceStringValue_e.swDefaultTemplatePart)
        swModel = iSwApp.NewDocument(strTemplateName, 9, 0, 0)

        swModel.InsertSketch2(True)

        ' API lengths are in metres. This is a 0.1 m square from the origin, extruded 0.1 m below,
        ' which gives a 100 mm cube.
        swModel.SketchRectangle(0, 0, 0, 0.1, 0.1, 0.1, False)

        swFeatMgr = swModel.FeatureManager

        swFeatMgr.FeatureExtrusion(True, False, False, 0, 0, 0.1, 0, False, False, False, False, 0, 0, False, False, False, False, True, False, False)

    End Sub

#End Region

#End Region


End Class
