Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet

''' <summary>Page Setup: the page orientation of the first worksheet. OK sets it, Cancel leaves it.</summary>
Public Class frmPrintSetup
    Inherits Form

    Friend WithEvents optPortrait As New RadioButton With {.Text = "Portrait", .Location = New Point(20, 15)}
    Friend WithEvents optLandscape As New RadioButton With {.Text = "Landscape", .Location = New Point(20, 40)}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(20, 75)}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(110, 75)}
    ''' <summary>
    ''' Sheet is set only in LoadandConnect, and btnOK_Click writes through it, so LoadandConnect
    ''' must run before the dialog is shown or OK will find Sheet empty.
    ''' </summary>
    Private Sheet As Worksheet

    Public Sub New()
        Text = "Page Setup"
        ClientSize = New Size(210, 110)
        Controls.AddRange({optPortrait, optLandscape, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The radio buttons are set from the first worksheet's current orientation so the dialog opens
    ''' on the setting in force. Portrait is checked whenever Landscape is not, so exactly one is
    ''' checked.
    ''' </summary>
    Public Sub LoadandConnect(ByVal ctl As SpreadsheetControl)
        Sheet = ctl.Document.Worksheets(0)
        optLandscape.Checked = Sheet.ActiveView.Orientation = PageOrientation.Landscape
        optPortrait.Checked = Not optLandscape.Checked
    End Sub

    ''' <summary>
    ''' The button's DialogResult closes the dialog, and this handler first writes the choice back.
    ''' Cancel has no handler, so the orientation stays as it was.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Sheet.ActiveView.Orientation = If(optLandscape.Checked, PageOrientation.Landscape, PageOrientation.Portrait)
    End Sub

End Class
