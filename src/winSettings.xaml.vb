' Settings dialog that loads clsSettings values into its controls when opened and writes them back
' only on OK. Moving the font slider resizes the dialog at once and raises FontSizeChanged, so a
' listener can preview the size before it is saved.
Imports System.Windows
Public Class winSettings
    Public Event FontSizeChanged(NewSize As Integer)

    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            chkDieArticle.IsChecked = clsSettings.DieAsArticle
            chkProdYear.IsChecked = clsSettings.ObserveProductionYear
            sldFontSize.Value = clsSettings.FontSize
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Try
            clsSettings.DieAsArticle = chkDieArticle.IsChecked
            clsSettings.ObserveProductionYear = chkProdYear.IsChecked
            ' The slider's fractional value is rounded to a whole size.
            clsSettings.FontSize = CInt(sldFontSize.Value)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        ' Set even when saving failed, after the error has been shown.
        Me.DialogResult = True
    End Sub

    Private Sub sldFontSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldFontSize.ValueChanged
        Try
            txtFontSize.Text = sldFontSize.Value.ToString
            Me.FontSize = sldFontSize.Value
            ' Raised on every slider move, including the one made when the dialog loads.
            RaiseEvent FontSizeChanged(CInt(Me.FontSize))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
