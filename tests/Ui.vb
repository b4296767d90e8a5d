Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the modal dialogs that a step opens, as a user would: each message box is read and closed,
''' a file dialog gets the path typed into "File name:", the folder dialog gets it as its SelectedPath
''' (Mono's folder tree did not select a path set on it here), then OK.
''' </summary>
Module Ui
    Function Run(action As Action, Optional path As String = Nothing) As List(Of String)
        Dim messages As New List(Of String)
        Dim started = Date.Now
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form).Where(Function(o) o.Visible).ToArray()
                    If f.GetType().Name = "MessageBoxForm" Then
                        messages.Add(f.Text & ": " & f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                        f.Close()
                    ElseIf f.GetType().Name = "DialogForm" Then
                        If (Date.Now - started).TotalSeconds > 20 Then f.Close() Else Answer(f, path)
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return messages
    End Function

    Private Sub Answer(dialog As Form, path As String)
        Dim controls = All(dialog)
        Dim owner = dialog.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)
        If TypeOf owner Is FolderBrowserDialog Then
            CType(owner, FolderBrowserDialog).SelectedPath = path
        Else
            Dim label = controls.First(Function(c) c.Text = "File name:")
            controls.OfType(Of ComboBox).OrderBy(Function(c) Math.Abs(c.Top - label.Top)).First().Text = path
        End If
        controls.OfType(Of Button).First(Function(b) {"OK", "Open", "Save"}.Contains(b.Text)).PerformClick()
    End Sub

    Private Function All(parent As Control) As List(Of Control)
        Dim list As New List(Of Control)
        For Each c As Control In parent.Controls
            list.Add(c)
            list.AddRange(All(c))
        Next
        Return list
    End Function
End Module
