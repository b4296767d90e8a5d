' Gates the add-in on a native license library and keeps the check state in the current user's
' registry under Software\CKIT\ plus the program ID. LicCheck reads values 01 (last run time), 02
' (product marker) and 03 (last dialog time). It then runs the native environment check and the
' regular license check in that order. On success it shows the countdown dialog at most once per
' calendar day, with NeedShowCountDown deciding that.
Imports Microsoft.Win32

Module MTimeCheck

    'Mtime関数呼び出し
    'Integer SwRegularLicenseCheck(TCHAR* sProgramID); http://www.mtime.co.jp/swkit/docs/sdk.html#M2   web.2301

    Friend Declare Function sShowCountDownDialog Lib "btm64si.dll" Alias "sShowCountDownDialog" (ByVal szProgramID As String, ByVal sMode As String) As Boolean
    ''' <summary>
    ''' The environment setup and regular check are Private, so only LicCheck calls them, while the
    ''' dialog and return functions are Friend.
    ''' </summary>
    Private Declare Function swRegularLicenseCheck2 Lib "btm64si.dll" Alias "swRegularLicenseCheck2" (ByVal szProgramID As String) As Boolean
    Private Declare Function sEnviromentInitialize Lib "btm64si.dll" Alias "sEnviromentInitialize" (ByVal szProgramID As String, ByVal szTrialOnly As String, ByVal szTarget As String, ByVal szUseDay As String) As Boolean
    Friend Declare Function sReturnLicense Lib "btm64si.dll" Alias "sReturnLicense" (ByVal szProgramID As String) As Boolean

    Public Const PROGRAM_ID As String = "YOUR_PROGRAM_ID"          'プログラムＩＤをMtime側で登録NNNNNN.exeに該当
    Public Const FLAG_TRIAL As String = "0"                             'フラグ
    Public Const SW_TERGET_VERSION As String = "SW2023/SW2024/SW2025"       'プログラムターゲットバージョン
    Public Const TRIAL_DURATION As String = "30"                       'トライアル期間
    ''' <summary>
    ''' Fallback when 01 or 03 is missing; as a last dialog time it makes NeedShowCountDown report
    ''' more than a day, so the dialog shows.
    ''' </summary>
    Public ReadOnly DefautDate As Date = "2010/03/01"                   'ライセンスチェック日付

    ''' <summary>
    ''' 登録メソッド
    ''' </summary>
    ''' <param name="isBootSequence">起動時のMTime認証かどうか</param>
    ''' <returns>成否</returns>
    Public Function LicCheck(isBootSequence As Boolean) As Boolean
        'ライセンス認証
        Try
            '変数
            Dim lastCheckdate As String
            Dim lastCheckProduct As String
            Dim lastshowmsgdate As String

            'レジストリを取得
            Dim rKeyCKit As RegistryKey
            rKeyCKit = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)
            ' On first run the key is created with 01 and 03 stamped now, but the local last
            ' dialog time is set to DefautDate, so the dialog appears on this first success.
            If rKeyCKit Is Nothing Then
                '値を設定
                rKeyCKit = Registry.CurrentUser.CreateSubKey("Software\CKIT\" & PROGRAM_ID)
                '実行日
                rKeyCKit.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                '製品名
                rKeyCKit.SetValue("02", "Collection Kit")
                'MTimeチェック表示日付
                rKeyCKit.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                '取得
                lastshowmsgdate = DefautDate

            Else
                '値を取得
                lastCheckdate = rKeyCKit.GetValue("01", DefautDate) '実行日
                lastCheckProduct = rKeyCKit.GetValue("02", "Colection Kit") '製品名
                lastshowmsgdate = rKeyCKit.GetValue("03", DefautDate) 'MTimeチェック表示

                '30秒以内で、localでライセンスチェック済みであれば、終了
                Dim TimeDiff As TimeSpan = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - CDate(lastCheckdate)
                ' Only on boot, and only when 02 holds the failure marker Colection Kit, a gap of
                ' 0 to 30 seconds returns False without asking the library; e.g. a failure 12
                ' seconds earlier gives TimeDiff 12 and returns False.
                If isBootSequence AndAlso lastCheckProduct = "Colection Kit" AndAlso TimeDiff.TotalSeconds >= 0 And TimeDiff.TotalSeconds <= 30 Then
                    Return False
                End If
            End If

            'データ存在チェック
            Dim keyTest As RegistryKey
            keyTest = Registry.CurrentUser.OpenSubKey("Software\BTINFOX\" & PROGRAM_ID, True)
            ' SupressCountDownMessage is written only when this key is absent, so an existing
            ' value is left untouched.
            If keyTest Is Nothing Then
                Dim newKey As RegistryKey
                newKey = Registry.CurrentUser.CreateSubKey("Software\BTINFOX\" & PROGRAM_ID)
                newKey.SetValue("SupressCountDownMessage", "1")
            End If

            'ライセンスチェック
            If (sEnviromentInitialize(PROGRAM_ID, FLAG_TRIAL, SW_TERGET_VERSION, TRIAL_DURATION) = False) Then
                ' Both native checks must pass; either failure writes the failure marker into 02
                ' so the boot shortcut can use it.
                rKeyCKit.SetValue("02", "Colection Kit")
                Return False
            End If
            'ライセンスチェック
            If swRegularLicenseCheck2(PROGRAM_ID) = False Then
                rKeyCKit.SetValue("02", "Colection Kit")
                Return False
            End If

            My.Computer.FileSystem.CreateDirectory("c:\Pririmex_SWUtility")

            '製品名
            rKeyCKit.SetValue("02", "Collection Kit")

            'カウントダウン表示が不要であれば、メッセージを表示しない
            If Not NeedShowCountDown(lastshowmsgdate) Then
                ' NeedShowCountDown measures from midnight of the last dialog date, so a dialog
                ' shown yesterday evening gives Days 1 and shows again, while one shown earlier
                ' today gives 0 and returns True here.
                Return True
            End If

            'メッセージを表示
            rKeyCKit.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            ' 03 is stamped before the dialog, so it counts as shown whatever it returns; its
            ' result becomes LicCheck's result.
            Return sShowCountDownDialog(PROGRAM_ID, "0")

        Catch
            ' Any exception, such as a native call failing to load, marks failure in 02 if the key
            ' exists and returns False.
            Dim rKeyCKit As RegistryKey
            rKeyCKit = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)
            If Not (rKeyCKit Is Nothing) Then
                '製品名
                rKeyCKit.SetValue("02", "Colection Kit")
            End If
            Return False
        Finally
            '実行日時セット
            Dim rKeyCKit As RegistryKey
            ' Runs after every return, including the early boot return, so 01 holds the time the
            ' last call ended whenever the key exists; the 30-second shortcut measures from it.
            rKeyCKit = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)
            If Not (rKeyCKit Is Nothing) Then
                rKeyCKit.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            End If
        End Try


    End Function

    ''' <summary>
    ''' カウントダウン表示要否
    ''' </summary>
    ''' <param name="lastCheckdate">最終確認日時</param>
    ''' <remarks>起動ごとにカウントダウンする場合は書き換え</remarks>
    Private Function NeedShowCountDown(lastCheckdate As Date) As Boolean
        '1日以上なら表示
        Return (CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - lastCheckdate.Date).Days > 0
    End Function
End Module
