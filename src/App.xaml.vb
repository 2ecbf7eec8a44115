''' <summary>
''' Interaction logic for App.xaml
''' </summary>
Partial Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' The program assembly's name, version, copyright and folder, read through My.Application.Info.
    ''' </summary>
    Public ReadOnly Property Info As New ApplicationServices.AssemblyInfo(GetType(Application).Assembly)

End Class
