<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CheckFileVersionForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnToolExit = New ZenleTix.ButtonEx()
        Me.chkIncludeSubFolder = New ZenleTix.CheckBoxEx()
        Me.btnAddFile = New ZenleTix.ButtonEx()
        Me.btnAddFolder = New ZenleTix.ButtonEx()
        Me.btnCreateCSVFile = New ZenleTix.ButtonEx()
        Me.lstFileVerHistory = New System.Windows.Forms.ListView()
        Me.ファイル名 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.フォルダ = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.バージョン = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SuspendLayout()
        '
        'btnToolExit
        '
        Me.btnToolExit.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.btnToolExit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnToolExit.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnToolExit.Location = New System.Drawing.Point(581, 293)
        Me.btnToolExit.Name = "btnToolExit"
        Me.btnToolExit.Size = New System.Drawing.Size(111, 30)
        Me.btnToolExit.TabIndex = 5
        Me.btnToolExit.Text = "閉じる"
        Me.btnToolExit.UseVisualStyleBackColor = True
        '
        'chkIncludeSubFolder
        '
        Me.chkIncludeSubFolder.AutoSize = True
        Me.chkIncludeSubFolder.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.chkIncludeSubFolder.Location = New System.Drawing.Point(581, 84)
        Me.chkIncludeSubFolder.Name = "chkIncludeSubFolder"
        Me.chkIncludeSubFolder.Size = New System.Drawing.Size(121, 21)
        Me.chkIncludeSubFolder.TabIndex = 3
        Me.chkIncludeSubFolder.Text = "サブフォルダを含む"
        Me.chkIncludeSubFolder.UseVisualStyleBackColor = True
        '
        'btnAddFile
        '
        Me.btnAddFile.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.btnAddFile.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAddFile.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnAddFile.Location = New System.Drawing.Point(581, 12)
        Me.btnAddFile.Name = "btnAddFile"
        Me.btnAddFile.Size = New System.Drawing.Size(111, 30)
        Me.btnAddFile.TabIndex = 1
        Me.btnAddFile.Text = "ファイル選択"
        Me.btnAddFile.UseVisualStyleBackColor = True
        '
        'btnAddFolder
        '
        Me.btnAddFolder.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.btnAddFolder.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAddFolder.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnAddFolder.Location = New System.Drawing.Point(581, 48)
        Me.btnAddFolder.Name = "btnAddFolder"
        Me.btnAddFolder.Size = New System.Drawing.Size(111, 30)
        Me.btnAddFolder.TabIndex = 2
        Me.btnAddFolder.Text = "フォルダ選択"
        Me.btnAddFolder.UseVisualStyleBackColor = True
        '
        'btnCreateCSVFile
        '
        Me.btnCreateCSVFile.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.btnCreateCSVFile.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCreateCSVFile.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnCreateCSVFile.Location = New System.Drawing.Point(581, 173)
        Me.btnCreateCSVFile.Name = "btnCreateCSVFile"
        Me.btnCreateCSVFile.Size = New System.Drawing.Size(111, 30)
        Me.btnCreateCSVFile.TabIndex = 4
        Me.btnCreateCSVFile.Text = "CSV出力"
        Me.btnCreateCSVFile.UseVisualStyleBackColor = True
        '
        'lstFileVerHistory
        '
        Me.lstFileVerHistory.AllowDrop = True
        Me.lstFileVerHistory.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ファイル名, Me.フォルダ, Me.バージョン})
        Me.lstFileVerHistory.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lstFileVerHistory.HideSelection = False
        Me.lstFileVerHistory.Location = New System.Drawing.Point(12, 12)
        Me.lstFileVerHistory.Name = "lstFileVerHistory"
        Me.lstFileVerHistory.Size = New System.Drawing.Size(563, 312)
        Me.lstFileVerHistory.TabIndex = 0
        Me.lstFileVerHistory.UseCompatibleStateImageBehavior = False
        Me.lstFileVerHistory.View = System.Windows.Forms.View.Details
        '
        'ファイル名
        '
        Me.ファイル名.Text = "ファイル名"
        Me.ファイル名.Width = 140
        '
        'フォルダ
        '
        Me.フォルダ.Text = "フォルダ"
        Me.フォルダ.Width = 284
        '
        'バージョン
        '
        Me.バージョン.Text = "バージョン"
        Me.バージョン.Width = 129
        '
        'CheckFileVersionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(704, 335)
        Me.Controls.Add(Me.lstFileVerHistory)
        Me.Controls.Add(Me.btnCreateCSVFile)
        Me.Controls.Add(Me.btnAddFile)
        Me.Controls.Add(Me.btnAddFolder)
        Me.Controls.Add(Me.chkIncludeSubFolder)
        Me.Controls.Add(Me.btnToolExit)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CheckFileVersionForm"
        Me.ShowIcon = False
        Me.Text = "ファイル保存バージョン確認ツール"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lstFileVerHistory As System.Windows.Forms.ListView
    Friend WithEvents ファイル名 As System.Windows.Forms.ColumnHeader
    Friend WithEvents フォルダ As System.Windows.Forms.ColumnHeader
    Friend WithEvents バージョン As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnToolExit As ButtonEx
    Friend WithEvents chkIncludeSubFolder As CheckBoxEx
    Friend WithEvents btnAddFile As ButtonEx
    Friend WithEvents btnAddFolder As ButtonEx
    Friend WithEvents btnCreateCSVFile As ButtonEx
End Class
