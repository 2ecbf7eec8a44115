Imports System.IO
Imports System.Xml
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs clsAnalyzer over tests/data/export.xml, which is lowercased and carries the hash attributes
''' as MainWindow leaves them: person 0 is John Smith (cast and crew on three discs), person 1 is
''' Mary Ann Jones (also credited as "mary brown", and once credited with her full name under other
''' name attributes).
''' </summary>
Public Class AnalyzerTests

    Public Sub New()
        ' As MainWindow.LoadFile and the settings' defaults leave them.
        clsCommon.RoleDict = New Dictionary(Of String, Boolean)
        clsCommon.DontExcludeCast = True
        clsSettings.DieAsArticle = False
        clsSettings.ObserveProductionYear = True
    End Sub

    Private Shared Function LoadExport() As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "export.xml"))
        Return doc
    End Function

    Private Shared Function Analyze(doc As XmlDocument, person As Integer) As clsAnalyzer
        Dim analyzer As New clsAnalyzer
        analyzer.Analyze(doc, person)
        Return analyzer
    End Function

    <Fact>
    Public Sub AnalyzeGivesEachPersonsStatisticsAndTitles()
        Dim doc As XmlDocument = LoadExport()
        Dim john As clsAnalyzer = Analyze(doc, 0)
        Dim mary As clsAnalyzer = Analyze(doc, 1)

        Assert.Equal("john smith", john.FullName)
        ' Two releases of The Matrix share one title; disc 0001 holds cast and crew and counts once.
        Assert.Equal({"Boot, Das | 1981 ", "Matrix, The | 1999 "}, john.TitleList.Keys)
        Assert.Equal(2, john.TitleList("Matrix, The | 1999 ").Count)
        Assert.Equal(3, john.ProfileCount)
        Assert.Equal({1, 2}, {john.CastTitles.Count, john.CastProfiles.Count})
        Assert.Equal({2, 3}, {john.CrewTitles.Count, john.CrewProfiles.Count})
        ' Three director credits on two discs count 2; the producer credit has only a role attribute.
        Assert.Equal({"director", "producer", "writer"}, john.CrewRoles.Keys)
        Assert.Equal({2, 1, 1}, john.CrewRoles.Values)
        Assert.Empty(john.AliasList)

        Assert.Equal("mary ann jones", mary.FullName)
        Assert.Equal({"Alien | 1979 ", "Boot, Das | 1981 "}, mary.TitleList.Keys)
        Assert.Equal(2, mary.ProfileCount)
        Assert.Equal({1, 1}, {mary.CastTitles.Count, mary.CastProfiles.Count})
        Assert.Equal({1, 1}, {mary.CrewTitles.Count, mary.CrewProfiles.Count})
        Assert.Equal({"writer"}, mary.CrewRoles.Keys)
        Assert.Equal({1}, mary.CrewRoles.Values)
        Assert.NotEmpty(mary.AliasList)
    End Sub

    <Fact>
    Public Sub ANameWithBothQuoteCharactersFindsItsCredits()
        ' Robert "Bob" O'Neil: his actor entry matches by hash, escaped as InsertHashName writes it,
        ' and his credit by its credited-as name.
        Dim doc As New XmlDocument
        doc.LoadXml("<cltinfo><variant firstname='robert &quot;bob&quot;' middlename='' lastname=""o'neil""/><dvd>" &
                    "<id>0009</id><title>alien</title><originaltitle></originaltitle><productionyear>1979</productionyear>" &
                    "<actors><actor creditedas='' role='ash' hash=""robert_&quot;bob&quot;_o'neil""/></actors>" &
                    "<credits><credit firstname='bob' middlename='' lastname=""o'neil"" creditedas=""robert &quot;bob&quot; o'neil"" creditsubtype='writer' hash='x'/></credits>" &
                    "</dvd></cltinfo>")

        Dim bob As clsAnalyzer = Analyze(doc, 0)

        Assert.Equal({"Alien | 1979 "}, bob.TitleList.Keys)
        Assert.Equal({"Alien"}, bob.CastTitles)
        Assert.Equal({"writer"}, bob.CrewRoles.Keys)
    End Sub

    <Fact>
    Public Sub FixTitleMovesALeadingArticleAndDieOnlyWhenSet()
        Assert.Equal("Matrix, The", clsAnalyzer.FixTitle("The Matrix"))
        Assert.Equal("the Matrix", clsAnalyzer.FixTitle("the Matrix"))
        Assert.Equal("Die Hard", clsAnalyzer.FixTitle("Die Hard"))
        clsSettings.DieAsArticle = True
        Assert.Equal("Hard, Die", clsAnalyzer.FixTitle("Die Hard"))
    End Sub

    <Fact>
    Public Sub TitleKeysLeaveOutTheYearWhenProductionYearIsNotObserved()
        clsSettings.ObserveProductionYear = False
        Assert.Equal({"Boot, Das", "Matrix, The"}, Analyze(LoadExport(), 0).TitleList.Keys)
    End Sub

    <Fact>
    Public Sub FilteredCreditsAndExcludedCastCountNothing()
        Dim doc As XmlDocument = LoadExport()
        ' As the Filter dialog leaves the document with only Director chosen.
        For Each credit As XmlElement In doc.SelectNodes("//credit")
            credit.SetAttribute("filter", If(credit.GetAttribute("creditsubtype") = "director", "true", "false"))
        Next
        clsCommon.DontExcludeCast = False

        Dim john As clsAnalyzer = Analyze(doc, 0)

        Assert.Equal({"Matrix, The | 1999 "}, john.TitleList.Keys)
        Assert.Equal({"director"}, john.CrewRoles.Keys)
        Assert.Equal({"The Matrix"}, john.CrewTitles)
        Assert.Empty(john.CastTitles)
        Assert.Empty(john.CastProfiles)
    End Sub

    <Fact>
    Public Sub OtherCreditedNamesAreAliasesAndOnlyTheFullNameCounts()
        Dim mary As clsAnalyzer = Analyze(LoadExport(), 1)

        ' Her actor entry on Alien is credited as "mary brown": an alias, not a cast title. Her
        ' credit there is credited as her full name under other name attributes: it counts, and
        ' its own name is an alias.
        Assert.Equal({"mary brown", "m. jones"}, mary.AliasList)
        Assert.Equal({"Das Boot"}, mary.CastTitles)
        Assert.Equal({"Alien"}, mary.CrewTitles)
    End Sub

    <Fact>
    Public Sub FoundRolesEnterRoleDictAndKeepAValueSetBefore()
        clsCommon.RoleDict("director") = True
        Dim doc As XmlDocument = LoadExport()
        Analyze(doc, 0)
        Analyze(doc, 1)

        Assert.Equal(4, clsCommon.RoleDict.Count)
        Assert.True(clsCommon.RoleDict("director"))
        Assert.False(clsCommon.RoleDict("cast"))
        Assert.False(clsCommon.RoleDict("producer"))
        Assert.False(clsCommon.RoleDict("writer"))
    End Sub

End Class
