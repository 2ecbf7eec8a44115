' Shows a dialog listing the alternative names of a given item, each converted to title case under
' US English rules, beneath a header naming the item. The constructor stores the list and name,
' the Loaded handler fills the list, and OK closes the window.
Imports System.Globalization
Imports System.Windows

Public Class winAliases
    Private m_lstAliases As List(Of String)
    Private m_Name As String
    Private m_ti As TextInfo = New CultureInfo("en-US").TextInfo

    Public Sub New(Aliases As List(Of String), Name As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_lstAliases = Aliases
        m_Name = Name

    End Sub


    Private Sub winAliases_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            txtHeader.Text = $"Alternative names for {m_Name}"
            For Each aliasName As String In m_lstAliases
                ' ToTitleCase capitalises each word, so "new york" becomes "New York", but it
                ' leaves words that are entirely upper case unchanged.
                lstAliases.Items.Add(m_ti.ToTitleCase(aliasName))
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.Close()
    End Sub
End Class
