' Loads a lowercased credit-information XML export from a chosen file, the command line or the
' clipboard, stamps each actor and credit with a hash attribute built from its name parts, and
' runs a background analysis that builds one clsAnalyzer per variant node. File reading runs on
' m_FileLoadWorker and analysis on m_AnalyzeWorker, and their completion handlers on the UI thread
' chain the stages, so a document gets its hash attributes before its first analysis and the
' display is built only after an analysis ends. m_Doc and m_AnalyzerList carry the data between
' these stages. The result is shown as a statistics grid with one row per analyzed person and as a
' tree of people, titles, profiles and roles, with context menus that copy a UPC or open an IMDb
' search. The role filter marks each credit with a filter attribute and then re-runs the analysis.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml

Public Class MainWindow
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Dim m_AnalyzedTime As Date
    ' Held by the analysis worker, so a new analysis waits for an earlier one to end.
    Dim m_AnalyzeLock As New Object
    ''' <summary>
    ''' Filled by Analyze on the worker thread, one analyzer per variant node in document order, and
    ''' read by DisplayResult and DisplayStats on the UI thread once the worker has completed.
    ''' </summary>
    Dim m_AnalyzerList As List(Of clsAnalyzer)
    WithEvents m_AnalyzeWorker As BackgroundWorker
    ''' <summary>
    ''' The loaded document, lowercased before parsing; InsertHashName rewrites parts of it in
    ''' place, the filter dialog adds filter attributes to it, and every analysis reads it.
    ''' </summary>
    Dim m_Doc As XmlDocument
    WithEvents m_FileLoadWorker As BackgroundWorker
    ''' <summary>
    ''' Must be set before LoadFile is called; the file dialog and the command line both set it.
    ''' </summary>
    Dim m_FileName As String
    Dim m_LoadedTime As Date
    Dim m_StartTime As Date
    ''' <summary>
    ''' Title-casing uses fixed en-US rules, so displayed names and roles do not vary with the
    ''' user's culture.
    ''' </summary>
    Dim m_ti As TextInfo = New CultureInfo("en-US").TextInfo
    ''' <summary>
    ''' The "Credits" root of the result tree and its first item, which other methods reach as
    ''' tvResult.Items(0).
    ''' </summary>
    Dim m_ViewRoot As TreeViewItem
    ''' <summary>
    ''' Written by the file load worker and read on the UI thread after it completes; True means the
    ''' file could not be used.
    ''' </summary>
    Dim m_errFlag As Boolean = False

    ''' <summary>
    ''' Rebuilds each actors and credits list under a dvd element as text. Each actor or credit
    ''' child has its OuterXml edited to add a hash attribute, the edited strings are joined, and
    ''' the join replaces the parent's InnerXml. Children with any other name are not carried into
    ''' the rebuilt list. A child missing one of the three name attributes throws, and the error is
    ''' shown with the document left as processed so far.
    ''' </summary>
    Private Sub InsertHashName()
        Try
            ' The XPath finds actors lists under dvd elements at any depth of the document.
            Dim xList As XmlNodeList = m_Doc.SelectNodes("//dvd/actors")
            For Each xNode As XmlNode In xList
                Dim sb As New StringBuilder
                For Each xChild As XmlNode In xNode
                    If xChild.Name = "actor" Then

                        Dim firstname As String = xChild.Attributes("firstname").Value
                        Dim middlename As String = xChild.Attributes("middlename").Value
                        Dim lastname As String = xChild.Attributes("lastname").Value
                        ' Builds the hash from first, middle and last name. Spaces become
                        ' underscores, then one pass turns each "__" into "_". With an empty
                        ' middle name, "john", "", "smith" gives "john  smith", then
                        ' "john__smith", then "john_smith". Quotes and other markup characters in
                        ' a name are escaped, so the spliced attribute stays well-formed.
                        Dim hash As String = "hash = """ & System.Security.SecurityElement.Escape(String.Format("{0} {1} {2}", firstname, middlename, lastname).Replace(" ", "_").Replace("__", "_")) & """/>"

                        Dim strOriginal As String = xChild.OuterXml
                        ' The edit relies on the child being an empty element, whose OuterXml ends
                        ' in "/>", so the hash becomes its last attribute: an actor ending in
                        ' lastname="smith"/> ends in lastname="smith" hash = "john_smith"/>
                        ' afterwards.
                        Dim strModified As String = strOriginal.Replace("/>", hash)
                        sb.Append(strModified)
                    End If
                Next
                ' Setting InnerXml parses the text again, so the children are new nodes and any
                ' XmlNode held from before is no longer in the document.
                xNode.InnerXml = sb.ToString
            Next
            ' Credits get a hash built the same way as actors, so a crew entry and a cast entry
            ' for the same name parts carry the same hash for NameCheck.
            Dim xList2 As XmlNodeList = m_Doc.SelectNodes("//dvd/credits")
            For Each xNode As XmlNode In xList2
                Dim sb As New StringBuilder
                For Each xChild As XmlNode In xNode
                    If xChild.Name = "credit" Then

                        Dim firstname As String = xChild.Attributes("firstname").Value
                        Dim middlename As String = xChild.Attributes("middlename").Value
                        Dim lastname As String = xChild.Attributes("lastname").Value
                        Dim hash As String = "hash = """ & System.Security.SecurityElement.Escape(String.Format("{0} {1} {2}", firstname, middlename, lastname).Replace(" ", "_").Replace("__", "_")) & """/>"

                        Dim strOriginal As String = xChild.OuterXml
                        Dim strModified As String = strOriginal.Replace("/>", hash)
                        sb.Append(strModified)
                    End If
                Next
                xNode.InnerXml = sb.ToString
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the role dictionary, the cast flag, the menus and the tree, then starts the load
    ''' worker; everything after that runs from the worker's completion handler.
    ''' </summary>
    Private Sub LoadFile()
        Try
            ' A new dictionary replaces the old one, so the new load starts from an empty role
            ' dictionary.
            clsCommon.RoleDict = New Dictionary(Of String, Boolean)
            m_StartTime = Now
            mnuExpand.IsEnabled = False
            mnuCollaps.IsEnabled = False
            ' A newly loaded document starts with no role filter, so cast is included.
            clsCommon.DontExcludeCast = True
            mnuFilter.IsEnabled = False
            tvResult.Items.Clear()
            txtStatus.Text = "Loading ..."
            ' Each run gets a new worker. Assigning it to the WithEvents field moves the Handles
            ' bindings to it and detaches them from any earlier worker. An analysis still running
            ' is detached too, so its result is not shown for the file being loaded.
            m_AnalyzeWorker = Nothing
            m_FileLoadWorker = New BackgroundWorker
            m_FileLoadWorker.RunWorkerAsync()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub m_FileLoadWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_FileLoadWorker.DoWork
        Try
            ' Runs on a worker thread. m_errFlag carries the outcome to RunWorkerCompleted on the
            ' UI thread. A file that can't be read or loaded sets it, as a wrong format does.
            m_errFlag = False

            ' The file is read whole as text, using the system default encoding, so that it can be
            ' checked and lowercased before it is parsed.
            Dim temp As String = File.ReadAllText(m_FileName, System.Text.Encoding.Default)
            ' Lowercasing the whole text makes element names, attribute names and values
            ' lowercase. This is why later XPath queries, role matching and the "true" checks all
            ' use lowercase strings.
            Dim buf As String = temp.ToLower.Replace("\f", "")
            ' Without the export marker comment the file is rejected without an exception, and the
            ' completion handler shows the format message.
            If Not buf.Contains("<!-- credit information export") Then
                m_errFlag = True
                Exit Sub
            End If

            ' A rejected file leaves the previous document in place. If LoadXml throws here, m_Doc
            ' is left as an empty document and the flag is set.
            m_Doc = New XmlDocument
            m_Doc.LoadXml(buf)
        Catch ex As Exception
            m_errFlag = True
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. On success it adds the hash attributes before the analysis worker
    ''' starts, so the analysis always sees them. On failure it shows the format message and leaves
    ''' the menus disabled, as LoadFile set them.
    ''' </summary>
    Private Sub m_FileLoadWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_FileLoadWorker.RunWorkerCompleted
        Try
            If m_errFlag = False Then
                InsertHashName()

                m_LoadedTime = Now
                txtStatus.Text = "Analyzing ..."
                ' A new worker bound through WithEvents means only this run's completion updates
                ' the display.
                m_AnalyzeWorker = New BackgroundWorker
                m_AnalyzeWorker.RunWorkerAsync()
            Else
                MessageBox.Show("Input file has wrong format!" & vbNewLine &
                                "It must be created in CLTBoss" & vbNewLine &
                                "with 'Invelos XML Format' unchecked!", "CLTInfo", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On OK the chosen folder becomes the stored last path and loading starts. Cancel leaves
    ''' m_FileName and the current result unchanged.
    ''' </summary>
    Private Sub ShowFileDialog()
        Try
            txtStatus.Text = "Select a file that contains output from CLTBoss"
            Dim dlg As New OpenFileDialog
            dlg.Filter = "XML files (*.xml)|*.xml"
            dlg.FilterIndex = 0
            dlg.Title = "Load output from CLTBoss"
            dlg.InitialDirectory = clsSettings.LastPath
            If dlg.ShowDialog = True Then
                m_FileName = dlg.FileName
                clsSettings.LastPath = Path.GetDirectoryName(m_FileName)

                LoadFile()
            End If
            dlg = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Dim dlg As New winAbout
        dlg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Collapses every item in the tree, then reopens only the root so the list of people stays in
    ''' view.
    ''' </summary>
    Private Sub mnuCollaps_Click(sender As Object, e As RoutedEventArgs) Handles mnuCollaps.Click
        Try
            For Each tvi As TreeViewItem In tvResult.Items
                ExpandCollaps(tvi, False)
            Next

            Dim vroot As TreeViewItem = tvResult.Items(0)
            vroot.IsExpanded = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The tree is collapsed while every item is expanded, which spares layout work for each
    ''' change, and it is shown again once the recursion ends.
    ''' </summary>
    Private Sub mnuExpand_Click(sender As Object, e As RoutedEventArgs) Handles mnuExpand.Click
        Try
            tvResult.Visibility = Visibility.Collapsed
            For Each tvi As TreeViewItem In tvResult.Items
                ExpandCollaps(tvi, True)
            Next
            tvResult.Visibility = Visibility.Visible
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Offers each role key of clsCommon.RoleDict, title-cased, in the filter dialog. On OK it sets
    ''' DontExcludeCast, writes a filter attribute on every credit under each dvd, clears the tree
    ''' and starts a new analysis of the marked document. Cancel changes nothing.
    ''' </summary>
    Private Sub mnuFilter_Click(sender As Object, e As RoutedEventArgs) Handles mnuFilter.Click
        Dim dlg As New winFilter
        dlg.Owner = Me
        For Each role As String In clsCommon.RoleDict.Keys
            dlg.AddRole(m_ti.ToTitleCase(role))
        Next
        If dlg.ShowDialog Then
            ' Cast stays included when no role is chosen or when "Cast" is one of the chosen
            ' roles. Choosing only "Director" gives False; choosing nothing gives True.
            clsCommon.DontExcludeCast = (dlg.GetSelectedRoles.Count = 0) OrElse dlg.GetSelectedRoles.Contains("Cast")

            'set the 'filter' attribute of each credit
            Dim dvdnodes As XmlNodeList = m_Doc.DocumentElement.SelectNodes("/cltinfo/dvd | /collection/dvd")
            ' Both roots that Analyze accepts are matched.
            For Each dvdnode As XmlNode In dvdnodes
                Dim creditnodes As XmlNodeList = dvdnode.SelectNodes("credits/credit")
                For Each creditnode As XmlNode In creditnodes

                    ' With no role chosen, every credit is marked "true", so an empty choice means
                    ' no crew filter. Otherwise a credit is marked "true" only when a chosen role,
                    ' lowercased, equals its role.
                    Dim filter = "false"
                    If dlg.GetSelectedRoles.Count = 0 Then
                        filter = "true"
                    Else
                        ' The credit's role is taken as the analyzer takes it.
                        Dim creditrole As String = clsAnalyzer.GetCrewRole(creditnode)
                        For Each role As String In dlg.GetSelectedRoles
                            ' Chosen roles were title-cased for display, so they are lowercased
                            ' again to match the credit's role in the lowercased document.
                            If role.ToLower = creditrole Then
                                filter = "true"
                            End If
                        Next
                    End If

                    ' A filter attribute left by an earlier run is removed before the new one is
                    ' appended, so each credit carries only one.
                    If creditnode.Attributes.GetNamedItem("filter") IsNot Nothing Then
                        creditnode.Attributes.RemoveNamedItem("filter")
                    End If
                    Dim att As XmlAttribute = m_Doc.CreateAttribute("filter")
                    att.Value = filter
                    creditnode.Attributes.Append(att)

                Next
            Next

            ' The old tree is cleared now, and the new one is built when the analysis worker
            ' completes.
            tvResult.Items.Clear()
            txtStatus.Text = "Re-analyzing ..."
            m_AnalyzeWorker = New BackgroundWorker
            m_AnalyzeWorker.RunWorkerAsync()
        End If

    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click
        Try
            ' The help file is opened by the shell from the application folder; if it cannot be
            ' opened, the error is shown.
            System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\CLTInfo.chm")
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click
        ShowFileDialog()
    End Sub

    ''' <summary>
    ''' Handles both paste menu items and, through MainWindow_PreviewKeyUp, Ctrl+V. Unlike a file
    ''' load, it parses on the UI thread, does not check for the export marker, and adds the hash
    ''' attributes before the analysis starts.
    ''' </summary>
    Private Sub mnuPaste_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPaste.Click, mnuPaste.Click
        Try
            mnuExpand.IsEnabled = False
            mnuCollaps.IsEnabled = False
            mnuFilter.IsEnabled = False
            clsCommon.RoleDict = New Dictionary(Of String, Boolean)
            tvResult.Items.Clear()
            ' m_Doc is replaced before parsing, so a failed paste leaves an empty document and a
            ' cleared tree.
            m_Doc = New XmlDocument
            ' The clipboard text is lowercased whole, as a file load does. If the clipboard holds
            ' no text, CStr gives Nothing and ToLower throws; that error goes to the general
            ' handler.
            m_Doc.LoadXml(CStr(Clipboard.GetData(DataFormats.Text)).ToLower)

            InsertHashName()

            txtStatus.Text = "Analyzing ..."
            m_AnalyzeWorker = New BackgroundWorker
            m_AnalyzeWorker.RunWorkerAsync()
        Catch xex As XmlException
            clsError.ShowError(String.Format("Robin says:{0}The pasted data does not appear to be a valid XML document.", vbLf))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Font size changes are applied while the dialog is open, through FontSizeChanged. Cancel puts
    ''' back the size that was read before the dialog opened. A change to ObserveProductionYear
    ''' re-runs the analysis of a loaded document; a font change alone does not.
    ''' </summary>
    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Try
            Dim dlg As New winSettings
            Dim oldSize As Integer = clsSettings.FontSize
            Dim oldObserve As Boolean = clsSettings.ObserveProductionYear
            AddHandler dlg.FontSizeChanged, AddressOf Settings_FontSizeChanged
            If (dlg.ShowDialog = False) Then
                Me.FontSize = oldSize
                mnuMain.FontSize = oldSize
            End If
            If m_Doc IsNot Nothing Then
                If clsSettings.ObserveProductionYear <> oldObserve Then
                    tvResult.Items.Clear()
                    txtStatus.Text = "Re-analyzing ..."
                    m_AnalyzeWorker = New BackgroundWorker
                    m_AnalyzeWorker.RunWorkerAsync()
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the window and the main menu to the given size; startup also uses it to apply the saved
    ''' size.
    ''' </summary>
    Private Sub Settings_FontSizeChanged(NewSize As Integer)
        Try
            Me.FontSize = NewSize
            mnuMain.FontSize = NewSize
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a title item's menu: "Copy UPC" only when a UPC is given, and always an IMDb title
    ''' lookup whose Tag holds the title. Group items for titles with several profiles pass Nothing,
    ''' so they get only the lookup.
    ''' </summary>
    Private Function AddContextMenu(Title As String, UPC As String) As ContextMenu
        Dim cm As New ContextMenu
        Try
            If UPC IsNot Nothing Then
                Dim cmnuCopyUpc As New MenuItem
                cmnuCopyUpc.Header = "Copy UPC"
                cmnuCopyUpc.Tag = UPC
                AddHandler cmnuCopyUpc.Click, AddressOf cmnuCopyUpc_Click
                cm.Items.Add(cmnuCopyUpc)
            End If

            Dim cmnuLookupSite As New MenuItem
            cmnuLookupSite.Header = "Lookup in IMDb"
            cmnuLookupSite.Tag = Title
            AddHandler cmnuLookupSite.Click, AddressOf cmnuLookupImdb_Click
            cm.Items.Add(cmnuLookupSite)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return cm
    End Function

    ''' <summary>
    ''' Adds one child item for each role the analyzed person holds in a dvd profile and returns
    ''' whether any was added; DisplayResult leaves out a profile that gets none. Each distinct cast
    ''' role is added once, while crew roles are added for every matching credit, so a crew role
    ''' repeated in the data is shown repeatedly.
    ''' </summary>
    Private Function AddRoles(PersonItem As TreeViewItem, DvdNode As XmlNode, Analyzer As clsAnalyzer) As Boolean
        Dim yesflag As Boolean = False
        Try

            Dim castNodes As XmlNodeList = DvdNode.SelectNodes("./actors/actor")
            Dim crewNodes As XmlNodeList = DvdNode.SelectNodes("./credits/credit")

            Dim castRoles As New List(Of String)

            For Each cn As XmlNode In castNodes
                If NameCheck(cn, Analyzer) Then
                    Dim tvi As New TreeViewItem
                    Dim crole As String = m_ti.ToTitleCase(cn.Attributes("role").Value)
                    ' Duplicates are found after title-casing, so two cast roles that differ only
                    ' in letter case show as one line.
                    If Not castRoles.Contains(crole) Then
                        tvi.Header = String.Format("{0}Cast: {1}", vbTab, crole)
                        PersonItem.Items.Add(tvi)
                        castRoles.Add(crole)
                        yesflag = True
                    End If
                End If
            Next

            For Each cn As XmlNode In crewNodes
                If NameCheck(cn, Analyzer) Then
                    Dim tvi As New TreeViewItem
                    ' creditsubtype takes precedence over role when present, so a crew line shows
                    ' the subtype. If neither attribute exists, the exception ends the method with
                    ' the lines added so far.
                    Dim xmlat As XmlAttribute = cn.Attributes("creditsubtype")
                    If xmlat Is Nothing Then
                        xmlat = cn.Attributes("role")
                    End If
                    Dim crole As String = m_ti.ToTitleCase(xmlat.Value)

                    tvi.Header = String.Format("{0}Crew: {1}", vbTab, crole)
                    PersonItem.Items.Add(tvi)
                    yesflag = True
                End If
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return yesflag
    End Function

    ''' <summary>
    ''' Runs on the analysis worker thread, one analysis at a time, on the document current when it
    ''' starts. m_AnalyzerList is replaced, not cleared, at the start.
    ''' </summary>
    Private Sub Analyze()
        Try
            m_AnalyzerList = New List(Of clsAnalyzer)
            Dim doc As XmlDocument = m_Doc

            Dim node As XmlNode = doc.DocumentElement
            ' Only the two export roots are accepted. Any other root is reported and leaves
            ' m_AnalyzerList empty, so the display shows just the Credits root and an empty grid.
            If node.Name <> "collection" AndAlso node.Name <> "cltinfo" Then
                clsError.ShowError("This file does not appear to be an output from CLTBoss!")
                Exit Sub
            End If

            ' //variant searches the whole document. Each index from 0 to Count-1 is passed to a
            ' new analyzer, which the display shows as one person.
            Dim variant_nodes As XmlNodeList = node.SelectNodes("//variant")
            If Not variant_nodes.Count > 0 Then
                clsError.ShowError("This file does not appear to be an output from CLTBoss!")
                Exit Sub
            End If


            ' Analyzers are added in variant order, and this fixes the order of grid rows and
            ' person items.
            For i As Integer = 0 To variant_nodes.Count - 1

                Dim analyzer As New clsAnalyzer
                analyzer.Analyze(doc, i)
                m_AnalyzerList.Add(analyzer)

            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header of one profile: title, an optional title in parentheses, production year,
    ''' locality, upper-cased id, media types and release date, separated by " | ". If title,
    ''' originaltitle, productionyear, id_localitydesc, id, mediatypes or any of its four children
    ''' is missing, the error is shown and an empty string is returned.
    ''' </summary>
    Private Function BuildLine(DvdNode As XmlNode) As String
        Dim linebuf As String = String.Empty
        Try
            Dim Title As String = m_ti.ToTitleCase(DvdNode.SelectSingleNode("title").InnerText)
            Dim OriginalTitle As String = m_ti.ToTitleCase(DvdNode.SelectSingleNode("originaltitle").InnerText)
            Dim ProductionYear As String = DvdNode.SelectSingleNode("productionyear").InnerText
            Dim Locality As String = m_ti.ToTitleCase(DvdNode.SelectSingleNode("id_localitydesc").InnerText())
            Dim UPC As String = DvdNode.SelectSingleNode("id").InnerText().ToUpper()

            Dim originalTitleSuffix As String = String.Empty
            ' When an original title exists, it leads the line and the local title follows in
            ' parentheses. Title "the boat" with original title "das boot" and year 1981 gives
            ' "Das Boot (The Boat) | 1981 | ...". Without an original title it gives "The Boat |
            ' 1981 | ...".
            If OriginalTitle <> String.Empty Then
                originalTitleSuffix = String.Format("({0}) ", Title)
                Title = OriginalTitle
            End If

            ' The date is taken from released, else from releasedate; with neither, the line shows
            ' "?".
            Dim releasedate As XmlNode = DvdNode.SelectSingleNode("released")
            If releasedate Is Nothing Then
                releasedate = DvdNode.SelectSingleNode("releasedate")
            End If
            Dim strReleaseDate As String = "?"
            If releasedate IsNot Nothing Then
                strReleaseDate = releasedate.InnerText
            End If

            Dim Mediatypes As XmlNode = DvdNode.SelectSingleNode("mediatypes")
            Dim mt As New List(Of String)
            ' Values are compared with lowercase "true" because the document was lowercased on
            ' load. Each set type is named in this order, and with none of them set the field is
            ' empty.
            If Mediatypes.SelectSingleNode("dvd").InnerText = "true" Then mt.Add("DVD")
            If Mediatypes.SelectSingleNode("bluray").InnerText = "true" Then mt.Add("BluRay")
            If Mediatypes.SelectSingleNode("hddvd").InnerText = "true" Then mt.Add("HDDVD")
            If Mediatypes.SelectSingleNode("ultrahd").InnerText = "true" Then mt.Add("UltraHD")
            Dim strMediatypes As String = String.Join(", ", mt.ToArray)
            linebuf = String.Format("{0} {1}| {2} | {3} | {4} | {5} | {6}", Title, originalTitleSuffix, ProductionYear, Locality, UPC, strMediatypes, strReleaseDate)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return linebuf
    End Function

    ''' <summary>
    ''' The Tag holds the analyzer that DisplayStats attached to this menu item.
    ''' </summary>
    Private Sub cmnuAlias_click(sender As Object, e As RoutedEventArgs)
        Try
            Dim analyzer As clsAnalyzer = CType(CType(sender, MenuItem).Tag, clsAnalyzer)

            Dim dlg As New winAliases(analyzer.AliasList, m_ti.ToTitleCase(analyzer.FullName))
            dlg.Owner = Me
            dlg.ShowDialog()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuCopyUpc_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' Copies the id up to its first period; an id with no period is copied whole, so
            ' "0123.4" copies "0123".
            Clipboard.SetDataObject(CStr(CType(sender, MenuItem).Tag).Split("."c)(0))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuIMDb_click(sender As Object, e As RoutedEventArgs)
        Try
            ' The Tag already has "+" in place of spaces, ready for the query string.
            Dim nm As String = CStr(CType(sender, MenuItem).Tag)
            System.Diagnostics.Process.Start(String.Format("https://www.imdb.com/find?s=nm&q={0}&ref_=nv_sr_sm", nm))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuLookupImdb_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' Only the Tag text before the first "|" is searched; a Tag without "|" is used whole.
            Dim title As String = CStr(CType(sender, MenuItem).Tag).Split("|"c)(0)
            System.Diagnostics.Process.Start(String.Format("https://www.imdb.com/find?s=tt&q={0}&ref_=nv_sr_sm", title))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after an analysis. It adds the Credits root, rebuilds the statistics
    ''' grid, then adds one item per analyzer with an IMDb name lookup. Each TitleList key with one
    ''' profile becomes a title line holding its roles. A key with several profiles becomes a blue
    ''' header showing the count, with one title line per profile below it.
    ''' </summary>
    Private Sub DisplayResult()
        Try
            m_ViewRoot = New TreeViewItem
            m_ViewRoot.Header = "Credits"
            m_ViewRoot.IsExpanded = True
            tvResult.Items.Add(m_ViewRoot)

            DisplayStats()

            For Each analyzer As clsAnalyzer In m_AnalyzerList
                Dim tviPerson As New TreeViewItem
                tviPerson.Header = m_ti.ToTitleCase(analyzer.FullName)

                'add imdb lookup
                Dim newContextMenu As New ContextMenu
                Dim newLookup As New MenuItem
                newLookup.Header = "Lookup in IMDb"
                ' The header was just set to a string, so the tag is the title-cased name with "+"
                ' for spaces: "John Smith" becomes "John+Smith".
                newLookup.Tag = tviPerson.Header.Replace(" ", "+")
                AddHandler newLookup.Click, AddressOf cmnuIMDb_click
                newContextMenu.Items.Add(newLookup)
                tviPerson.ContextMenu = newContextMenu

                m_ViewRoot.Items.Add(tviPerson)

                For Each key As String In analyzer.TitleList.Keys
                    Dim nodelist As List(Of XmlNode) = analyzer.TitleList(key)
                    If nodelist.Count = 1 Then
                        Dim tvi As New TreeViewItem

                        Dim dvd_node As XmlNode = nodelist.Item(0)
                        tvi.Header = BuildLine(dvd_node)
                        tvi.ContextMenu = AddContextMenu(key, dvd_node.SelectSingleNode("id").InnerText)
                        ' A profile in which no cast or credit node passes NameCheck gets no roles
                        ' and is left out.
                        If AddRoles(tvi, dvd_node, analyzer) Then
                            tviPerson.Items.Add(tvi)
                        End If
                    Else

                        Dim tvi As New TreeViewItem

                        Dim stk As New StackPanel
                        stk.Orientation = Orientation.Horizontal
                        Dim txt As New TextBlock
                        txt.Text = key
                        txt.Foreground = Brushes.DarkBlue
                        Dim txtProfiles As New TextBlock
                        txtProfiles.Text = String.Format(" ({0} profiles)", nodelist.Count)
                        txtProfiles.Foreground = Brushes.DarkBlue
                        txtProfiles.FontWeight = FontWeights.Bold
                        stk.Children.Add(txt)
                        stk.Children.Add(txtProfiles)
                        tvi.Header = stk
                        tvi.ContextMenu = AddContextMenu(key, Nothing)
                        ' The group item is added before its profiles are checked, so it stays in
                        ' the tree even if none of them gets roles.
                        tviPerson.Items.Add(tvi)

                        For Each dvd_node As XmlNode In analyzer.TitleList(key)
                            Dim tviTitle As New TreeViewItem
                            tviTitle.Header = BuildLine(dvd_node)
                            tviTitle.ContextMenu = AddContextMenu(key, dvd_node.SelectSingleNode("id").InnerText)
                            If AddRoles(tviTitle, dvd_node, analyzer) Then
                                tvi.Items.Add(tviTitle)
                            End If
                        Next
                    End If
                Next

            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the statistics grid below row 0. Every row after the first and every child after
    ''' the first six are removed, then each analyzer gets a row of six read-only boxes: name, title
    ''' count, profile count, cast and crew titles with their profile counts in parentheses, and
    ''' crew roles with counts.
    ''' </summary>
    Private Sub DisplayStats()
        Try
            For I As Integer = grdStatistics.RowDefinitions.Count - 1 To 1 Step -1
                grdStatistics.RowDefinitions.RemoveAt(I)
            Next
            Dim uie As UIElementCollection = grdStatistics.Children
            ' The first six children are kept; everything an earlier call added comes after them.
            For I As Integer = uie.Count - 1 To 6 Step -1
                uie.RemoveAt(I)
            Next

            For I As Integer = 0 To m_AnalyzerList.Count - 1
                Dim analyzer As clsAnalyzer = m_AnalyzerList.Item(I)
                Dim rdef As New RowDefinition
                rdef.Height = New GridLength(0, GridUnitType.Auto)
                grdStatistics.RowDefinitions.Add(rdef)

                Dim roles As New List(Of String)
                Dim nbsp As Char = ChrW(160)    'non-breaking space
                For J As Integer = 0 To analyzer.CrewRoles.Count - 1
                    ' Spaces inside each role entry become non-breaking, so the wrapping last
                    ' column breaks only between entries. "director (3)" becomes "Director (3)"
                    ' with a non-breaking space.
                    roles.Add(String.Format("{0} ({1})", m_ti.ToTitleCase(analyzer.CrewRoles.Keys(J)), analyzer.CrewRoles.Values(J)).Replace(" ", CStr(nbsp)))
                Next

                Dim name As String = analyzer.FullName
                ' The asterisk marks a person with known aliases. It enables the alias menu entry
                ' below, and ExpandSelected strips it again.
                If analyzer.AliasList.Count > 0 Then name &= "*"

                Dim cells() As String = New String(5) {}
                cells(0) = m_ti.ToTitleCase(name)
                cells(1) = analyzer.TitleList.Count.ToString
                cells(2) = analyzer.ProfileCount.ToString
                cells(3) = String.Format("{0} ({1})", analyzer.CastTitles.Count, analyzer.CastProfiles.Count)
                cells(4) = String.Format("{0} ({1})", analyzer.CrewTitles.Count, analyzer.CrewProfiles.Count)
                cells(5) = String.Join(", ", roles.ToArray)

                ' Every box draws its left and top border; the last column adds a right border and
                ' the last row a bottom one, so neighbouring cells share single lines.
                For J As Integer = 0 To 5
                    Dim borderRight As Integer = 0
                    Dim borderBottom As Integer = 0

                    If J = 5 Then
                        borderRight = 1
                    End If

                    If I = m_AnalyzerList.Count - 1 Then
                        borderBottom = 1
                    End If

                    Dim txt As New TextBox
                    Grid.SetColumn(txt, J)
                    ' Rows start at I+1 because row 0 is the kept first row.
                    Grid.SetRow(txt, I + 1)
                    txt.Text = cells(J)
                    txt.Padding = New Thickness(10, 0, 10, 0)
                    txt.BorderBrush = Brushes.Black
                    txt.BorderThickness = New Thickness(1, 1, borderRight, borderBottom)
                    txt.IsReadOnly = True
                    If J = 0 Then
                        txt.Tag = I
                        txt.FontWeight = FontWeights.Bold
                        txt.Foreground = Brushes.DarkBlue

                        'add imdb lookup
                        Dim cntxt As New ContextMenu
                        Dim newLookup As New MenuItem
                        newLookup.Header = "Lookup in IMDb"
                        newLookup.Tag = txt.Text.Replace(" ", "+")
                        AddHandler newLookup.Click, AddressOf cmnuIMDb_click
                        ' A left click on the name cell opens that person in the tree; see
                        ' ExpandSelected.
                        AddHandler txt.PreviewMouseUp, AddressOf ExpandSelected
                        cntxt.Items.Add(newLookup)

                        If txt.Text.EndsWith("*") Then
                            Dim newAliasMenu As New MenuItem
                            newAliasMenu.Header = "Show known alternative names"
                            newAliasMenu.Tag = analyzer
                            AddHandler newAliasMenu.Click, AddressOf cmnuAlias_click
                            cntxt.Items.Add(newAliasMenu)
                        End If

                        cntxt.Tag = analyzer.FullName
                        txt.ContextMenu = cntxt

                    End If
                    If J = 5 Then
                        txt.TextWrapping = TextWrapping.Wrap
                    End If
                    grdStatistics.Children.Add(txt)
                Next
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies one expansion state to an item and all its descendants, depth first.
    ''' </summary>
    Private Sub ExpandCollaps(ByVal TargetItem As TreeViewItem, ByVal Expand As Boolean)
        Try
            TargetItem.IsExpanded = Expand

            For Each subitem As TreeViewItem In TargetItem.Items
                ExpandCollaps(subitem, Expand)
            Next subitem
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Strips the asterisk so the text matches a person header, which is also the title-cased
    ''' FullName. The matching person is expanded at every level, all other people are fully
    ''' collapsed, and the root is kept open.
    ''' </summary>
    Private Sub ExpandSelected(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            If e.ChangedButton = MouseButton.Left Then
                Dim SelectedText As String = CType(sender, TextBox).Text.Replace("*", "")
                Dim Vroot As TreeViewItem = tvResult.Items(0)
                For Each tvi As TreeViewItem In Vroot.Items
                    If tvi.Header = SelectedText Then
                        ExpandCollaps(tvi, True)
                    Else
                        ExpandCollaps(tvi, False)
                    End If
                Next
                Vroot.IsExpanded = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides role lines recursively. With HideCast True, "Cast:" lines are collapsed and "Crew:"
    ''' lines shown, and the reverse when False; other string headers are shown. An item with
    ''' children is collapsed when none of them ends up visible, so a title or person whose roles
    ''' are all hidden disappears too. The item's final visibility is returned to its parent.
    ''' </summary>
    Private Function HideCastOrCrew(Tvi As TreeViewItem, HideCast As Boolean) As Visibility
        Try
            If TypeOf (Tvi.Header) Is String Then
                If CStr(Tvi.Header).Contains("Cast:") Then
                    If HideCast Then
                        Tvi.Visibility = Visibility.Collapsed
                    Else
                        Tvi.Visibility = Visibility.Visible
                    End If
                ElseIf CStr(Tvi.Header).Contains("Crew:") Then
                    If HideCast Then
                        Tvi.Visibility = Visibility.Visible
                    Else
                        Tvi.Visibility = Visibility.Collapsed
                    End If
                Else
                    Tvi.Visibility = Visibility.Visible
                End If
            End If

            Dim vis As Visibility = Visibility.Collapsed
            For Each t As TreeViewItem In Tvi.Items
                Dim v As Visibility = HideCastOrCrew(t, HideCast)
                If v = Visibility.Visible Then vis = Visibility.Visible
            Next

            If Tvi.Items.Count > 0 AndAlso vis = Visibility.Collapsed Then
                Tvi.Visibility = Visibility.Collapsed
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return Tvi.Visibility
    End Function

    ''' <summary>
    ''' Settings are saved on each close, including any changed in the settings dialog.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        clsSettings.Save()
    End Sub

    ''' <summary>
    ''' Applies the saved font size before any file is loaded. args(0) is the program path, so a
    ''' length of 2 means one argument, which is loaded as a file.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            clsSettings.Load()
            Settings_FontSizeChanged(clsSettings.FontSize)

            Dim args() As String = Environment.GetCommandLineArgs
            If args.Length = 2 Then
                m_FileName = args(1)
                LoadFile()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyUp
        ' Ctrl+V anywhere in the window pastes, and Handled keeps the key from the focused
        ' control. Nothing is passed as the event args because the paste handler does not read
        ' them.
        If e.Key = System.Windows.Input.Key.V AndAlso My.Computer.Keyboard.CtrlKeyDown Then
            mnuPaste_Click(mnuPaste, Nothing)
            e.Handled = True
        End If
    End Sub

    Private Sub m_AnalyzeWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_AnalyzeWorker.DoWork
        ' Analyze catches its own exceptions, so RunWorkerCompleted runs without an error even
        ' when the analysis stops early.
        SyncLock m_AnalyzeLock
            Analyze()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after Analyze returns, whether it built analyzers or stopped early,
    ''' and then enables the tree and filter menus.
    ''' </summary>
    Private Sub m_AnalyzeWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_AnalyzeWorker.RunWorkerCompleted
        Try
            m_AnalyzedTime = Now
            txtStatus.Text = "Done!"
            DisplayResult()
            mnuCollaps.IsEnabled = True
            mnuExpand.IsEnabled = True
            mnuFilter.IsEnabled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a cast or credit node belongs to the analyzed person. It matches when
    ''' creditedas equals FullName, or when creditedas is empty and the node's hash equals the
    ''' analyzer's Hash. A missing attribute shows the error and returns False, the default of ok.
    ''' </summary>
    Private Function NameCheck(PersonNode As XmlNode, Analyzer As clsAnalyzer) As Boolean
        Dim ok As Boolean
        Try
            Dim name As String = PersonNode.Attributes("creditedas").Value
            Dim hash As String = PersonNode.Attributes("hash").Value

            With Analyzer
                If .FullName = name Then
                    ok = True
                ElseIf name = String.Empty AndAlso .Hash = hash Then
                    ok = True
                Else
                    ok = False
                End If
            End With
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return ok
    End Function

    ''' <summary>
    ''' Shows only the selected roles, recursively. A cast line stays only when the first selected
    ''' role is "Cast". A crew line stays when its header contains any selected role as text, so
    ''' "Crew: Director" matches "Director". SelectedRoles must hold at least one entry, because
    ''' element 0 is read for each cast line. A parent whose children are all hidden is collapsed as
    ''' well.
    ''' </summary>
    Private Function ShowSelectionOnly(Tvi As TreeViewItem, SelectedRoles As List(Of String)) As Visibility
        Try
            If TypeOf (Tvi.Header) Is String Then
                If CStr(Tvi.Header).Contains("Cast:") Then

                    If SelectedRoles(0) = "Cast" Then
                        Tvi.Visibility = Visibility.Visible
                    Else
                        Tvi.Visibility = Visibility.Collapsed
                    End If

                ElseIf CStr(Tvi.Header).Contains("Crew:") Then
                    Dim yes As Boolean = False
                    For Each role As String In SelectedRoles
                        If CStr(Tvi.Header).Contains(role) Then
                            yes = True
                        End If
                    Next

                    If yes Then
                        Tvi.Visibility = Visibility.Visible
                    Else
                        Tvi.Visibility = Visibility.Collapsed
                    End If

                Else
                    Tvi.Visibility = Visibility.Visible
                End If
            End If

            Dim vis As Visibility = Visibility.Collapsed
            For Each t As TreeViewItem In Tvi.Items
                Dim v As Visibility = ShowSelectionOnly(t, SelectedRoles)
                If v = Visibility.Visible Then vis = Visibility.Visible
            Next

            If Tvi.Items.Count > 0 AndAlso vis = Visibility.Collapsed Then
                Tvi.Visibility = Visibility.Collapsed
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return Tvi.Visibility
    End Function

    ''' <summary>
    ''' Expands every person under the root and collapses each of their direct children, leaving
    ''' title and group lines in view with their contents folded.
    ''' </summary>
    Private Sub ShowTitlesOnly()
        Try
            Dim Vroot As TreeViewItem = tvResult.Items(0)
            For Each tviPerson As TreeViewItem In Vroot.Items
                tviPerson.IsExpanded = True
                For Each tviTitles As TreeViewItem In tviPerson.Items
                    tviTitles.IsExpanded = False
                Next
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes an item and all its descendants visible again, undoing what HideCastOrCrew or
    ''' ShowSelectionOnly hid.
    ''' </summary>
    Private Sub UnhideAll(tvi As TreeViewItem)
        Try
            tvi.Visibility = Visibility.Visible

            For Each t As TreeViewItem In tvi.Items
                UnhideAll(t)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
