''' <summary>
''' 国土交通省単価契約: shows the lines of one report with their Temp1 text so that name, spec,
''' unit and quantity can be set by hand before Temp1 is cleared. Edits go straight to gdtHead.
''' </summary>
Friend Class FormSpecial
    Inherits System.Windows.Forms.Form

    Private ReadOnly grdLines As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}
    Private ReadOnly cmdOk As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

    Friend Sub New()
        Me.Text = "国土交通省単価契約"
        Me.ClientSize = New System.Drawing.Size(720, 420)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Controls.Add(grdLines)
        Me.Controls.Add(cmdOk)
        Me.AcceptButton = cmdOk
    End Sub

    ''' <summary>Shows the lines (LineNo above 0) of the report reportId as a modal dialog.</summary>
    Friend Sub ShowReportLines(ByVal reportId As Integer)
        Dim dv As New DataView(ModuleDataBase.gdtHead, "ReportId=" & reportId & " AND LineNo>0", "ReportNo,LineNo", DataViewRowState.CurrentRows)
        grdLines.AutoGenerateColumns = False
        For Each sCol As String In {"hName", "hStand", "hUnit", "Quantity1", "Temp1"}
            grdLines.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = sCol, .HeaderText = sCol, .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        Next
        grdLines.DataSource = dv
        Me.ShowDialog()
    End Sub

End Class
