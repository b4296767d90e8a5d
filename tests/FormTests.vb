Imports System.IO
Imports System.Reflection
Imports System.Text
Imports SolidWorks.Interop.sldworks
Imports ZenleTix

''' <summary>
''' What the dialog does, through CheckFileVersionForm as the add-in creates it, with the SldWorks
''' stand-in, on files that each test makes.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' Ui.Run records a message as caption, colon and text, so the form's messages start with this
    ''' caption.
    ''' </summary>
    Private Const Title As String = "ファイル保存バージョン確認ツール: "
    ''' <summary>
    ''' Each test instance gets its own random temp folder, and Dispose deletes it with everything
    ''' in it.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Setup.ini beside the add-in assembly is where the form keeps dirFlag. Deleting it before and
    ''' after each test means every test opens with the subfolder box unchecked.
    ''' </summary>
    Private ReadOnly ini As String = Path.Combine(Path.GetDirectoryName(GetType(SwAddin).Assembly.Location), "Setup.ini")
    Private form As CheckFileVersionForm

    Public Sub New()
        Directory.CreateDirectory(root)
        File.Delete(ini)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form?.Dispose()
        Directory.Delete(root, True)
        File.Delete(ini)
    End Sub

    ''' <summary>
    ''' Show is non-modal, so the test can reach the controls and raise their events. The field
    ''' keeps the form so that Dispose can close it.
    ''' </summary>
    Private Function Open() As CheckFileVersionForm
        form = New CheckFileVersionForm(New SldWorks("33.1.0"))
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' SldWorks.VersionHistory reads the file's own lines, so the file's text is its save history.
    ''' The default is one entry, which is listed as SOLIDWORKS 2022.
    ''' </summary>
    Private Function Make(name As String, Optional history As String = "15000[2022/45]") As String
        Dim file = Path.Combine(root, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, history)
        Return file
    End Function

    ''' <summary>A link to a file that is gone: it is listed, and reading its history fails.</summary>
    Private Function Gone() As String
        Dim link = Path.Combine(root, "gone.sldprt")
        ' The ln symlink points at a path that does not exist. A folder listing still returns it,
        ' but reading its lines throws. This helper needs ln on the machine.
        Process.Start("ln", "-s """ & Path.Combine(root, "nothing") & """ """ & link & """").WaitForExit()
        Return link
    End Function

    Private Function Click(button As String, Optional answer As String = Nothing) As List(Of String)
        ' The click runs inside Ui.Run, so any file or folder dialog it opens gets answer as its
        ' path. The message texts are returned.
        Return Ui.Run(Sub() CType(form.Controls(button), Button).PerformClick(), answer)
    End Function

    Private Function SubFolders() As CheckBox
        Return CType(form.Controls("chkIncludeSubFolder"), CheckBox)
    End Function

    Private Function List() As ListView
        Return CType(form.Controls("lstFileVerHistory"), ListView)
    End Function

    Private Function Rows() As String()()
        ' Each row is its subitem texts in column order: file name, folder, version.
        Return List.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray()).ToArray()
    End Function

    Private Function Names() As String()
        Return Rows.Select(Function(r) r(0)).ToArray()
    End Function

    Private Sub Raise(handler As String, args As EventArgs)
        ' ListView's protected On* methods are invoked by reflection to raise the event as the
        ' control would, so the form's own handlers run.
        List.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(List, {args})
    End Sub

    Private Sub Drop(ParamArray paths As String())
        Raise("OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, paths), 0, 0, 0, DragDropEffects.All, DragDropEffects.All))
    End Sub

    <Fact>
    Public Sub SubfolderSettingLastsToTheNextOpening()
        Open()
        Assert.False(SubFolders.Checked)
        SubFolders.Checked = True
        Click("btnToolExit")
        ' The exit button saves the checkbox as dirFlag in Setup.ini, and the next Open reads it
        ' back.
        Assert.Contains("dirFlag=True", File.ReadAllLines(ini))

        Open()
        Assert.True(SubFolders.Checked)
        SubFolders.Checked = False
        Click("btnToolExit")
        Assert.Contains("dirFlag=False", File.ReadAllLines(ini))
    End Sub

    <Fact>
    Public Sub PickedFileIsListedOnceWithItsVersion()
        Dim part = Make("a.sldprt")
        Open()
        Click("btnAddFile", part)
        Click("btnAddFile", part)
        ' Picking the same file twice leaves one row.
        Assert.Equal({"a.sldprt", root, "SOLIDWORKS 2022"}, Assert.Single(Rows))

        ' A name starting with ~$ is refused with one message, and the list keeps its single row.
        Assert.Equal(Title & "一時ファイルは選択できません", Assert.Single(Click("btnAddFile", Make("~$a.sldprt"))))
        Assert.Single(Rows)
    End Sub

    <Fact>
    Public Sub FolderIsScannedWithAndWithoutSubfolders()
        ' Of these five files, only the .sldprt, .slddrw and .sldasm ones not starting with ~$ are
        ' taken. b is found only once subfolders are included.
        Make("a.sldprt") : Make("c.slddrw") : Make("~$t.sldprt") : Make("x.txt") : Make(Path.Combine("sub", "b.sldasm"))
        Open()
        Click("btnAddFolder", root)
        Assert.Equal({"a.sldprt", "c.slddrw"}, Names)

        SubFolders.Checked = True
        Click("btnAddFolder", root)
        ' The expected order places b, from the subfolder, between a and c.
        Assert.Equal({"a.sldprt", "b.sldasm", "c.slddrw"}, Names)

        Dim empty = Directory.CreateDirectory(Path.Combine(root, "empty")).FullName
        Assert.Equal(Title & "対象ファイルが見つかりません", Assert.Single(Click("btnAddFolder", empty)))
        ' An empty folder gives one message, and the CSV button stays enabled.
        Assert.True(form.Controls("btnCreateCSVFile").Enabled)
    End Sub

    <Fact>
    Public Sub DroppedFilesAndFoldersAreListedOnce()
        Dim part = Make("a.sldprt")
        Make(Path.Combine("sub", "b.sldasm"))
        Open()
        ' In these drops notes.txt is ignored, the repeated part is not added twice, and the root
        ' without subfolders adds nothing new.
        Drop(part, Make("notes.txt"))
        Drop(part)
        Drop(root)
        Assert.Equal({"a.sldprt"}, Names)

        SubFolders.Checked = True
        Drop(root)
        Assert.Equal({"a.sldprt", "b.sldasm"}, Names)

        Dim one = Path.GetDirectoryName(Make(Path.Combine("one", "c.slddrw")))
        Dim two = Path.GetDirectoryName(Make(Path.Combine("two", "d.sldprt")))
        Drop(Make("e.sldprt"), one, two)
        Assert.Equal({"a.sldprt", "b.sldasm", "c.slddrw", "d.sldprt", "e.sldprt"}, Names)

        Dim empty = Directory.CreateDirectory(Path.Combine(root, "empty")).FullName
        ' The empty folder's message does not stop the file in the same drop from being added.
        Assert.Equal(Title & "対象ファイルが見つかりません", Assert.Single(Ui.Run(Sub() Drop(empty, Make("f.sldprt")))))
        Assert.Equal("f.sldprt", Names.Last)
        Assert.True(form.Controls("btnCreateCSVFile").Enabled)
    End Sub

    <Fact>
    Public Sub ColumnClickSortsAndASecondClickReverses()
        Open()
        Drop(Make(Path.Combine("f1", "c.sldprt")), Make(Path.Combine("f2", "b.sldprt")), Make(Path.Combine("f3", "a.sldprt")))
        ' Column 1 holds the folders, f1 < f2 < f3, so the names come out c, b, a. The second
        ' click reverses that order.
        Raise("OnColumnClick", New ColumnClickEventArgs(1))
        Assert.Equal({"c.sldprt", "b.sldprt", "a.sldprt"}, Names)
        Raise("OnColumnClick", New ColumnClickEventArgs(1))
        Assert.Equal({"a.sldprt", "b.sldprt", "c.sldprt"}, Names)
    End Sub

    <Fact>
    Public Sub CsvIsUtf8WithoutBomAndQuotesFields()
        Open()
        ' With an empty list the CSV button shows a message instead of a save dialog.
        Assert.Equal(Title & "対象ファイルが見つかりません", Assert.Single(Click("btnCreateCSVFile")))

        Drop(Make("x,""y"".sldprt"))
        Dim csv = Path.Combine(root, "list.csv")
        Assert.Equal(Title & "CSVファイルへ出力しました。", Assert.Single(Click("btnCreateCSVFile", csv)))
        ' The field holding a comma is quoted and its inner quotes are doubled. The folder and
        ' version fields are written bare, and every line ends with Environment.NewLine.
        Dim expected = "ファイル名,フォルダ名,最終保存バージョン" & Environment.NewLine &
                       """x,""""y"""".sldprt""," & root & ",SOLIDWORKS 2022" & Environment.NewLine
        ' Encoding.UTF8.GetBytes writes no byte-order mark, so the byte comparison also proves the
        ' file has none.
        Assert.Equal(Encoding.UTF8.GetBytes(expected), File.ReadAllBytes(csv))
    End Sub

    <Fact>
    Public Sub VersionShownIsTheLastEntrysLabel()
        Open()
        ' a's file has two entries and shows the label of the last one, 15000. The other files
        ' cover a later version, an older one, a non-numeric code, an empty history, which shows
        ' an empty cell, and the missing link.
        Drop(Make("a.sldprt", "18000[2024/300]" & vbLf & "15000[2022/45,2022/120]"), Make("b.sldprt", "19000[2025/1]"),
             Make("c.sldprt", "16500[2023/1]"), Make("d.sldprt", "abc[2023/1]"), Make("e.sldprt", ""), Gone())
        Assert.Equal({"SOLIDWORKS 2022", "将来のバージョン", "古いバージョン", "不明なバージョン", "", "履歴なし"}, Rows.Select(Function(r) r(2)))
    End Sub
End Class
