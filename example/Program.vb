Imports DranoRo
Imports SolidWorks.Interop.sldworks

''' <summary>
''' Example host: does SolidWorks' part in loading DranoRo, on the stand-in in stubs/.
''' Example REVISION [MENU_ITEM], e.g. Example 32.1.0 "ＤＳＭ作成@ﾕｰﾃｨﾘﾃｨ"
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        SwAddin.RegisterFunction(GetType(SwAddin))
        Dim sw As New SldWorks(args(0))
        Dim addin As New SwAddin
        Dim loaded As Boolean = addin.ConnectToSW(sw, 1)
        Console.WriteLine("loaded: " & loaded)
        If loaded Then
            For Each item As String In sw.MenuItems.Keys
                Console.WriteLine("menu item: " & item)
            Next
            If args.Length > 1 Then CallByName(sw.CallbackObject, sw.MenuItems(args(1)), CallType.Method)
            addin.DisconnectFromSW()
        End If
        SwAddin.UnregisterFunction(GetType(SwAddin))
    End Sub
End Module
