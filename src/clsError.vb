' Shows an exception in a modal winError dialog, moving the call onto the application's dispatcher
' thread when it comes from another thread, so any thread can report errors the same way.
Imports System.Windows
Imports System.Threading

Public Class clsError
    Delegate Sub ErrorDelegate(ByVal ex As Exception)
    Private Shared except As Exception

    Friend Shared Sub ShowError(ByVal ex As Exception)
        If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
            DisplayError(ex)
        Else
            Dim del As ErrorDelegate = AddressOf DisplayError
            ' Invoke is synchronous, so the calling thread waits until the dialog is closed.
            System.Windows.Application.Current.Dispatcher.Invoke(del, ex)
        End If

    End Sub


    Friend Shared Sub ShowError(ByVal Message As String)

        ShowError(New ApplicationException(vbLf & Message))

    End Sub

    Private Shared Sub DisplayError(ByVal ex As Exception)
        Dim winErr As New winError(ex)
        winErr.ShowDialog()
    End Sub

End Class
