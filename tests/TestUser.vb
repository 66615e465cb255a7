Imports System.Reflection
Imports DevExpress.XtraBars
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The control in a window, and a user who clicks its items and answers the dialogs they open.</summary>
Public Class TestUser
    Public ReadOnly Control As New Reports.ExcelReports
    ''' <summary>Each message box shown, as "caption: text".</summary>
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly window As New Form

    Public Sub New()
        window.Controls.Add(Control)
        window.Show()
    End Sub

    Public Sub Click(item As BarItem, Optional answers As String() = Nothing, Optional onForm As Action(Of Form) = Nothing)
        Run(AddressOf item.PerformClick, answers, onForm)
    End Sub

    ''' <summary>Runs act. Each file dialog gets the next answer (Nothing cancels), each message box is noted
    ''' and closed, any other form goes to onForm.</summary>
    Public Sub Run(act As Action, Optional answers As String() = Nothing, Optional onForm As Action(Of Form) = Nothing)
        Dim queue As New Queue(Of String)(If(answers, {}))
        Dim seen As New Dictionary(Of Form, Integer)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' Host windows are plain forms; each dialog is answered once, after it has settled.
                For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType() IsNot GetType(Form) AndAlso x.Visible).ToList()
                    seen(f) = If(seen.ContainsKey(f), seen(f) + 1, 1)
                    If seen(f) <> 3 Then Continue For
                    Select Case f.GetType.Name
                        Case "MessageBoxForm"
                            Messages.Add(f.Text & ": " & Field(f, "msgbox_text").ToString)
                            f.Close()
                        Case "DialogForm" ' a file dialog
                            Dim answer = queue.Dequeue()
                            If answer Is Nothing Then
                                CType(f.CancelButton, Button).PerformClick()
                            Else
                                CType(Field(Field(f, "owner"), "fileNameComboBox"), ComboBox).Text = answer
                                CType(f.AcceptButton, Button).PerformClick()
                            End If
                        Case Else
                            onForm(f)
                    End Select
                Next
            End Sub
        timer.Start()
        Try
            act()
        Finally
            timer.Dispose()
        End Try
    End Sub

    ''' <summary>Fills the first worksheet from its top left corner, a line a row, cells parted by "|".</summary>
    Public Sub Fill(ParamArray lines As String())
        For row = 0 To lines.Length - 1
            Dim cells = lines(row).Split("|"c)
            For column = 0 To cells.Length - 1
                Control.SS1.Document.Worksheets(0).Cells(row, column).Value = cells(column)
            Next
        Next
    End Sub

    Public Function Text(row As Integer, column As Integer) As String
        Return Control.SS1.Document.Worksheets(0).Cells(row, column).Value.ToString
    End Function

    Private Shared Function Field(target As Object, name As String) As Object
        Dim type = target.GetType()
        Do Until type.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance) IsNot Nothing
            type = type.BaseType
        Loop
        Return type.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    Public Shared Function TempFile(name As String) As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "reports-tests")
        IO.Directory.CreateDirectory(folder)
        Dim path = IO.Path.Combine(folder, name)
        IO.File.Delete(path)
        Return path
    End Function
End Class
