<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCheckMultipleBook
#Region "Windows フォーム デザイナーで生成されたコード "
	<System.Diagnostics.DebuggerNonUserCode()> Friend Sub New()
		MyBase.New()
		'この呼び出しは、Windows フォーム デザイナで必要です。
		InitializeComponent()
	End Sub
	'Form は、コンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows フォーム デザイナで必要です。
	Private components As System.ComponentModel.IContainer
	Friend ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents cmdOpenPDFViewer As System.Windows.Forms.Button
	Friend WithEvents GridLower As C1.Win.C1FlexGrid.C1FlexGrid
	Friend WithEvents GridHead As C1.Win.C1FlexGrid.C1FlexGrid
	Friend WithEvents _lbl_2 As System.Windows.Forms.Label
	Friend WithEvents _lbl_0 As System.Windows.Forms.Label
	Friend WithEvents _lbl_1 As System.Windows.Forms.Label
	Friend WithEvents lblHead As System.Windows.Forms.Label
	'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
	'Windows フォーム デザイナを使用して変更できます。  
	'コード エディタを使って変更しないでください。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdOpenPDFViewer = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GridLower = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.GridHead = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me._lbl_2 = New System.Windows.Forms.Label()
        Me._lbl_0 = New System.Windows.Forms.Label()
        Me._lbl_1 = New System.Windows.Forms.Label()
        Me.lblHead = New System.Windows.Forms.Label()
        CType(Me.GridLower, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridHead, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdOpenPDFViewer
        '
        Me.cmdOpenPDFViewer.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOpenPDFViewer.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOpenPDFViewer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOpenPDFViewer.Location = New System.Drawing.Point(12, 518)
        Me.cmdOpenPDFViewer.Name = "cmdOpenPDFViewer"
        Me.cmdOpenPDFViewer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOpenPDFViewer.Size = New System.Drawing.Size(210, 29)
        Me.cmdOpenPDFViewer.TabIndex = 2
        Me.cmdOpenPDFViewer.Text = "専用ビューアでPDF文書を表示する"
        Me.ToolTip1.SetToolTip(Me.cmdOpenPDFViewer, "AcrobatReaderなどのPDF文書表示ソフトで表示します。")
        Me.cmdOpenPDFViewer.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(543, 518)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(96, 29)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'GridLower
        '
        Me.GridLower.AllowEditing = False
        Me.GridLower.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.GridLower.AutoResize = True
        Me.GridLower.ColumnInfo = "4,0,0,0,0,90,Columns:"
        Me.GridLower.ExtendLastCol = True
        Me.GridLower.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Always
        Me.GridLower.Location = New System.Drawing.Point(14, 189)
        Me.GridLower.Name = "GridLower"
        Me.GridLower.Rows.Count = 1
        Me.GridLower.Rows.DefaultSize = 18
        Me.GridLower.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.GridLower.Size = New System.Drawing.Size(627, 294)
        Me.GridLower.TabIndex = 0
        '
        'GridHead
        '
        Me.GridHead.AllowEditing = False
        Me.GridHead.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.GridHead.AutoResize = True
        Me.GridHead.ColumnInfo = "4,0,0,0,0,90,Columns:"
        Me.GridHead.ExtendLastCol = True
        Me.GridHead.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Always
        Me.GridHead.Location = New System.Drawing.Point(14, 64)
        Me.GridHead.Name = "GridHead"
        Me.GridHead.Rows.Count = 1
        Me.GridHead.Rows.DefaultSize = 18
        Me.GridHead.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.GridHead.Size = New System.Drawing.Size(627, 92)
        Me.GridHead.TabIndex = 5
        '
        '_lbl_2
        '
        Me._lbl_2.AutoSize = True
        Me._lbl_2.BackColor = System.Drawing.SystemColors.Control
        Me._lbl_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._lbl_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._lbl_2.Location = New System.Drawing.Point(18, 490)
        Me._lbl_2.Name = "_lbl_2"
        Me._lbl_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lbl_2.Size = New System.Drawing.Size(471, 12)
        Me._lbl_2.TabIndex = 7
        Me._lbl_2.Text = "（※赤字で表示されている書類は書類番号が重複しているため、片方の内容しか解析できません。）"
        '
        '_lbl_0
        '
        Me._lbl_0.AutoSize = True
        Me._lbl_0.BackColor = System.Drawing.SystemColors.Control
        Me._lbl_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._lbl_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._lbl_0.Location = New System.Drawing.Point(14, 48)
        Me._lbl_0.Name = "_lbl_0"
        Me._lbl_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lbl_0.Size = New System.Drawing.Size(123, 12)
        Me._lbl_0.TabIndex = 6
        Me._lbl_0.Text = "取り込む内訳書の選択："
        '
        '_lbl_1
        '
        Me._lbl_1.AutoSize = True
        Me._lbl_1.BackColor = System.Drawing.SystemColors.Control
        Me._lbl_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._lbl_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._lbl_1.Location = New System.Drawing.Point(14, 172)
        Me._lbl_1.Name = "_lbl_1"
        Me._lbl_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lbl_1.Size = New System.Drawing.Size(553, 12)
        Me._lbl_1.TabIndex = 4
        Me._lbl_1.Text = "上表で選択した内訳書で使用している下位書類の選択： (赤字がなければ、すべて選択しても正常に取り込めます。)"
        '
        'lblHead
        '
        Me.lblHead.AutoSize = True
        Me.lblHead.BackColor = System.Drawing.SystemColors.Control
        Me.lblHead.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblHead.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblHead.Location = New System.Drawing.Point(14, 12)
        Me.lblHead.Name = "lblHead"
        Me.lblHead.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblHead.Size = New System.Drawing.Size(421, 24)
        Me.lblHead.TabIndex = 1
        Me.lblHead.Text = "解析した結果、複数の設計書が１つの PDF ファイルに記載されていることが分かりました。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "ページ番号と書類名を参考にして、取り込む書類を選択してください。"
        '
        'FormCheckMultipleBook
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(654, 555)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdOpenPDFViewer)
        Me.Controls.Add(Me.GridLower)
        Me.Controls.Add(Me.GridHead)
        Me.Controls.Add(Me._lbl_2)
        Me.Controls.Add(Me._lbl_0)
        Me.Controls.Add(Me._lbl_1)
        Me.Controls.Add(Me.lblHead)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Location = New System.Drawing.Point(13, 19)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormCheckMultipleBook"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "解析する設計書の選択"
        CType(Me.GridLower, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridHead, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
