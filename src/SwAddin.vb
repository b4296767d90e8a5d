' COM-visible SolidWorks add-in that registers itself under the add-in registry keys and, when
' SolidWorks connects, decides whether to load. ConnectToSW checks the running revision, then
' calls LicCheck in boot mode, and only then adds menu items whose callback strings name public
' methods of this class. ZenleTix repeats the license check without the boot shortcut before
' opening CheckFileVersionForm; the other two callbacks hand off to Ckit. The per-user key
' Software\CKIT\ plus the program ID is shared with LicCheck, and this class adds value 99 for the
' last version rejection.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports SolidWorksTools
Imports Microsoft.Win32

''' <summary>
''' The Guid becomes the registry key name, and RegisterFunction reads Description, Title and
''' LoadAtStartup from this attribute.
''' </summary>
<ComVisible(True), Guid("E4484E22-1CA6-4F28-8AE0-6FF5B8469C82"), SwAddin(
   Description:="ZenleTix description",
   Title:="ZenleTix",
   LoadAtStartup:=True
    )> _
Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin

    Public Const TOOLNAME As String = "ファイル保存バージョン確認ツール"

    Private WithEvents iSwApp As SldWorks
    Private addinID As Integer

#Region "Local Variables"

#End Region

    Public ReadOnly Property SwApp() As SldWorks
        Get
            Return iSwApp
        End Get
    End Property

#Region "SolidWorks Registration"
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)
#Region "Get Custom Attribute: SwAddinAttribute"
        Dim SWattr As SwAddinAttribute = Nothing
        Dim attributes() As System.Attribute

        ' The attribute is read from SwAddin itself, not from t; without it SWattr stays Nothing
        ' and the first SetValue lands in the NullReferenceException handler.
        attributes = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))

        If attributes.Length > 0 Then
            SWattr = CType(attributes(0), SwAddinAttribute)
        End If
#End Region

        Try
            Dim rk As RegistryKey = Nothing

            rk = Registry.LocalMachine
            ' GUID.ToString() gives no braces, so they are added around it in the key name.
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
            Dim addinkey As RegistryKey = rk.CreateSubKey(keyname)
            addinkey.SetValue(Nothing, 0)
            addinkey.SetValue("Description", SWattr.Description)
            addinkey.SetValue("Title", SWattr.Title)
            addinkey.Close()

            'AddInsStartup 
            rk = Registry.CurrentUser
            keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"
            Dim StartupKey As RegistryKey = rk.CreateSubKey(keyname)
            ' The Boolean is stored as a DWord, 1 for True.
            StartupKey.SetValue(Nothing, SWattr.LoadAtStartup, RegistryValueKind.DWord)
            StartupKey.Close()

        Catch e As NullReferenceException
            System.Console.WriteLine("There was a problem registering this dll: SWattr is null.\n " & e.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: SWattr is null.\n" & e.Message)
        Catch e As Exception
            System.Console.WriteLine("There was a problem registering this dll: " & e.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: " & e.Message)
        End Try
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Try
            Dim rk As RegistryKey = Registry.LocalMachine
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
            ' DeleteSubKey throws when the key is absent, so a missing machine key also skips
            ' removing the startup key.
            rk.DeleteSubKey(keyname)

            'AddInsStartup
            rk = Registry.CurrentUser
            keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"
            rk.DeleteSubKey(keyname)

        Catch e As NullReferenceException
            System.Console.WriteLine("There was a problem unregistering this dll: SWattr is null.\n " & e.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: SWattr is null.\n" & e.Message)
        Catch e As Exception
            System.Console.WriteLine("There was a problem unregistering this dll: " & e.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: " & e.Message)
        End Try
    End Sub

#End Region

#Region "ISwAddin Implementation"

    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW

        iSwApp = CType(ThisSW, SldWorks)

        ' The cookie is kept for callback registration and every menu call; callbacks are
        ' registered before any menu is added so callback names resolve to this instance's public
        ' methods.
        addinID = Cookie

        Dim BuildNo As Double
        Dim iMsg As String

        Dim itemCount As Integer
        Dim i As Integer
        Dim subMenu = Nothing

        'バージョンダウンを回避するためのロジック
        Dim lastRejectionTime As Date

        'メニューを組み込む
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)

        'SW起動バージョンチェック
        BuildNo = Val(Left(iSwApp.RevisionNumber(), 2))
        ' BuildNo is Val of the first two revision characters, e.g. a revision starting 32 gives
        ' 32 and passes; anything outside 31 to 33 refuses to load.
        If BuildNo < 31 Or BuildNo > 33 Then
            Dim rKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)
            If Not (rKey Is Nothing) Then
                ' A missing 99 value defaults to now, giving a difference near zero.
                lastRejectionTime = CDate(rKey.GetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))) '実行日
                Dim TimeDiff As TimeSpan = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - lastRejectionTime

                ' A rejection between 0.5 and 30 seconds ago returns False silently; below 0.5
                ' seconds, including the default, the message is still shown.
                If TimeDiff.TotalSeconds >= 0.5 And TimeDiff.TotalSeconds <= 30 Then
                    rKey.Close()
                    Return False
                End If
            End If

            iMsg = "現在、使用中のツールはSolidWorks2025対応版です。" & vbCr & vbCr
            ' 34 gets its own message text; every other rejected value gets the generic one.
            If BuildNo = 34 Then
                iMsg = iMsg & "SolidWorks2026は、未対応バージョンのため、組込を中止します。"
            Else
                iMsg = iMsg & "未対応バージョンのため、組込を中止します。"
            End If

            MsgBox(iMsg, MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")

            ' Stamps 99 in the existing key or a newly created one, so a rejection within the next
            ' 30 seconds stays silent.
            If Not (rKey Is Nothing) Then
                rKey.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                rKey.Close()
            Else
                Dim newKey As RegistryKey
                newKey = Registry.CurrentUser.CreateSubKey("Software\CKIT\" & PROGRAM_ID)
                newKey.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                newKey.Close()
            End If

            Return False
        End If

        'ライセンスチェック
        If False = LicCheck(True) Then
            ' Boot mode lets LicCheck refuse at once after a failure within the last 30 seconds.
            Return False
        End If

        'メニュー組込
        iSwApp.AddMenuItem4(swDocumentTypes_e.swDocNONE, addinID, "ファイル保存バージョン確認ツール@コレクションキットR", 0, "ZenleTix", "", TOOLNAME, "")
        ' 1 means the shared submenu items still need adding; the menu item added just above uses
        ' callback ZenleTix, matching the public method name.
        Ckit.g_AddinMenuSW = 1

        ' If the license return item is already in the submenu, g_AddinMenuSW is cleared so the
        ' three shared items are not added a second time.
        itemCount = iSwApp.Frame.GetSubMenuCount(swDocumentTypes_e.swDocNONE, "コレクションキットR")
        If itemCount > 0 Then
            subMenu = iSwApp.Frame.GetSubMenus(swDocumentTypes_e.swDocNONE, "コレクションキットR")
            For i = 0 To itemCount - 1
                If subMenu(i) = "ライセンス返却" Then
                    Ckit.g_AddinMenuSW = 0
                    Exit For
                End If
            Next
        End If

        If Ckit.g_AddinMenuSW = 1 Then
            ' The callback strings must match the public method names PririmexLHenkyaku and
            ' PririmexLkcheck.
            iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "@コレクションキットR", -1, "", "", "コレクションキットR", "")
            iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ライセンス返却@コレクションキットR", -1, "PririmexLHenkyaku", "", "コレクションキットR", "")
            iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "残日数表示@コレクションキットR", -1, "PririmexLkcheck", "", "コレクションキットR", "")
        End If

        Return True

    End Function

    Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW
        ' Only the tool's own item is removed; the shared submenu items are left in place.
        iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "ファイル保存バージョン確認ツール@コレクションキットR", "")
        System.Runtime.InteropServices.Marshal.ReleaseComObject(iSwApp)
        iSwApp = Nothing
        ' Collecting twice with finalizer waits lets wrappers freed by the first pass be finalized
        ' in the second.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Return True
    End Function

#End Region

#Region "UI Methods"
    ''' <summary>
    ''' Non-boot mode skips the 30-second shortcut, so every menu use runs the full license check.
    ''' </summary>
    Public Sub ZenleTix()  'メニュー処理＊＊＊＊＊＊＊＊＊＊＊＊

        'ライセンスチェック
        If False = LicCheck(False) Then
            MsgBox("ライセンスの取得ができないため実行できません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
            Return
        End If

        ' Using disposes the modal form once ShowDialog returns.
        Using form = New CheckFileVersionForm(SwApp)
            form.ShowDialog()
        End Using
    End Sub

    Public Sub PririmexLkcheck()

        Call Ckit.Lkcheck()

    End Sub

    Public Sub PririmexLHenkyaku()

        Call Ckit.Henkyaku()

    End Sub
#End Region

End Class
