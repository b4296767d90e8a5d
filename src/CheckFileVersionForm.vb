' Builds a list of SOLIDWORKS part, assembly and drawing files and reports the version each was
' last saved in, using the SldWorks instance passed to the constructor. Files come from a file
' dialog, a folder scan or a drag-and-drop. Each of these paths filters the candidates, skips any
' full path already listed (as found by GetAlFilePath) and turns each remaining path into a
' three-column row with AddFileData. WriteFileList reads those columns back to export a CSV. The
' include-subfolders checkbox is loaded from Setup.ini beside the assembly on Load and saved on
' close, and it decides whether GetFiles scans folders recursively.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports SolidWorks.Interop.sldworks

Public Class CheckFileVersionForm
    ''' <summary>
    ''' Host application handle from the constructor; only AddFileData uses it, to query a file's
    ''' version history.
    ''' </summary>
    Private swApp As SldWorks
    ''' <summary>
    ''' Title for the message boxes, set once in the constructor.
    ''' </summary>
    Private DlgTitle As String

    Public Sub New(swApp As SldWorks)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.swApp = swApp
        DlgTitle = "ファイル保存バージョン確認ツール"

    End Sub
    Private Sub CheckFileVersionForm_Load(sender As System.Object, e As EventArgs) Handles MyBase.Load

        'iniファイル指定
        ModuleIni.iniFile = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\Setup.ini"
        'SubFolder含むか否かの設定取り出し
        Dim dirFlag As New StringBuilder(1024)
        ' With no Setup.ini, section or key, the default "False" is returned, so the checkbox
        ' starts unchecked.
        GetPrivateProfileString("Pririmex_SWCheckFileVersion", "dirFlag", "False",
                                 dirFlag, dirFlag.Capacity, ModuleIni.iniFile)
        ' The implicit String-to-Boolean conversion accepts "True" or "False" in any case, or
        ' numeric text; any other text raises InvalidCastException here.
        Dim dirFlagBool As Boolean = dirFlag.ToString
        chkIncludeSubFolder.Checked = dirFlagBool

        '列クリックイベント
        AddHandler lstFileVerHistory.ColumnClick, New ColumnClickEventHandler(AddressOf lstFileVerHistory_ColumnClick)
        'ListViewのソート
        lstFileVerHistory.ListViewItemSorter = New ListViewColumnSorter()

    End Sub


    Private Sub btnToolExit_Click(sender As System.Object, e As EventArgs) Handles btnToolExit.Click
        Me.Close()
    End Sub
    Private Sub btnAddFile_Click(sender As System.Object, e As EventArgs) Handles btnAddFile.Click
        Using fileSel As New OpenFileDialog
            fileSel.Filter = "SOLIDWORKSファイル(*.sldprt,*.sldasm,*.slddrw)|*.sldprt;*.sldasm;*.slddrw"
            fileSel.Title = "ファイルを選択"

            If fileSel.ShowDialog = DialogResult.OK Then
                ' Names starting with "~$" are rejected before the duplicate check, so such a file
                ' is never queried or listed.
                If Microsoft.VisualBasic.Left(Path.GetFileName(fileSel.FileName), 2) = "~$" Then
                    ' 一時ファイルは排除
                    MsgBox("一時ファイルは選択できません", MsgBoxStyle.Critical, "ファイル保存バージョン確認ツール")
                    Exit Sub
                Else
                    ' Ad用リストに未登録なら追加
                    If GetAlFilePath.Contains(fileSel.FileName) = False Then
                        lstFileVerHistory.Items.Add(AddFileData(fileSel.FileName))
                    End If
                End If
            End If
            ' The button is enabled from the row count, not from whether this call added a row, so
            ' it also turns on when the chosen file was a duplicate.
            If lstFileVerHistory.Items.Count <> 0 Then
                btnCreateCSVFile.Enabled = True
            End If
        End Using
    End Sub
    Private Sub btnAddFolder_Click(sender As System.Object, e As EventArgs) Handles btnAddFolder.Click

        Dim folderPath As String = ""

        Using folderSel As New FolderBrowserDialog
            folderSel.Description = "追加するフォルダを選択"

            If folderSel.ShowDialog <> DialogResult.OK Then
                Exit Sub
            Else
                folderPath = folderSel.SelectedPath
            End If
        End Using

        Dim allFiles = New List(Of String)

        'フォルダ配下のファイルを取得
        Dim slddrwFiles As String()
        Dim sldasmFiles As String()
        Dim sldprtFiles As String()

        'Path, "*.sldprt",内容, サブフォルダ含む（SearchOption.AllDirectories)
        '接頭辞が「~$」のものは除外
        Dim filePath As String()
        ' Parts, then assemblies, then drawings are collected in that order, and each list drops
        ' "~$" names. Rows are appended in this order.
        sldprtFiles = GetFiles(folderPath, "*.sldprt", chkIncludeSubFolder.Checked)
        filePath = sldprtFiles.Where(Function(s) Microsoft.VisualBasic.Left(Path.GetFileName(s), 2) <> "~$").ToArray
        If filePath IsNot Nothing AndAlso filePath.Length > 0 Then allFiles.AddRange(filePath)
        sldasmFiles = GetFiles(folderPath, "*.sldasm", chkIncludeSubFolder.Checked)
        filePath = sldasmFiles.Where(Function(s) Microsoft.VisualBasic.Left(Path.GetFileName(s), 2) <> "~$").ToArray
        If filePath IsNot Nothing AndAlso filePath.Length > 0 Then allFiles.AddRange(filePath)
        slddrwFiles = GetFiles(folderPath, "*.slddrw", chkIncludeSubFolder.Checked)
        filePath = slddrwFiles.Where(Function(s) Microsoft.VisualBasic.Left(Path.GetFileName(s), 2) <> "~$").ToArray
        If filePath IsNot Nothing AndAlso filePath.Length > 0 Then allFiles.AddRange(filePath)

        ' The button state is recomputed from the existing rows, so an empty folder leaves it as
        ' it was.
        If allFiles.Count = 0 Then
            MessageBox.Show("対象ファイルが見つかりません", DlgTitle)
            btnCreateCSVFile.Enabled = (lstFileVerHistory.Items.Count <> 0)
            Exit Sub
        End If

        '登録済みファイルの重複除外
        Dim alFilePath As HashSet(Of String)
        ' The set of listed paths is built once before the loop. That is enough because the three
        ' scans use different extensions and cannot return the same path twice.
        alFilePath = GetAlFilePath()

        Dim addFiles As List(Of ListViewItem)
        addFiles = New List(Of ListViewItem)

        For Each inFile In allFiles
            If alFilePath.Contains(inFile) = False Then
                addFiles.Add(AddFileData(inFile))
            End If
        Next

        ' 一括追加を行う
        If addFiles.Count > 0 Then
            ' All new rows are added in one AddRange call instead of one Add per file.
            lstFileVerHistory.Items.AddRange(addFiles.ToArray)
        End If
        If lstFileVerHistory.Items.Count <> 0 Then
            btnCreateCSVFile.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Errors from the top-level folder itself, such as a missing or inaccessible path, reach the
    ''' caller in both branches.
    ''' </summary>
    Private Function GetFiles(path As String, searchPattern As String, needCheckSubFolder As Boolean) As String()
        If needCheckSubFolder = False Then
            Return Directory.GetFiles(path, searchPattern, SearchOption.TopDirectoryOnly) 'サブフォルダを含まない
        Else
            Return GetFilesIncludeSubFolder(path, searchPattern) 'サブフォルダを含む
        End If
    End Function

    ''' <summary>
    ''' Recurses one directory level at a time. A subfolder whose scan throws is skipped along with
    ''' everything below it, and the remaining subfolders are still scanned.
    ''' </summary>
    Private Function GetFilesIncludeSubFolder(path As String, searchPattern As String) As String()
        Dim files As New List(Of String)() 'List(Of String)はGetFilesの戻り値と同じ

        ' パス直下のファイルを取得し追加する
        ' IO.Directory.GetFilesメソッドの第3引数のSearchOptionに注目
        files.AddRange(Directory.GetFiles(path, searchPattern, SearchOption.TopDirectoryOnly))

        ' パス直下のフォルダを取得し、再帰呼び出しを行い追加する
        For Each dir As String In Directory.GetDirectories(path, "*", SearchOption.TopDirectoryOnly)
            Try
                files.AddRange(GetFilesIncludeSubFolder(dir, searchPattern))
            Catch ex As Exception
                '例外が発生しても処理を続行するならTry～Catch文を使う
            End Try
        Next

        Return files.ToArray() 'string配列に変換
    End Function


    Private Sub btnCreateCSVFile_Click(sender As System.Object, e As EventArgs) Handles btnCreateCSVFile.Click

        ' Repeats the check made when the button is enabled, so an empty list never opens the save
        ' dialog.
        If lstFileVerHistory.Items.Count = 0 Then
            MessageBox.Show("対象ファイルが見つかりません", DlgTitle)
            Exit Sub
        End If

        Using csvFileSel As New SaveFileDialog

            csvFileSel.FileName = ""
            csvFileSel.Filter = "CSVファイル(*.csv)|*.csv"
            csvFileSel.Title = "CSVファイルの保存"

            If csvFileSel.ShowDialog = DialogResult.OK Then

                ' Any exception from WriteFileList, such as a locked target file, is shown only as
                ' a generic failure message.
                Try
                    WriteFileList(csvFileSel.FileName)
                    MessageBox.Show("CSVファイルへ出力しました。", DlgTitle)
                Catch ex As Exception
                    MessageBox.Show("指定したファイルへの出力に失敗", DlgTitle)
                End Try
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Recomputed from the ListView on every call, so rows added earlier in the same operation
    ''' count as duplicates.
    ''' </summary>
    Private Function GetAlFilePath() As HashSet(Of String)

        Dim alFilePath As HashSet(Of String)
        alFilePath = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For i As Integer = 0 To lstFileVerHistory.Items.Count - 1
            Dim fName = lstFileVerHistory.Items(i).SubItems(0).Text
            Dim fRoot = lstFileVerHistory.Items(i).SubItems(1).Text

            If fName IsNot Nothing AndAlso fRoot IsNot Nothing Then
                ' Rebuilds the full path from the name and folder columns with Path.Combine, so it
                ' equals the paths from the dialogs, folder scans and drops, also in a root folder.
                Dim filePath As String = Path.Combine(fRoot, fName)
                alFilePath.Add(filePath)
            End If
        Next

        Return alFilePath

    End Function

    ''' <summary>
    ''' Builds one row of file name, folder and version label. Nothing is added to the ListView
    ''' here; the callers do that.
    ''' </summary>
    Private Function AddFileData(FilePath As String) As ListViewItem

        Dim FileName As String
        Dim DirName As String

        FileName = Path.GetFileName(FilePath)
        DirName = Path.GetDirectoryName(FilePath)

        Dim history As Object = Nothing
        ' An exception from VersionHistory is treated the same as no history, and the row then
        ' gets the "履歴なし" label.
        Try
            history = swApp.VersionHistory(FilePath)
        Catch ex As Exception
            history = Nothing
        End Try

        Dim cbVersion As New DataGridViewComboBoxCell

        '作業用変数
        Dim slvStr As String
        Dim slvVersion As String = ""
        Dim slvYear As Integer = 0
        Dim slvDate As Double = 0
        Dim slvDatesStr As String
        Dim slvDateStr As String
        Dim dateWk As Date
        Dim hdx As Integer

        ' The parsing expects entries of the form "version[year/day,year/day,...]". For example,
        ' "16000[2023/45]" gives "16000", which GetSWVersion maps to "SOLIDWORKS 2023", and the
        ' date list "2023/45".
        If history IsNot Nothing Then
            For Each slvStr In history
                '[]内が日付情報であるためバージョン情報の取り出し
                hdx = slvStr.IndexOf("["c)
                ' slvVersion is overwritten for each entry, so the version column shows the label
                ' of the last entry in the history array. A non-null empty array leaves it "".
                slvVersion = GetSWVersion(slvStr.Substring(0, hdx))

                '日付情報の取り出し
                slvDatesStr = slvStr.Substring(hdx + 1, slvStr.IndexOf("]"c) - hdx - 1)

                '日付ごとのループ
                Do
                    ' The loop splits the date list at commas, one date per pass. For example,
                    ' "2023/45,2024/3" gives "2023/45" and then "2024/3", and it stops once the
                    ' remainder is empty.
                    hdx = slvDatesStr.IndexOf(","c)
                    If hdx = -1 Then
                        slvDateStr = slvDatesStr
                        slvDatesStr = ""
                    Else
                        slvDateStr = slvDatesStr.Substring(0, hdx)
                        slvDatesStr = slvDatesStr.Substring(hdx + 1)
                    End If
                    '年月日の取り出し
                    hdx = slvDateStr.IndexOf("/"c)
                    Dim startStr = slvDateStr.Substring(0, hdx)
                    Dim endStr = slvDateStr.Substring(hdx + 1)

                    '年と日付の変換数値化
                    If Integer.TryParse(startStr, slvYear) AndAlso slvYear >= 1970 AndAlso Double.TryParse(endStr, slvDate) AndAlso slvDate > 0 AndAlso slvDate < (365 + 2) Then
                        ' The day count is added to January 1. For example, 2023 and 45 give 15
                        ' Feb 2023, which is formatted as "(2023/02版)".
                        dateWk = New Date(slvYear, 1, 1).AddDays(slvDate)
                        '年月版の取り出し
                        cbVersion.Items.Add(slvVersion & " " & dateWk.ToString("(yyyy/MM版)"))
                    End If
                Loop While slvDatesStr.Length > 0
            Next
        Else
            slvVersion = "履歴なし"
        End If

        'listviewに行追加
        Dim fileItem = New ListViewItem(FileName)
        fileItem.SubItems.Add(DirName)
        fileItem.SubItems.Add(slvVersion)

        Return fileItem

    End Function
    ''' <summary>
    ''' The string has to match a case exactly. For example, "12000" gives "SOLIDWORKS 2019", but
    ''' "012000" falls through to Case Else.
    ''' </summary>
    Private Function GetSWVersion(VersionStr As String) As String
        Dim slvYear As String = ""

        Select Case VersionStr
            Case "18000"
                slvYear = "SOLIDWORKS 2025"
            Case "17000"
                slvYear = "SOLIDWORKS 2024"
            Case "16000"
                slvYear = "SOLIDWORKS 2023"
            Case "15000"
                slvYear = "SOLIDWORKS 2022"
            Case "14000"
                slvYear = "SOLIDWORKS 2021"
            Case "13000"
                slvYear = "SOLIDWORKS 2020"
            Case "12000"
                slvYear = "SOLIDWORKS 2019"
            Case "11000"
                slvYear = "SOLIDWORKS 2018"
            Case "10000"
                slvYear = "SOLIDWORKS 2017"
            Case "9000"
                slvYear = "SOLIDWORKS 2016"
            Case "8000"
                slvYear = "SOLIDWORKS 2015"
            Case "7000"
                slvYear = "SolidWorks 2014"
            Case "6000"
                slvYear = "SolidWorks 2013"
            Case "5000"
                slvYear = "SolidWorks 2012"
            Case "4700"
                slvYear = "SolidWorks 2011"
            Case "4400"
                slvYear = "SolidWorks 2010"
            Case "4100"
                slvYear = "SolidWorks 2009"
            Case "3800"
                slvYear = "SolidWorks 2008"
            Case "3400"
                slvYear = "SolidWorks 2007"
            Case "3100"
                slvYear = "SolidWorks 2006"
            Case "2800"
                slvYear = "SolidWorks 2005"
            Case "2500"
                slvYear = "SolidWorks 2004"
            Case "2200"
                slvYear = "SolidWorks 2003"
            Case "1950"
                slvYear = "SolidWorks 2001Plus"
            Case "1750"
                slvYear = "SolidWorks 2001"
            Case "1500"
                slvYear = "SolidWorks 2000"
            Case "1137"
                slvYear = "SolidWorks 99"
            Case "1008"
                slvYear = "SolidWorks 98Plus"
            Case "822"
                slvYear = "SolidWorks 98"
            Case "629"
                slvYear = "SolidWorks 97Plus"
            Case "483"
                slvYear = "SolidWorks 97"
            Case "243"
                slvYear = "SolidWorks 96"
            Case "44"
                slvYear = "SolidWorks 95"
            ' An unmatched number above 18000 is labelled as a future version. Any other number,
            ' including one between two listed values such as 12500, is labelled as old. Text that
            ' is not a number, including "", is labelled as unknown.
            Case Else
                Dim compareValue As Integer = 0
                If Integer.TryParse(VersionStr, compareValue) Then
                    If compareValue > 18000 Then
                        slvYear = "将来のバージョン"
                    Else
                        slvYear = "古いバージョン"
                    End If
                Else
                    slvYear = "不明なバージョン"
                End If
        End Select

        Return slvYear
    End Function

    '全てのファイル情報をCSVに書き込み
    Private Sub WriteFileList(CSVFilePath As String)

        ' Passing False means UTF-8 is written without a byte-order mark, and the StreamWriter's
        ' False argument overwrites any existing file.
        Dim sEncode As Encoding = New UTF8Encoding(False)

        Using sw As StreamWriter = New StreamWriter(
                                                CSVFilePath _
                                              , False _
                                              , sEncode
                                              )
            Dim sb As New StringBuilder(600)

            sw.WriteLine("ファイル名,フォルダ名,最終保存バージョン")

            ' Rows are written in ListView Items index order. The builder is cleared after each
            ' line so it can be reused for the next row.
            For i As Integer = 0 To lstFileVerHistory.Items.Count - 1
                sb.AppendCSVC(lstFileVerHistory.Items(i).SubItems(0).Text)
                sb.AppendCSVC(lstFileVerHistory.Items(i).SubItems(1).Text)
                sb.AppendCSV(lstFileVerHistory.Items(i).SubItems(2).Text)

                sw.WriteLine(sb.ToString)
                sb.Clear()
            Next

        End Using
    End Sub
    Private Sub Form_Close(sender As Object, e As EventArgs) Handles Me.Closed
        '呼び出し終了でini保存
        Dim dirFlagBool As String = chkIncludeSubFolder.Checked
        ' Boolean-to-String gives "True" or "False", the form CheckFileVersionForm_Load reads back.
        ' The setting is saved only when the form closes.
        WritePrivateProfileString("Pririmex_SWCheckFileVersion", "dirFlag", dirFlagBool, ModuleIni.iniFile)

    End Sub

    ''' <summary>
    ''' Only file-drop data is given a drop effect. Any other data is refused, so DragDrop is not
    ''' raised for it.
    ''' </summary>
    Private Sub ListView_DragEnter(sender As Object, e As DragEventArgs) Handles lstFileVerHistory.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.All
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub ListView_DragDrop(sender As Object, e As DragEventArgs) Handles lstFileVerHistory.DragDrop
        ' ドラッグ＆ドロップされたファイル名の配列を取得
        Dim allFiles As String() =
                DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())
        Dim idx As Integer
        ' Each dropped item is handled in turn, as a file or as a folder.
        For idx = 0 To allFiles.Length - 1
            If File.Exists(allFiles(idx)) Then
                Dim extName = Path.GetExtension(allFiles(idx))
                ' 対象ファイルをListViewに追加
                If extName = ".sldprt" Or extName = ".sldasm" Or extName = ".slddrw" Or extName = ".SLDPRT" Or extName = ".SLDASM" Or extName = ".SLDDRW" Then
                    '重複でなければリストに追加
                    If GetAlFilePath.Contains(allFiles(idx)) = False Then
                        lstFileVerHistory.Items.Add(AddFileData(allFiles(idx)))
                    End If
                End If
                If lstFileVerHistory.Items.Count <> 0 Then
                    btnCreateCSVFile.Enabled = True
                End If
            ElseIf Directory.Exists(allFiles(idx)) Then
                'フォルダ配下のファイルを取得
                Dim slddrwFiles As String()
                Dim sldasmFiles As String()
                Dim sldprtFiles As String()

                Dim allDropFiles = New List(Of String)

                '接頭辞が「~$」のものは除外
                Dim filePath As String()
                sldprtFiles = GetFiles(allFiles(idx), "*.sldprt", chkIncludeSubFolder.Checked)
                filePath = sldprtFiles.Where(Function(s) Microsoft.VisualBasic.Left(Path.GetFileName(s), 2) <> "~$").ToArray
                If filePath IsNot Nothing AndAlso filePath.Length > 0 Then allDropFiles.AddRange(filePath)
                sldasmFiles = GetFiles(allFiles(idx), "*.sldasm", chkIncludeSubFolder.Checked)
                filePath = sldasmFiles.Where(Function(s) Microsoft.VisualBasic.Left(Path.GetFileName(s), 2) <> "~$").ToArray
                If filePath IsNot Nothing AndAlso filePath.Length > 0 Then allDropFiles.AddRange(filePath)
                slddrwFiles = GetFiles(allFiles(idx), "*.slddrw", chkIncludeSubFolder.Checked)
                filePath = slddrwFiles.Where(Function(s) Microsoft.VisualBasic.Left(Path.GetFileName(s), 2) <> "~$").ToArray
                If filePath IsNot Nothing AndAlso filePath.Length > 0 Then allDropFiles.AddRange(filePath)

                ' An empty folder shows its own message and the loop goes on to the next dropped
                ' entry, so dropping several empty folders shows one message for each.
                If allDropFiles.Count = 0 Then
                    MessageBox.Show("対象ファイルが見つかりません", DlgTitle)
                    btnCreateCSVFile.Enabled = (lstFileVerHistory.Items.Count <> 0)
                    Continue For
                End If

                '登録済みファイルの重複除外
                Dim alFilePath As HashSet(Of String)
                ' The set is rebuilt for each dropped folder, so files added from entries earlier
                ' in the same drop are not added again.
                alFilePath = GetAlFilePath()

                Dim addFiles As List(Of ListViewItem)
                addFiles = New List(Of ListViewItem)

                For Each inFile In allDropFiles
                    If alFilePath.Contains(inFile) = False Then
                        addFiles.Add(AddFileData(inFile))
                    End If
                Next

                ' 一括追加を行う
                If addFiles.Count > 0 Then
                    lstFileVerHistory.Items.AddRange(addFiles.ToArray)
                End If

                If lstFileVerHistory.Items.Count <> 0 Then
                    btnCreateCSVFile.Enabled = True
                End If

            End If
        Next

    End Sub

    'ListViewのソート
    Private Sub lstFileVerHistory_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs)

        ' TryCast yields Nothing if a sorter of another type is installed.
        Dim lsv As ListViewColumnSorter = TryCast(lstFileVerHistory.ListViewItemSorter, ListViewColumnSorter)
        ' lsv is Nothing unless CheckFileVersionForm_Load has installed a ListViewColumnSorter, so
        ' that setup must stay in place.
        If e.Column = lsv.SortColumn Then
            ' クリックした列が現在の並び替え列である場合、ソート順を逆順にする
            ' （0:ソートなし、1:昇順ソート、2:降順ソート）
            lsv.Order = If(lsv.Order = SortOrder.Ascending,
                      SortOrder.Descending, SortOrder.Ascending)
        Else
            ' クリックした列が現在の並び替え列でない場合、昇順ソートにする
            lsv.SortColumn = e.Column
            ' A newly clicked column always starts in ascending order. Clicking the same column
            ' again switches between ascending and descending.
            lsv.Order = SortOrder.Ascending
        End If

        ' ソートを行う
        lstFileVerHistory.Sort()
    End Sub
End Class
