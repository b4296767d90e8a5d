''' <summary>
''' コレクションキット共通のライセンスメニュー
''' </summary>
Module Ckit

    ''' <summary>
    ''' 1: ConnectToSW adds ライセンス返却 and 残日数表示; 0: the submenu already holds them.
    ''' </summary>
    Public g_AddinMenuSW As Integer

    ''' <summary>
    ''' 残日数表示
    ''' </summary>
    Public Sub Lkcheck()
        Try
            'ライセンスの残日数を表示
            If sShowCountDownDialog(PROGRAM_ID, "0") Then
                Return
            End If
        Catch
        End Try
        MsgBox("ライセンスの残日数を表示できません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
    End Sub

    ''' <summary>
    ''' ライセンス返却
    ''' </summary>
    Public Sub Henkyaku()
        Dim returned As Boolean = False
        Try
            'このPCのライセンスを返却
            returned = sReturnLicense(PROGRAM_ID)
        Catch
        End Try
        If returned Then
            MsgBox("ライセンスを返却しました。", MsgBoxStyle.Information, "ＣＡＤ便利ツール")
        Else
            MsgBox("ライセンスの返却ができませんでした。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
        End If
    End Sub

End Module
