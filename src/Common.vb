''' <summary>The report in the sheet and the program's own helpers, shared by the whole program.</summary>
Public Module Common

    Public RptSQL As String = ""
    Public RptConn As String = ""
    Public RptTitle As String = ""

    ''' <summary>The folder of the running program, without a closing separator.</summary>
    Public Function AppPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
    End Function

    ''' <summary>Opens the file with the program registered for its type; on Unix that is xdg-open's choice.</summary>
    Public Sub LaunchApp(ByVal strPath As String)
        Try
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                Process.Start(New ProcessStartInfo("xdg-open", """" & strPath.Replace("\"c, IO.Path.DirectorySeparatorChar) & """") With {.UseShellExecute = False})
            Else
                Process.Start(strPath)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & vbCrLf & strPath, "Launch Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Module
