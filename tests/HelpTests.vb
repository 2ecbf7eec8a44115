Imports System.IO
Imports System.Text
Imports Xunit

Public Class HelpTests

    <Fact>
    Public Sub TheProgramsFolderHoldsTheCompiledHelpWithItsPage()
        ' Help > Help starts CLTInfo.chm in the folder of the program's assembly; the test runner
        ' loads a shadow copy, so the folder is taken from where it was built.
        Dim folder As String = Path.GetDirectoryName(New Uri(GetType(clsAnalyzer).Assembly.CodeBase).LocalPath)
        Dim chm As String = Encoding.ASCII.GetString(File.ReadAllBytes(Path.Combine(folder, "CLTInfo.chm")))

        Assert.StartsWith("ITSF", chm)
        Assert.Contains("/CLTInfo.html", chm)
    End Sub

End Class
