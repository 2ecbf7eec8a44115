' Collects, for one name variant in a collection XML document, every dvd that credits that person
' as an actor or crew member, and fills the lists other code reads. Analyze picks the variant and
' builds its full name and hash. It then selects matching dvd nodes with XPath and walks each
' dvd's actor and credit entries to fill the title, profile, role and alias lists. FixTitle and
' AddToTitleList group the counted dvds under sorted title keys, and ProfileCount merges the cast
' and crew dvd ids. Analyze only appends, so calling it twice on one instance adds to the earlier
' results.
Imports System.Globalization
Imports System.Xml

Public Class clsAnalyzer

    ''' <summary>
    ''' Credited names on matching entries that differ from FullName, plus the name parts of entries
    ''' matched through creditedas.
    ''' </summary>
    Public AliasList As New Generic.List(Of String)
    ''' <summary>
    ''' Ids of dvds with a counted actor entry, each id listed once.
    ''' </summary>
    Public CastProfiles As New Generic.List(Of String)
    ''' <summary>
    ''' Title-cased original titles of dvds with a counted actor entry, without duplicates.
    ''' </summary>
    Public CastTitles As New Generic.List(Of String)
    Public CrewProfiles As New Generic.List(Of String)
    ''' <summary>
    ''' Maps a crew role name to the number of dvds carrying at least one counted credit with that
    ''' role.
    ''' </summary>
    Public CrewRoles As New Generic.SortedList(Of String, Integer)
    Public CrewTitles As New Generic.List(Of String)
    ''' <summary>
    ''' Maps a title key from AddToTitleList to the dvd nodes sharing that key; SortedList keeps the
    ''' keys ordered.
    ''' </summary>
    Public TitleList As New Generic.SortedList(Of String, Generic.List(Of XmlNode))

    Private _FirstName As String
    Private _FullName As String
    Private _Hash As String
    Private _LastName As String
    Private _MiddleName As String

    Public Property FirstName As String
        Get
            Return _FirstName
        End Get
        Set(value As String)
            _FirstName = value
        End Set
    End Property

    Public Property FullName As String
        Get
            Return _FullName
        End Get
        Set(value As String)
            _FullName = value
        End Set
    End Property

    Public Property Hash As String
        Get
            Return _Hash
        End Get
        Set(value As String)
            _Hash = value
        End Set
    End Property

    Public Property LastName As String
        Get
            Return _LastName
        End Get
        Set(value As String)
            _LastName = value
        End Set
    End Property

    Public Property MiddleName As String
        Get
            Return _MiddleName
        End Get
        Set(value As String)
            _MiddleName = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read: the number of distinct dvd ids across CastProfiles and CrewProfiles.
    ''' </summary>
    Public ReadOnly Property ProfileCount As Integer
        Get
            Return GetTotalProfiles()
        End Get
    End Property

    ''' <summary>
    ''' Uses the creditsubtype attribute when present, and role otherwise. If neither exists, Att is
    ''' Nothing and the Value read throws. The error is then shown and an empty string is returned,
    ''' which Analyze counts as a role with an empty name.
    ''' </summary>
    Friend Shared Function GetCrewRole(CredNode As XmlNode) As String
        Try
            Dim Att As XmlAttribute
            Att = CredNode.Attributes("creditsubtype")
            If Att Is Nothing Then Att = CredNode.Attributes("role")
            Return Att.Value
        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function

    Private Sub AddToTitleList(pTitle As String, DVDNode As XmlNode)
        Try
            Dim NodeTitle = String.Empty
            ' With ObserveProductionYear on, dvds with equal titles but different years get
            ' separate keys. A title X with no productionyear node becomes "X | 0 ", with a
            ' trailing space.
            If clsSettings.ObserveProductionYear Then
                Dim ProdYear = "0"
                Dim ProdYNode = DVDNode.SelectSingleNode("productionyear")
                If ProdYNode IsNot Nothing Then
                    ProdYear = ProdYNode.InnerText
                End If
                NodeTitle = String.Format("{0} | {1} ", pTitle, ProdYear)
            Else
                NodeTitle = pTitle
            End If

            ' Dvds that map to the same key share one list.
            If TitleList.ContainsKey(NodeTitle) Then
                TitleList.Item(NodeTitle).Add(DVDNode)
            Else
                Dim Titles As New Generic.List(Of XmlNode)
                Titles.Add(DVDNode)
                TitleList.Add(NodeTitle, Titles)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' VariantIndex picks one of all variant elements in document order. An index past the end
    ''' gives Nothing, so the attribute read throws and control goes to the catch below.
    ''' </summary>
    Public Sub Analyze(Doc As XmlDocument, VariantIndex As Integer)

        Try
            Dim El As XmlElement = Doc.DocumentElement
            Dim VarNode As XmlNode
            VarNode = El.SelectNodes("//variant").Item(VariantIndex)

            FirstName = VarNode.Attributes("firstname").Value
            MiddleName = VarNode.Attributes("middlename").Value
            LastName = VarNode.Attributes("lastname").Value
            ' Double spaces collapse when the middle name is empty, and underscores become spaces.
            ' Example: first A, empty middle, last B gives "A  B" and then "A B".
            FullName = String.Format("{0} {1} {2}", FirstName, MiddleName, LastName).Replace("  ", " ").Replace("_", " ")
            ' The hash uses underscores instead: "A  B" becomes "A__B" and then "A_B".
            Hash = String.Format("{0} {1} {2}", FirstName, MiddleName, LastName).Replace(" ", "_").Replace("__", "_")

            ' Both values go through XPathLiteral, so names containing quotes or apostrophes still
            ' form valid XPath.
            Dim SearchHash = String.Format("@hash={0}", XPathLiteral(Hash))
            Dim SearchName = String.Format("@creditedas={0}", XPathLiteral(FullName))
            ' Union of the dvd ancestors of every actor or credit whose hash or creditedas
            ' matches. An XPath union returns each dvd once, in document order, even when several
            ' entries on it match.
            Dim DVDXpath As String = String.Format("//actor[{0}]/ancestor::dvd | //actor[{1}]/ancestor::dvd | ",
                                                   SearchHash, SearchName) + String.Format("//credit[{0}]/ancestor::dvd | " +
                                                   "//credit[{1}]/ancestor::dvd", SearchHash, SearchName)
            ' The same four tests relative to one dvd, selecting that dvd's matching actor and
            ' credit entries.
            Dim ChildXpath As String = String.Format("actors/actor[{0}] | actors/actor[{1}] | ", SearchHash, SearchName) +
                                                       String.Format("credits/credit[{0}] | credits/credit[{1}]", SearchHash, SearchName)

            Dim DVDNodes As XmlNodeList = El.SelectNodes(DVDXpath)
            For Each DVDNode As XmlNode In DVDNodes
                Dim DvdRoles As New Generic.List(Of String)
                Dim FoundRoles = 0
                ' Fixed en-US casing rules keep the title case independent of the machine culture;
                ' ToTitleCase leaves words that are entirely upper case as they are.
                Dim Info As TextInfo = New CultureInfo("en-US", False).TextInfo
                Dim NodeTitle As String = Info.ToTitleCase(DVDNode.SelectSingleNode("title").InnerText)
                Dim OrigTitle As String = Info.ToTitleCase(DVDNode.SelectSingleNode("originaltitle").InnerText)

                ' The original title is the one recorded and grouped; the local title is used only
                ' when originaltitle is empty.
                If OrigTitle = String.Empty Then OrigTitle = NodeTitle
                Dim DvdId As String = DVDNode.SelectSingleNode("id").InnerText
                Dim ChildNodes As XmlNodeList = DVDNode.SelectNodes(ChildXpath)
                For Each ChildNode As XmlNode In ChildNodes
                    Dim CountsAsRole As Boolean = False
                    Dim Att As XmlAttribute
                    Dim ChildNameAs As String = ChildNode.Attributes("creditedas").Value
                    ' An empty creditedas, or one equal to FullName, counts as this person. Any
                    ' other credited name is recorded as an alias and adds nothing to FoundRoles.
                    If ChildNameAs = String.Empty OrElse ChildNameAs = FullName Then
                        'Handle credit node
                        If ChildNode.Name = "credit" Then
                            Att = ChildNode.Attributes("filter")
                            ' A credit with no filter attribute counts. One whose filter holds
                            ' anything other than "true" is skipped entirely.
                            If Att Is Nothing OrElse Att.Value = "true" Then
                                CountsAsRole = True
                                If Not CrewTitles.Contains(OrigTitle) Then CrewTitles.Add(OrigTitle)
                                If Not CrewProfiles.Contains(DvdId) Then CrewProfiles.Add(DvdId)
                                Dim CrewRole As String = GetCrewRole(ChildNode)
                                ' DvdRoles holds the roles already counted for this dvd, so
                                ' CrewRoles counts titles per role rather than credits. Two
                                ' Director credits on one dvd add 1.
                                If Not DvdRoles.Contains(CrewRole) Then
                                    If CrewRoles.ContainsKey(CrewRole) Then
                                        CrewRoles.Item(CrewRole) = CrewRoles.Item(CrewRole) + 1
                                    Else
                                        CrewRoles.Add(CrewRole, 1)
                                    End If
                                    DvdRoles.Add(CrewRole)
                                End If
                            End If
                        Else
                            'Handle actor node
                            If clsCommon.DontExcludeCast Then
                                ' Actor entries count only while DontExcludeCast is set; otherwise
                                ' they neither fill the cast lists nor make the dvd count.
                                CountsAsRole = True
                                If Not CastTitles.Contains(OrigTitle) Then CastTitles.Add(OrigTitle)
                                If Not CastProfiles.Contains(DvdId) Then CastProfiles.Add(DvdId)
                            End If
                        End If


                        ' For a match on creditedas, the entry's own first, middle and last names
                        ' are kept as an alias. Unlike FullName, underscores in them are left in
                        ' place.
                        If ChildNameAs = FullName Then
                            Dim VarFirstName = ChildNode.Attributes("firstname").Value
                            Dim VarMiddleName = ChildNode.Attributes("middlename").Value
                            Dim VarLastName = ChildNode.Attributes("lastname").Value
                            Dim VarName = String.Format("{0} {1} {2}", VarFirstName, VarMiddleName, VarLastName).Replace("  ", " ")
                            If Not AliasList.Contains(VarName) Then AliasList.Add(VarName)
                        End If

                        If CountsAsRole Then FoundRoles += 1
                    Else
                        If Not AliasList.Contains(ChildNameAs) Then AliasList.Add(ChildNameAs)
                    End If
                Next

                ' Only dvds with at least one counted entry reach TitleList. A dvd whose matches
                ' were all filtered, excluded or aliases is left out, though it may still have
                ' added aliases.
                If FoundRoles > 0 Then
                    AddToTitleList(FixTitle(OrigTitle), DVDNode)
                End If
            Next

            ' Registers "cast" and each crew role found with False in the shared RoleDict. Keys
            ' already present keep their current value, so entries from earlier analyses are not
            ' reset.
            If CastTitles.Count > 0 Then
                If Not clsCommon.RoleDict.ContainsKey("cast") Then
                    clsCommon.RoleDict.Add("cast", False)
                End If
            End If

            For Each key As String In Me.CrewRoles.Keys
                If Not clsCommon.RoleDict.ContainsKey(key) Then
                    clsCommon.RoleDict.Add(key, False)
                End If
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a leading article to the end. Example: "The Example Title" splits into "The" and
    ''' "Example Title" and becomes "Example Title, The". Contains compares case-sensitively, so a
    ''' leading "the" is left alone.
    ''' </summary>
    Shared Function FixTitle(Title As String) As String
        Dim NewTitle As String = Title
        Try
            'DVD catalog article words
            Dim ArticleArray = New String() {"A", "An", "Das", "Der", "El", "La", "Le", "Les", "Los", "The"}
            Dim ArticleList = New Generic.List(Of String)(ArticleArray)
            ' Die counts as an article only when the DieAsArticle setting is on.
            If clsSettings.DieAsArticle Then
                ArticleList.Add("Die")
            End If

            'Move a leading article followed by a space to the end of the title.

            Dim chars = {" "c}
            ' Split with a count of 2 cuts at the first space only and keeps the rest of the title
            ' whole.
            Dim words As String() = Title.Split(chars, 2)
            Dim firstWord = words(0)

            If ArticleList.Contains(firstWord) Then
                NewTitle = String.Format("{0}, {1}", words(1), words(0))
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return NewTitle
    End Function

    ''' <summary>
    ''' Quotes a value as an XPath string literal, which has no escapes: in double quotes, in single
    ''' quotes when it holds a double quote, and as concat() of such pieces when it holds both.
    ''' </summary>
    Private Shared Function XPathLiteral(Value As String) As String
        ' Examples: ab becomes "ab", a"b becomes 'a"b', and a"b'c becomes concat("a", '"', "b'c"),
        ' with each double quote turned into its own single-quoted piece.
        If Not Value.Contains("""") Then Return String.Format("""{0}""", Value)
        If Not Value.Contains("'") Then Return String.Format("'{0}'", Value)
        Return String.Format("concat(""{0}"")", Value.Replace("""", """, '""', """))
    End Function

    ''' <summary>
    ''' Starts from the cast count and adds each crew id not already among the cast ids. Example:
    ''' cast ids 1, 2 and crew ids 2, 3 give 2 + 1 = 3.
    ''' </summary>
    Private Function GetTotalProfiles() As Integer
        Dim CombinedProfiles As Integer = Me.CastProfiles.Count
        For Each CProfile In Me.CrewProfiles
            If Not Me.CastProfiles.Contains(CProfile) Then CombinedProfiles += 1
        Next
        Return CombinedProfiles
    End Function

End Class
