' Shows details of an exception passed to the constructor: product name, version, local time, OS
' and a shortened exception text. The user either closes the window or sends the details by email.
' The email handler reads its values back from the text boxes that Loaded filled, so it depends on
' Loaded having run first.
Imports System.Text
Imports System.Windows

Public Class winError
    Private m_Ex As Exception
    Public Sub New(ex As Exception)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Ex = ex
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub winError_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = My.Application.Info
        txtProgram.Text = Info.ProductName
        txtVersion.Text = $"{Info.Version.Major}.{Info.Version.Minor}.{Info.Version.Build}"
        Info = Nothing
        txtTime.Text = Now.ToShortDateString & " " & Now.ToLongTimeString
        txtOS.Text = My.Computer.Info.OSFullName
        txtError.Text = FilterErrorText(m_Ex.ToString)
    End Sub

    Private Function FilterErrorText(ErrorText As String) As String
        ' Splitting on CR leaves each later line starting with its LF, so the joined result keeps
        ' line breaks as LF only.
        Dim lines As String() = ErrorText.Split(Convert.ToChar(vbCr))
        Dim sb As New StringBuilder
        ' The first line carries the exception type and message, and it is kept even though it has
        ' no ".vb:" location.
        sb.Append(lines(0))
        For Each line As String In lines
            If line.Contains(".vb:") Then
                sb.Append(line)
            End If
        Next

        Return sb.ToString
    End Function

    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click
        Try

            Dim address As String = "support@errorreports.example"
            Dim subject As String = $"Error in {txtProgram.Text}"
            ' %0D%0A is the URL-encoded CRLF that a mailto body needs for line breaks, so the LF
            ' breaks kept by FilterErrorText are converted to it.
            Dim body As String = $"{txtProgram.Text} ver. {txtVersion.Text}%0D%0ATime: {txtTime.Text}%0D%0AOS: {txtOS.Text}%0D%0A%0D%0A{txtError.Text.Replace(vbLf, "%0D%0A")}"
            Process.Start($"mailto:{address}?subject={subject}&body={body}")
        Catch ex As Exception
            MessageBox.Show("Unable to create email")
        Finally
            ' Finally closes the window whether or not the mail client could be started.
            Me.Close()
        End Try
    End Sub
End Class
