Imports System.IO
Imports System.Reflection
Imports System.Windows

''' <summary>
''' About dialog that fills its text fields when loaded and opens clicked links outside the
''' application.
''' </summary>
Public Class winAbout

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub hlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs) Handles hlink.RequestNavigate
        Try
            ' Handled is set only after the start succeeds, so a failed launch skips it and goes
            ' to the shared error display instead.
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
            e.Handled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try

            ' The date is the assembly file's last write time on disk.
            Dim lastWrite As DateTime = New FileInfo(Assembly.GetExecutingAssembly.Location).LastWriteTime
            txtProgram.Text = My.Application.Info.ProductName
            Dim oVersion As Version = My.Application.Info.Version
            txtVersion.Text = $"Version {oVersion.Major}.{oVersion.Minor}.{oVersion.Build} {lastWrite.ToShortDateString}"
            oVersion = Nothing
            txtCopyright.Text = My.Application.Info.Copyright

            ' VB string equality treats Nothing as equal to String.Empty, so a Nothing result also
            ' counts as no newer release below.
            Dim NewVer As String = clsUpdate.CheckUpdate

            ' Empty means no newer release; both borders start collapsed, so just one is shown.
            If NewVer = String.Empty Then
                brdCurrent.Visibility = Visibility.Visible
            Else
                brdNewVersion.Visibility = Visibility.Visible
                txtNewVer.Text = $"Version {NewVer} is available."
            End If

        Catch ex As Exception
            ' If the update check throws, both borders stay collapsed, and the fields already set
            ' keep their values.
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
