''' <summary>
''' Interaction logic for App.xaml
''' </summary>
Partial Class Application
    Inherits System.Windows.Application

End Class
