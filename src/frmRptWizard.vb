''' <summary>The report wizard: a connection string and the report's SQL. OK leaves the SQL in Tag.</summary>
Public Class frmRptWizard
    Inherits Form

    Friend WithEvents txtConnection As New TextBox With {.Dock = DockStyle.Top}
    Friend WithEvents txtSQL As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Report Wizard"
        Size = New Size(520, 320)
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({btnCancel, btnOK})
        ' Docking starts with the last control in the collection, so the list runs in reverse. The
        ' buttons take the bottom, then the Connection label, its box and the SQL label stack down
        ' from the top, and txtSQL fills what is left.
        Controls.AddRange({txtSQL, New Label With {.Text = "SQL", .Dock = DockStyle.Top}, txtConnection,
                           New Label With {.Text = "Connection", .Dock = DockStyle.Top}, buttons})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Both boxes are filled for editing, but OK returns only the SQL.
    ''' </summary>
    Public Sub LoadSql(ByVal strSQL As String, ByVal strConn As String)
        txtSQL.Text = strSQL
        txtConnection.Text = strConn
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Only the SQL goes into Tag. An edited connection string stays in txtConnection.
        Tag = txtSQL.Text
    End Sub

End Class
