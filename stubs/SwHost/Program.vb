' Stand-in for SOLIDWORKS's part, which is not here: registers or unregisters the add-in as COM
' registration does, or starts the SldWorks stand-in with a revision, loads the add-in into it and
' clicks the menu items named on the command line.
Imports SolidWorks.Interop.sldworks

Module Program
    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("usage: SwHost.exe register | unregister | REVISION [ITEM ...]")
        ElseIf args(0) = "register" Then
            ZenleTix.SwAddin.RegisterFunction(GetType(ZenleTix.SwAddin))
        ElseIf args(0) = "unregister" Then
            ZenleTix.SwAddin.UnregisterFunction(GetType(ZenleTix.SwAddin))
        Else
            Dim swApp As New SldWorks(args(0))
            Dim addin As New ZenleTix.SwAddin()
            Dim loaded = addin.ConnectToSW(swApp, 1)
            Console.WriteLine(If(loaded, "loaded", "not loaded"))
            For Each item In swApp.MenuItems
                Console.WriteLine("menu item: " & item.Key)
            Next
            For Each item In args.Skip(1)
                Dim key = swApp.MenuItems.Keys.FirstOrDefault(Function(k) k.Split("@"c)(0) = item)
                If key IsNot Nothing AndAlso swApp.MenuItems(key) <> "" Then
                    CallByName(swApp.CallbackObject, swApp.MenuItems(key), CallType.Method)
                Else
                    Console.WriteLine("not on the menu: " & item)
                End If
            Next
            If loaded Then addin.DisconnectFromSW()
        End If
    End Sub
End Module
