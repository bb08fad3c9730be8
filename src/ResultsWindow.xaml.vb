' Shows one page of search results from a search web service, received either as a raw XML string
' (Query) or as a DataSet (QueryEx), and lets the user page forward, re-run an edited query, add
' refinements and save the query or results. A caller creates the window, fills it through one of
' the fill methods, sets the credential and URL properties, and shows it. Filling records the
' query XML, its StartAt and Count, the query type, and a temp file of results that the browser
' control displays and that is deleted on close. Paging and rerun build a fresh service proxy from
' the stored credentials, call the web method this window was filled with, and open a new window
' of this class with the credentials copied across.
Imports System.ComponentModel
Imports System.Net
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Data
Imports System.Windows
Imports System.Windows.Input


''' <summary>
''' Interaction logic for ResultsWindow.xaml
''' </summary>
Partial Public Class SearchResultsWindow


    ''' <summary>
    ''' Set only by the QueryEx fill; it stays Nothing for a Query fill, which is how the results
    ''' Save button chooses between its two outputs.
    ''' </summary>
    Private _resultsDS As DataSet
    Private _username As String
    Private _password As String
    Private _domain As String
    Private _url As String
    ''' <summary>
    ''' StartAt and Count are kept as the strings read from the query's Range element and converted
    ''' with CInt wherever arithmetic is needed.
    ''' </summary>
    Private _startAt As String
    Private _countResults As String
    Private _SearchService As FASTSearchTool.SearchService.QueryService
    ''' <summary>
    ''' TotalRows of the RelevantResults table, set only by the QueryEx fill when that table exists.
    ''' </summary>
    Private _numTotalResults As String
    ''' <summary>
    ''' Last result number on this page, which is StartAt + Count - 1; Query Next starts the next
    ''' page one past it.
    ''' </summary>
    Private _intEndResultsShowing As Integer
    ''' <summary>
    ''' Picks which web method paging and rerun call; its default value is Query until a fill method
    ''' sets it.
    ''' </summary>
    Private _wsQueryType As WSQueryType
    Private _query As String
    ''' <summary>
    ''' Holds the newest temp results file; each fill overwrites it, and the Closed handler deletes
    ''' the file it names.
    ''' </summary>
    Private _tempfile As String

    Private Enum WSQueryType
        Query
        QueryEx
    End Enum
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Property Username() As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property
    Public Property Domain() As String
        Get
            Return _domain
        End Get
        Set(ByVal value As String)
            _domain = value
        End Set
    End Property
    Public Property WebserviceUrl() As String
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            _url = value
        End Set
    End Property



    ''' <summary>
    ''' Fills the window from a Query call: the query XML gives StartAt and Count, and the results
    ''' XML string is shown in the browser control and the text box.
    ''' </summary>
    Public Sub SetResultsWinProperties_Query(ByVal queryXml As String, ByVal resultsXmlString As String)
        _wsQueryType = WSQueryType.Query

        ' The query XML is parsed outside the Try, so malformed XML, or a QueryPacket/Query/Range
        ' path that is missing or in a namespace, throws to the caller rather than showing a
        ' message.
        Dim queryDoc = XDocument.Load(New StringReader(queryXml))

        _startAt = queryDoc.Element("QueryPacket").Element("Query").Element("Range").Element("StartAt").Value
        _countResults = queryDoc.Element("QueryPacket").Element("Query").Element("Range").Element("Count").Value
        txtQuery.Text = queryDoc.ToString
        _query = queryDoc.ToString()

        'Save the returned results xml to a temp file and navigate to it
        ' A fresh .xml name in the temp folder is written and shown in the browser control, and
        ' the file is deleted when the window closes.
        Dim tempfile As String = Path.Combine(Path.GetTempPath(), Path.ChangeExtension(Path.GetRandomFileName(), "xml"))
        _tempfile = tempfile
        Dim readerSettings As New XmlReaderSettings()
        ' DTDs are parsed, but with no resolver set, no external entities or DTDs are fetched
        ' while loading.
        readerSettings.DtdProcessing = DtdProcessing.Parse
        readerSettings.XmlResolver = Nothing
        Dim doc As XDocument = XDocument.Load(XmlReader.Create(New StringReader(resultsXmlString), readerSettings))
        ' Save rewrites the XML from the parsed document, so the temp file holds the reformatted
        ' document rather than the original string.
        doc.Save(tempfile)
        ieXML.Navigate(tempfile)
        txtResultsXml.Text = doc.ToString

        Try
            ' Response elements are in this namespace, whereas the query packet elements above are
            ' read with no namespace.
            Dim ns As XNamespace = "urn:Microsoft.Search.Response"

            lblTotalRows.Content = doc.Element(ns + "ResponsePacket").Element(ns + "Response").Element(ns + "Range").Element(ns + "TotalAvailable").Value
            lblIsTotalRowsExact.Content = "N/A"
            lblElapsedTime.Content = "N/A"

            btnQueryNext.Content = "Query Next " & _countResults
            btnQueryNext.IsEnabled = True

            ' Example: StartAt 1 and Count 10 give 10, so the label reads "1 - 10" and Query Next
            ' will ask for StartAt 11; a non-numeric value throws here and leaves later labels
            ' unset.
            _intEndResultsShowing = CInt(_startAt) + CInt(_countResults) - 1
            Dim showResultString As String = _startAt & " - " & _intEndResultsShowing
            lblShowingResults.Content = showResultString

            ResultsWindow.Title = "ResultsWindow ShowingResults: " & showResultString
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Fills the window from a QueryEx call; everything runs inside one Try, so any failure shows a
    ''' message and leaves the remaining labels, grids and temp file unset.
    ''' </summary>
    Public Sub SetResultsWinProperties_QueryEx(ByVal queryXml As String, ByVal ds As DataSet)
        Try
            _resultsDS = ds

            _wsQueryType = WSQueryType.QueryEx

            txtResultsXml.Text = ds.GetXml()

            'save query xml to textBox
            'navigate broswer control to returned results xml
            Dim queryDoc = XDocument.Load(New StringReader(queryXml))

            _startAt = queryDoc.Element("QueryPacket").Element("Query").Element("Range").Element("StartAt").Value
            _countResults = queryDoc.Element("QueryPacket").Element("Query").Element("Range").Element("Count").Value
            txtQuery.Text = queryDoc.ToString
            _query = queryDoc.ToString()

            btnQueryNext.Content = "Query Next " & _countResults


            _intEndResultsShowing = CInt(_startAt) + CInt(_countResults) - 1
            Dim showResultString As String = _startAt & " - " & _intEndResultsShowing
            lblShowingResults.Content = showResultString


            Dim dsProps As PropertyCollection = _resultsDS.ExtendedProperties
            Dim strQueryTerms As String = _resultsDS.ExtendedProperties("QueryTerms")
            Dim strSpellingSuggestions As String = _resultsDS.ExtendedProperties("SpellingSuggestion")


            Dim strElapsedTime As String = dsProps("ElapsedTime")
            ' ElapsedTime is treated as milliseconds: "1500" becomes 1500 / 1000 = 1.5, shown as
            ' "1.5 seconds".
            Dim dblElapsedTime As Double = CType(strElapsedTime, Integer) / 1000

            Dim strKeyword As String = _resultsDS.ExtendedProperties("Keyword")
            Dim strDefinition As String = _resultsDS.ExtendedProperties("Definition")
            Dim strQueryModification As String = _resultsDS.ExtendedProperties("QueryModification")

            lblQueryTerms.Content = strQueryTerms
            lblElapsedTime.Content = dblElapsedTime & " seconds"
            lblKeyword.Content = strKeyword
            lblDefinition.Content = strDefinition
            lblQueryModification.Content = strQueryModification

            ' Each result table is optional in the DataSet; only the tables present are bound to
            ' their grids.
            If _resultsDS.Tables("RelevantResults") IsNot Nothing Then
                dgRelevantResults.DataContext = _resultsDS.Tables("RelevantResults")

                Dim dtProps As PropertyCollection = _resultsDS.Tables("RelevantResults").ExtendedProperties
                Dim strQueryTotalRows As String = dtProps("TotalRows")
                _numTotalResults = strQueryTotalRows

                Dim strIsTotalRowsExact As String = dtProps("IsTotalRowsExact")
                lblTotalRows.Content = strQueryTotalRows.Trim
                lblIsTotalRowsExact.Content = strIsTotalRowsExact

                ' Paging is enabled only while more results remain: with an end of 10 and
                ' TotalRows 25 the button is enabled, and with TotalRows 10 this line does not
                ' enable it.
                If _intEndResultsShowing < CInt(strQueryTotalRows) Then
                    btnQueryNext.IsEnabled = True
                End If

            End If

            If _resultsDS.Tables("RefinementResults") IsNot Nothing Then
                ' The added Boolean column gives the refinement grid a tick box per row; the Add
                ' To Refinements handler later selects rows by this column's value.
                Dim addRef As New DataColumn("AddRefinement", GetType(Boolean))
                addRef.DefaultValue = False
                _resultsDS.Tables("RefinementResults").Columns.Add(addRef)

                dgRefiner.DataContext = _resultsDS.Tables("RefinementResults")
            End If

            If _resultsDS.Tables("VisualBestBetsResults") IsNot Nothing Then
                dgVBB.DataContext = _resultsDS.Tables("VisualBestBetsResults")
            End If

            If _resultsDS.Tables("SpecialTermResults") IsNot Nothing Then
                dgSpecialTermResults.DataContext = _resultsDS.Tables("SpecialTermResults")
            End If

            'Save the returned results xml to a temp file and navigate to it
            Dim tempfile As String = Path.Combine(Path.GetTempPath(), Path.ChangeExtension(Path.GetRandomFileName(), "xml"))
            _tempfile = tempfile
            Dim resultsXml As New XmlDocument
            resultsXml.LoadXml(_resultsDS.GetXml())
            resultsXml.Save(tempfile)
            ieXML.Navigate(tempfile)
            ResultsWindow.Title = "ResultsWindow QueryTerms: " & strQueryTerms & " ShowingResults: " & showResultString


        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Shows an XML string in the browser control via a temp file only; it sets no labels, query,
    ''' StartAt or query type.
    ''' </summary>
    Public Sub SetXml(ByVal resultsXmlString As String)

        'Save the returned results xml to a temp file and navigate to it
        Dim tempfile As String = Path.Combine(Path.GetTempPath(), Path.ChangeExtension(Path.GetRandomFileName(), "xml"))
        _tempfile = tempfile
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        doc.LoadXml(resultsXmlString)
        doc.Save(tempfile)
        ieXML.Navigate(tempfile)

    End Sub
    ''' <summary>
    ''' Setting Query also replaces the query text box, which is what rerun and refinements work
    ''' from.
    ''' </summary>
    Public Property Query() As String
        Get
            Return _query
        End Get
        Set(ByVal value As String)
            _query = value
            txtQuery.Text = value
        End Set
    End Property


    'this function copies selected cells from the DataGrid to the clipboard
    Private Sub btnCopyToClipboard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCopyToClipboard.Click
        ' Runs the standard Copy command with the grid as target, so the selected cells are copied
        ' in the grid's own clipboard format.
        ApplicationCommands.Copy.Execute(dgRelevantResults.SelectedCells, dgRelevantResults)
    End Sub

    Private Sub btnSaveFile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSaveFile.Click
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.FileName = "Results"
        dlg.DefaultExt = ".xml"
        dlg.Filter = "Results XML|*.xml"

        Dim result? As Boolean = dlg.ShowDialog()
        ' ShowDialog returns a nullable Boolean; only an explicit True (user confirmed) writes the
        ' file, and False or Nothing does nothing.
        If result = True Then
            Dim filename As String = dlg.FileName
            ' A window filled by Run Query has no DataSet; its results XML is saved instead.
            If _resultsDS Is Nothing Then
                File.WriteAllText(filename, txtResultsXml.Text)
            Else
                _resultsDS.WriteXml(filename)
            End If
        End If
    End Sub

    Private Sub dgRefiner_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgRefiner.SelectionChanged

    End Sub

    ''' <summary>
    ''' Appends a RefinementFilter element to the query text for each refinement row whose
    ''' AddRefinement is ticked; the query box is rewritten, but nothing is sent.
    ''' </summary>
    Private Sub btnAddToRefinements_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddToRefinements.Click
        Try
            'Retrieve the selected item(s) from the dgRefine datagrid. Each item that has th AddRefinement=True will be added to the Query formula in the TextEditor
            Dim dt As DataTable = dgRefiner.DataContext
            ' Commits the grid's pending edit first, so a fresh tick reaches the row before the
            ' checked state is read back through the DataSet's XML.
            dgRefiner.CommitEdit(Controls.DataGridEditingUnit.Row, True)
            ' The checked state is read back by serialising the whole DataSet to XML and querying
            ' its RefinementResults elements, rather than walking the table's rows.
            Dim xdoc As XDocument = XDocument.Load(New StringReader(dt.DataSet.GetXml))

            Dim items = From item In xdoc.Descendants("RefinementResults")
            Where CBool(item.Element("AddRefinement").Value) = True
            Select item

            If items.Count > 0 Then
                Dim queryText As String = txtQuery.Text
                Dim queryxdoc As XDocument = XDocument.Load(New StringReader(queryText))


                ' The query in the text box must keep a QueryPacket/Query root; RefinementFilters
                ' is created under Query the first time, and later tokens are appended to it.
                If queryxdoc.Element("QueryPacket").Element("Query").Element("RefinementFilters") Is Nothing Then
                    Dim refinementFiltersElement As New XElement("RefinementFilters")
                    queryxdoc.Element("QueryPacket").Element("Query").Add(refinementFiltersElement)
                End If

                For Each item In items
                    Dim refinementTokenValue As String = item.Element("RefinementToken").Value
                    ' Tokens are not compared with existing filters, so clicking again with the
                    ' same rows ticked adds the same RefinementFilter elements a second time.
                    Dim newRefinementFilterElement As New XElement("RefinementFilter", refinementTokenValue)
                    queryxdoc.Element("QueryPacket").Element("Query").Element("RefinementFilters").Add(newRefinementFilterElement)
                Next
                txtQuery.Text = queryxdoc.ToString
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Re-runs whatever is in the query text box, including manual edits and added refinements,
    ''' with the same web method as this window, and shows the result in a new window.
    ''' </summary>
    Private Sub brnRerunQuery_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles brnRerunQuery.Click
        ' InitWS runs before the Try, so an unset WebserviceUrl throws from this handler instead
        ' of showing a message box.
        InitWS()

        Cursor = Cursors.Wait
        Dim rerunResultsWin As SearchResultsWindow
        Try

            Dim queryString As String = txtQuery.Text

            If _wsQueryType = WSQueryType.Query Then
                Dim resultsXmlString As String = _SearchService.Query(queryString)
                rerunResultsWin = New SearchResultsWindow
                rerunResultsWin.SetResultsWinProperties_Query(queryString, resultsXmlString)
            Else
                Dim results As DataSet = _SearchService.QueryEx(queryString)
                rerunResultsWin = New SearchResultsWindow
                rerunResultsWin.SetResultsWinProperties_QueryEx(queryString, results)
            End If

            'Set the credentials on this next ResultsWindow
            rerunResultsWin.Username = _username
            ' Credentials are copied after the new window is filled; it needs them only when its
            ' own Query Next or rerun builds a proxy.
            rerunResultsWin.Password = _password
            rerunResultsWin.Domain = _domain
            rerunResultsWin.WebserviceUrl = _url

            rerunResultsWin.Show()

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Cursor = Cursors.Arrow
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub Window_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' File.Delete does nothing if the file is already gone; only the most recently recorded
        ' temp file is removed.
        If _tempfile IsNot Nothing Then File.Delete(_tempfile)
    End Sub

    ''' <summary>
    ''' Builds a new proxy for each request from the stored fields; _url must be set, because Trim
    ''' on Nothing throws.
    ''' </summary>
    Private Sub InitWS()
        Dim myNetCred As NetworkCredential = New NetworkCredential(_username, _password, _domain)

        Dim urlString As String = _url.Trim

        'set the Url on the webservice reference
        If urlString.EndsWith("/") = True Then
            urlString &= "_vti_bin/search.asmx"
        Else
            urlString &= "/_vti_bin/search.asmx"
        End If


        _SearchService = New FASTSearchTool.SearchService.QueryService
        _SearchService.Url = urlString
        ' PreAuthenticate sends the explicit network credential with requests instead of waiting
        ' for a challenge, and default credentials are turned off so only this credential is used.
        _SearchService.PreAuthenticate = True
        _SearchService.UseDefaultCredentials = False
        _SearchService.Credentials = myNetCred
    End Sub

    Private Sub btnSaveQuery_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSaveQuery.Click
        Try
            Dim dlg As New Microsoft.Win32.SaveFileDialog()
            dlg.FileName = "Query"
            dlg.DefaultExt = ".xml"
            dlg.Filter = "Results XML|*.xml"

            Dim result? As Boolean = dlg.ShowDialog()
            If result = True Then
                Dim filename As String = dlg.FileName

                Dim doc As New XmlDocument
                ' LoadXml also checks the text, so an edited query that is not well-formed XML
                ' shows a message and no file is written.
                doc.LoadXml(txtQuery.Text)
                doc.Save(filename)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Requests the next page by changing only StartAt in the stored query and opening the results
    ''' in a new window.
    ''' </summary>
    Private Sub btnQueryNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnQueryNext.Click
        InitWS()

        Cursor = Cursors.Wait
        Try
            Dim doc As New XmlDocument
            ' Starts from the stored _query, not the text box, so edits and refinements typed into
            ' the box are not carried to the next page.
            doc.LoadXml(_query)

            Dim newStartAt As Integer = _intEndResultsShowing + 1
            ' Replaces the first StartAt element anywhere in the query; with the page ending at 10
            ' it becomes 11, and the integer is converted to text on assignment.
            doc.SelectSingleNode("//StartAt").InnerText = newStartAt
            Dim newQuery As String = doc.OuterXml


            Dim nextResultsWin As New SearchResultsWindow

            ' A window whose type was never set by a fill takes the Query branch, as Query is the
            ' enum's default value.
            If _wsQueryType = WSQueryType.Query Then

                Dim resultsString As String = _SearchService.Query(newQuery)
                nextResultsWin.SetResultsWinProperties_Query(newQuery, resultsString)
            ElseIf _wsQueryType = WSQueryType.QueryEx Then

                Dim ds As DataSet = _SearchService.QueryEx(newQuery)
                nextResultsWin.SetResultsWinProperties_QueryEx(newQuery, ds)

            End If

            'Set the credentials on this next ResultsWindow
            nextResultsWin.Username = _username
            nextResultsWin.Password = _password
            nextResultsWin.Domain = _domain
            nextResultsWin.WebserviceUrl = _url

            nextResultsWin.Show()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


        Cursor = Cursors.Arrow
    End Sub

    Private Sub btnSaveAllResults_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.FileName = "All_Results"
        dlg.DefaultExt = ".xml"
        dlg.Filter = "XML file (*.xml)|*.xml"

        Dim result? As Boolean = dlg.ShowDialog()
        If result = True Then
            Dim filename As String = dlg.FileName
        End If

        InitWS()
        Dim countResults As Integer = 0
        Do While countResults < CInt(_numTotalResults)
            Dim tempCountInt As String = "1000"
            Dim ds As New XDocument
            countResults += CInt(tempCountInt)
        Loop
    End Sub

End Class
