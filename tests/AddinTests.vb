Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports ZenleTix

''' <summary>
''' What the add-in does, through SwAddin as SOLIDWORKS calls it, with the SldWorks stand-in. Every
''' licence check is refused here.
''' </summary>
Public Class AddinTests
    Implements IDisposable

    ''' <summary>
    ''' The add-in's registration key lives under HKLM and its startup switch under HKCU, both named
    ''' by the SwAddin class GUID, so these tests touch the real registry. Ui.vb turns off test
    ''' parallelization, which keeps them from racing on these keys.
    ''' </summary>
    Private Shared ReadOnly AddinKey As String = "SOFTWARE\SolidWorks\Addins\{" & GetType(SwAddin).GUID.ToString() & "}"
    Private Shared ReadOnly StartupKey As String = "Software\SolidWorks\AddInsStartup\{" & GetType(SwAddin).GUID.ToString() & "}"
    Private Const CkitKey As String = "Software\CKIT\YOUR_PROGRAM_ID"
    Private Const BtinfoxKey As String = "Software\BTINFOX\YOUR_PROGRAM_ID"

    ''' <summary>
    ''' Clearing the keys on construction removes leftovers from an earlier run that stopped midway,
    ''' so each test starts with none of the four keys.
    ''' </summary>
    Public Sub New()
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False makes DeleteSubKey return quietly when the key is already missing. Dispose
        ' therefore works on any test's leftovers, or on none.
        Registry.LocalMachine.DeleteSubKey(AddinKey, False)
        Registry.CurrentUser.DeleteSubKey(StartupKey, False)
        Registry.CurrentUser.DeleteSubKey(CkitKey, False)
        Registry.CurrentUser.DeleteSubKey(BtinfoxKey, False)
    End Sub

    <Fact>
    Public Sub RegisterWritesTheAddinKeys()
        SwAddin.RegisterFunction(GetType(SwAddin))

        Dim addin = Registry.LocalMachine.OpenSubKey(AddinKey)
        ' RegisterFunction writes a default value of 0 under the HKLM key and 1 under the HKCU
        ' startup key.
        Assert.Equal(0, addin.GetValue(Nothing))
        Assert.Equal("ZenleTix description", addin.GetValue("Description"))
        Assert.Equal("ZenleTix", addin.GetValue("Title"))
        Dim startup = Registry.CurrentUser.OpenSubKey(StartupKey)
        Assert.Equal(1, startup.GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub UnregisterDeletesTheKeysAndTellsWhenOneIsMissing()
        SwAddin.RegisterFunction(GetType(SwAddin))
        ' Ui.Run shows each message as "caption: text". Right after registration the first
        ' unregister shows nothing and removes both keys.
        Assert.Empty(Ui.Run(Sub() SwAddin.UnregisterFunction(GetType(SwAddin))))
        Assert.Null(Registry.LocalMachine.OpenSubKey(AddinKey))
        Assert.Null(Registry.CurrentUser.OpenSubKey(StartupKey))

        Dim messages = Ui.Run(Sub() SwAddin.UnregisterFunction(GetType(SwAddin)))
        ' The second unregister finds the keys gone and shows exactly one message. Its leading ":
        ' " shows that the message box has an empty caption.
        Assert.StartsWith(": There was a problem unregistering this dll: ", Assert.Single(messages))
    End Sub

    <Fact>
    Public Sub LoadStopsAtTheVersionGateThenAtTheLicence()
        ' Starting at True makes the later False assertion prove that ConnectToSW itself returned
        ' False.
        Dim loaded As Boolean = True
        Dim messages = Ui.Run(Sub() loaded = New SwAddin().ConnectToSW(New SldWorks("34.0.0"), 1))
        Assert.False(loaded)
        Assert.EndsWith("SolidWorks2026は、未対応バージョンのため、組込を中止します。", Assert.Single(messages))
        ' The version refusal still leaves value "99" under the CKIT key.
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(CkitKey).GetValue("99"))

        ' A repeat within 30 seconds is refused without a message.
        Threading.Thread.Sleep(1100)
        loaded = True
        Assert.Empty(Ui.Run(Sub() loaded = New SwAddin().ConnectToSW(New SldWorks("34.0.0"), 1)))
        Assert.False(loaded)

        ' Deleting the CKIT key lifts the 30-second refusal, so the next load reaches the version
        ' check again and shows a message.
        Registry.CurrentUser.DeleteSubKey(CkitKey)
        messages = Ui.Run(Sub() loaded = New SwAddin().ConnectToSW(New SldWorks("30.5.0"), 1))
        Assert.False(loaded)
        ' Revision 30.5.0 gets the refusal with no product year before the two carriage returns,
        ' unlike 34.0.0.
        Assert.EndsWith(vbCr & vbCr & "未対応バージョンのため、組込を中止します。", Assert.Single(messages))

        Dim swApp As New SldWorks("33.1.0")
        loaded = True
        ' Revision 33.1.0 passes the version gate. The licence is then refused without a message,
        ' and no menu item is added.
        Assert.Empty(Ui.Run(Sub() loaded = New SwAddin().ConnectToSW(swApp, 1)))
        Assert.False(loaded)
        Assert.Empty(swApp.MenuItems)
    End Sub

    <Fact>
    Public Sub LicenceCheckKeepsItsMarksAndSkipsTheLibraryAfterARecentFailure()
        Dim swApp As New SldWorks("33.1.0")
        Assert.False(New SwAddin().ConnectToSW(swApp, 1))
        Dim ckit = Registry.CurrentUser.OpenSubKey(CkitKey)
        ' The value is spelled "Colection Kit", as the code writes it.
        Assert.Equal("Colection Kit", ckit.GetValue("02"))
        Assert.NotNull(ckit.GetValue("01"))
        Assert.NotNull(ckit.GetValue("03"))
        Assert.Equal("1", Registry.CurrentUser.OpenSubKey(BtinfoxKey).GetValue("SupressCountDownMessage"))

        ' Within 30 seconds of a failure a load returns before it reaches the BTINFOX key.
        Registry.CurrentUser.DeleteSubKey(BtinfoxKey)
        ' The BTINFOX key was deleted above and stays absent, which proves that this load returned
        ' earlier than the first one did.
        Assert.False(New SwAddin().ConnectToSW(swApp, 1))
        Assert.Null(Registry.CurrentUser.OpenSubKey(BtinfoxKey))
    End Sub

    ''' <summary>The menu callbacks, called by name as SOLIDWORKS calls them.</summary>
    <Theory>
    <InlineData("ZenleTix", "ライセンスの取得ができないため実行できません。")>
    <InlineData("PririmexLkcheck", "ライセンスの残日数を表示できません。")>
    <InlineData("PririmexLHenkyaku", "ライセンスの返却ができませんでした。")>
    Public Sub MenuCallbackIsRefusedWithoutALicence(callback As String, message As String)
        ' CallByName reaches the public methods by name, as SOLIDWORKS does through the registered
        ' callback strings. Each refusal shows exactly one box captioned ＣＡＤ便利ツール.
        Dim messages = Ui.Run(Sub() CallByName(New SwAddin(), callback, CallType.Method))
        Assert.Equal("ＣＡＤ便利ツール: " & message, Assert.Single(messages))
    End Sub
End Class
