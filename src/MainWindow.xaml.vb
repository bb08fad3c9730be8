' Builds query packets for a search web service from a WPF form, sends them, and shows the
' results. InitWS turns the site URL and credentials into a service proxy. GetMetaData loads the
' searchable properties and scopes into the shared _metaDS DataSet, adds editable columns to its
' tables and binds them to the grids. CreateQueryXml reads the grid edits back by serializing the
' DataSet to XML and querying it with LINQ, and picks an FQL, keyword or MSSQL text builder from
' the language combo. It wraps that text with provider, range, sort, trimming, refiner and
' return-property elements; the run buttons send the packet text from txtQuery and open a
' SearchResultsWindow, and form values are restored from My.Settings on construction and saved on
' closing.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Proxy for the search service. InitWS replaces it with a new instance on every call, so each
    ''' request uses the credentials and URL typed in the form at that moment.
    ''' </summary>
    Private _SearchService As SearchService.QueryService
    ''' <summary>
    ''' Metadata from the service, extended by GetMetaData with editable columns and a
    ''' FASTXrankProperties table. The grids edit its rows directly and every query builder reads
    ''' them back through this DataSet's XML, so it stays Nothing until metadata has been fetched.
    ''' </summary>
    Private _metaDS As DataSet
    ''' <summary>
    ''' Match types offered in the metadata grid's query type column while the non-FAST provider is
    ''' selected; MakeMSSQLQuery turns only these two into conditions.
    ''' </summary>
    Private _queryTypesMS As StringCollection
    ''' <summary>
    ''' Match types offered for FAST properties and in the XRANK grid; each value is handled by one
    ''' or more of the GetFilterQuery builders.
    ''' </summary>
    Private _queryTypesFAST As StringCollection
    ''' <summary>
    ''' Set only after GetMetaData finishes without an exception, so the generate button fetches
    ''' metadata until one load succeeds and then reuses it.
    ''' </summary>
    Private _isMetaDataRetrieved As Boolean = False

    ''' <summary>
    ''' Fills the fixed choice lists, then restores the form from My.Settings. MainWindow_Closing
    ''' writes the same settings back, so a field added to one method must also be added to the
    ''' other.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Both query type lists are built before the settings are restored, because setting the
        ' provider below can run cboResultProvider_SelectionChanged, which assigns one of them to
        ' the grid column.
        _queryTypesMS = New System.Collections.Specialized.StringCollection()
        _queryTypesMS.AddRange(New String() {"equals", "contains"})

        _queryTypesFAST = New StringCollection()
        _queryTypesFAST.AddRange(New String() {"contains", "ends-with", "equals", "starts-with", "less-than", "greater-than", "range"})

        'Build up specific collections of items here.
        Dim sortByCol As New StringCollection
        sortByCol.AddRange(New String() {"Ascending", "Descending"})
        cboSortByDirection.ItemsSource = sortByCol
        ' Index 1 is Descending, so a property sort starts as descending;
        ' GetSortByPropertiesElement writes the selected text as the direction attribute.
        cboSortByDirection.SelectedIndex = 1

        ' Column 7 of dgMetadata must be a DataGridComboBoxColumn or this cast throws. Its choices
        ' start as the FAST list, and cboResultProvider_SelectionChanged swaps them when the
        ' provider changes.
        DirectCast(dgMetadata.Columns(7), DataGridComboBoxColumn).ItemsSource = _queryTypesFAST

        ' Set some global settings here.
        txtUsername.Text = My.Settings.Username
        txtDomain.Text = My.Settings.Domain
        txtSiteUrl.Text = My.Settings.Url


        ' The count is shown as text, and GetRangeElement later copies the box text into the Count
        ' element unchanged.
        txtNumResults.Text = My.Settings.ResultsReturned

        ' Both default return-property lists are comma separated; GetReturnPropertiesElement
        ' splits the one that matches the selected provider.
        txtDefaultPropertiesFAST.Text = My.Settings.DefaultPropertiesFAST

        txtDefaultPropertiesMOSS.Text = My.Settings.DefaultPropertiesMOSS

        chkEnableStemming.IsChecked = My.Settings.EnableStemming

        chkTrimDuplicates.IsChecked = My.Settings.TrimDuplicates

        chkImplicitAndBehavior.IsChecked = My.Settings.ImplicitAndBehavior

        chkIncRelevantResults.IsChecked = My.Settings.IncludeRelevantResults

        chkIncSpecialTermsResults.IsChecked = My.Settings.IncludeSpecialTermsResults

        ' The provider is restored before the language: setting a saved SharePoint provider
        ' rebuilds the language list (MSSQL, Keyword), and the saved language is then chosen from it.
        cboResultProvider.SelectedValue = My.Settings.ResultsProvider

        cboQueryLanguage.SelectedValue = My.Settings.QueryLanguage

        ' Spell check is restored through SelectedValue, but CreateQueryXml writes the selected
        ' item's text into EnableSpellCheck.
        cboEnableSpellCheck.SelectedValue = My.Settings.EnableSpellcheck


    End Sub

    ''' <summary>
    ''' Saves the connection and query options so the constructor can restore them. The password box
    ''' is not among them, so the password must be typed again each session.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        My.Settings.Username = txtUsername.Text.Trim
        My.Settings.Domain = txtDomain.Text.Trim
        My.Settings.Url = txtSiteUrl.Text.Trim()
        My.Settings.ResultsReturned = txtNumResults.Text.Trim()

        My.Settings.QueryLanguage = cboQueryLanguage.SelectedValue
        My.Settings.ResultsProvider = cboResultProvider.SelectedValue
        My.Settings.EnableSpellcheck = cboEnableSpellCheck.SelectedValue

        My.Settings.EnableStemming = chkEnableStemming.IsChecked
        My.Settings.TrimDuplicates = chkTrimDuplicates.IsChecked
        My.Settings.ImplicitAndBehavior = chkImplicitAndBehavior.IsChecked
        My.Settings.IncludeRelevantResults = chkIncRelevantResults.IsChecked
        My.Settings.IncludeSpecialTermsResults = chkIncSpecialTermsResults.IsChecked

        My.Settings.DefaultPropertiesFAST = txtDefaultPropertiesFAST.Text
        My.Settings.DefaultPropertiesMOSS = txtDefaultPropertiesMOSS.Text
        ' Save persists the settings; without it the assignments above last only for this run.
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Builds a fresh service proxy from the form's credentials and site URL. If any step throws,
    ''' it shows the message and returns False; on True the caller can use _SearchService.
    ''' </summary>
    Private Function InitWS() As Boolean
        Try
            Dim mUser As String = txtUsername.Text.Trim
            Dim mPass As String = txtPassword.Password
            Dim mDomain As String = txtDomain.Text.Trim


            Dim mCreds As NetworkCredential
            ' A blank domain uses the two-argument NetworkCredential, so the user name is sent
            ' with no domain.
            If mDomain <> String.Empty Then
                mCreds = New NetworkCredential(mUser, mPass, mDomain)
            Else
                mCreds = New NetworkCredential(mUser, mPass)
            End If

            ' The service path is appended with exactly one slash: a URL ending in sites/a and one
            ' ending in sites/a/ both end in sites/a/_vti_bin/search.asmx.
            Dim fixedUrl As String = txtSiteUrl.Text.Trim
            If fixedUrl.EndsWith("/") Then
                fixedUrl += "_vti_bin/search.asmx"
            Else
                fixedUrl += "/_vti_bin/search.asmx"
            End If

            _SearchService = New SearchService.QueryService()
            _SearchService.Url = fixedUrl

            'Pre-enable the "Always authenticate" properties of the WebService
            _SearchService.PreAuthenticate = True
            ' Default credentials are switched off so the explicit NetworkCredential below is the
            ' one presented.
            _SearchService.UseDefaultCredentials = False
            _SearchService.Credentials = mCreds
            ' ServicePointManager is static, so this callback applies to every HTTPS request in
            ' the application domain, not only to this proxy. It is reassigned with the same
            ' method on each call.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ServerCertificateValidationCallback
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' The Boolean result is not used here; failures have already been shown in a message box.
    ''' </summary>
    Private Sub btnGetMetadata_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnGetMetadata.Click
        GetMetaData()
    End Sub


    ''' <summary>
    ''' Fetches the metadata DataSet, adds the columns the grids and builders expect, binds the
    ''' grids and fills the sort and trim-duplicates property lists. Returns False when the service
    ''' call or the table work throws, and resets the cursor on both paths.
    ''' </summary>
    Private Function GetMetaData() As Boolean
        Me.Cursor = Cursors.Wait
        If InitWS() = True Then

            Try
                ' Call the web service and retrieve a dataset containing the list of searchable metadata.
                _metaDS = _SearchService.GetSearchMetadata()
                'Create custom table to hold xRANK info


                Dim newCol As DataColumn = Nothing
                Dim tblXrank As DataTable = Nothing

                If _metaDS IsNot Nothing Then
                    ' The copy is taken before QueryTerm, QueryType and the other columns are
                    ' added to FASTSearchProperties below. The XRANK table therefore holds only
                    ' the service's columns plus its own four; moving this copy later would make
                    ' its own QueryType fail as a duplicate column name.
                    tblXrank = _metaDS.Tables("FASTSearchProperties").Copy()
                    tblXrank.TableName = "FASTXrankProperties"

                    newCol = New DataColumn("BoostTerm", GetType(System.String))
                    ' Every added column has a default, so existing rows get a value and each
                    ' row's element in GetXml carries that column. The LINQ queries read these
                    ' child elements through .Value and need them to be present.
                    newCol.DefaultValue = ""
                    tblXrank.Columns.Add(newCol)

                    newCol = New DataColumn("Weight", GetType(System.String))
                    newCol.DefaultValue = ""
                    tblXrank.Columns.Add(newCol)

                    newCol = New DataColumn("QueryType", GetType(System.String))
                    newCol.DefaultValue = "equals"
                    tblXrank.Columns.Add(newCol)

                    newCol = New DataColumn("BoostAll", GetType(System.String))
                    newCol.DefaultValue = ""
                    tblXrank.Columns.Add(newCol)

                    'Add a checkbox column to select scopes.
                    newCol = New DataColumn("AddScope", GetType(Boolean))
                    ' AddScope drives the scope terms in MakeMSSQLQuery and MakeKeywordQuery; rows
                    ' left False are skipped.
                    newCol.DefaultValue = False
                    _metaDS.Tables("Scopes").Columns.Add(newCol)

                    'Add refinable column to Properties table
                    newCol = New DataColumn("Refinable", GetType(Boolean))
                    newCol.DefaultValue = False
                    _metaDS.Tables("Properties").Columns.Add(newCol)

                    'Add querytext placeholder column to Properties table
                    newCol = New DataColumn("QueryTerm", GetType(System.String))
                    newCol.DefaultValue = ""
                    _metaDS.Tables("Properties").Columns.Add(newCol)

                    'Add query type placeholder column to Properties table
                    newCol = New DataColumn("QueryType", GetType(System.String))
                    ' New rows start on equals, which both the MS list and the FAST list contain,
                    ' so the default is a valid choice under either provider.
                    newCol.DefaultValue = "equals"
                    _metaDS.Tables("Properties").Columns.Add(newCol)

                    'Add sortby placeholder column to Properties table
                    newCol = New DataColumn("SortBy", GetType(System.String))
                    ' The packet's sort direction comes from cboSortByDirection in
                    ' GetSortByPropertiesElement, not from this column.
                    newCol.DefaultValue = "ASC"
                    _metaDS.Tables("Properties").Columns.Add(newCol)

                    'Add refiner flag column to Properties table
                    newCol = New DataColumn("IncludeInRefiner", GetType(Boolean))
                    newCol.DefaultValue = False
                    _metaDS.Tables("Properties").Columns.Add(newCol)

                    'Add results flag column to Properties table
                    newCol = New DataColumn("IncludeInResults", GetType(Boolean))
                    ' IncludeInResults feeds the MSSQL Select list and the packet's Properties
                    ' element.
                    newCol.DefaultValue = False
                    _metaDS.Tables("Properties").Columns.Add(newCol)


                    'Add querytext placeholder column to FASTSearchProperties table
                    newCol = New DataColumn("QueryTerm", GetType(System.String))
                    newCol.DefaultValue = ""
                    _metaDS.Tables("FASTSearchProperties").Columns.Add(newCol)

                    'Add query type placeholder column to FASTSearchProperties table
                    newCol = New DataColumn("QueryType", GetType(System.String))
                    newCol.DefaultValue = "equals"
                    _metaDS.Tables("FASTSearchProperties").Columns.Add(newCol)

                    'Add sortby placeholder column to FASTSearchProperties table
                    newCol = New DataColumn("SortBy", GetType(System.String))
                    newCol.DefaultValue = "ASC"
                    _metaDS.Tables("FASTSearchProperties").Columns.Add(newCol)

                    'Add refiner flag column to FASTSearchProperties table
                    newCol = New DataColumn("IncludeInRefiner", GetType(Boolean))
                    newCol.DefaultValue = False
                    _metaDS.Tables("FASTSearchProperties").Columns.Add(newCol)

                    'Add results flag column to FASTSearchProperties table
                    newCol = New DataColumn("IncludeInResults", GetType(Boolean))
                    newCol.DefaultValue = False
                    _metaDS.Tables("FASTSearchProperties").Columns.Add(newCol)




                End If


                ' The XRANK table is added to the same DataSet, so AddXRANKToQuery can find its
                ' rows as FASTXrankProperties elements in the DataSet XML.
                _metaDS.Tables.Add(tblXrank) 'Add custom XRANK properties to metadataset

                _metaDS.Tables("FASTSearchProperties").AcceptChanges()

                ' AcceptChanges marks every row, with its default values, as unchanged; after this
                ' only the user's grid edits are pending changes.
                _metaDS.AcceptChanges()
                tblXrank.AcceptChanges()

                'Re-sort all of the table views.

                _metaDS.Tables("FASTSearchProperties").DefaultView.Sort = "Name ASC"
                ' A grid bound to a DataTable shows its DefaultView, so these sorts order the rows
                ' by name on screen. The XML read by the query builders keeps the table's own row
                ' order.
                _metaDS.Tables("Properties").DefaultView.Sort = "Name ASC"
                _metaDS.Tables("Scopes").DefaultView.Sort = "Name ASC"
                tblXrank.DefaultView.Sort = "Name ASC"


                dgScopes.DataContext = _metaDS.Tables("Scopes")


                dgXRANK.DataContext = tblXrank 'Add the new XRANK table
                ' Column 1 of dgXRANK is its Query Type combo. The XRANK grid is bound whatever
                ' the provider, so XRANK works after a switch to FAST.
                DirectCast(dgXRANK.Columns(1), DataGridComboBoxColumn).ItemsSource = _queryTypesFAST

                ' The provider combo's item text picks which table the metadata grid edits:
                ' FASTSearchProperties for FAST, Properties for any other text. The builders still
                ' see both tables, because they read the full DataSet XML.
                Dim selectedProviderText As String = CType(cboResultProvider.SelectedItem, ComboBoxItem).Content
                If selectedProviderText = "FAST" Then
                    dgMetadata.DataContext = _metaDS.Tables("FASTSearchProperties")

                Else
                    dgMetadata.DataContext = _metaDS.Tables("Properties")
                End If

                ' SetSortingProperties needs _metaDS and the provider choice, and both are set by
                ' this point.
                SetSortingProperties()

                'We've got the metadata. Now we need a sorted list of integer managed properties for use in trim duplicates

                Dim sortedProps As New StringCollection
                ' GetXml writes each row as an element named after its table with one child per
                ' column. Every LINQ query in this class relies on that shape.
                Dim mpXDoc As XDocument = XDocument.Load(New StringReader(_metaDS.GetXml))
                ' Only FAST properties whose Type is System.Int32 are offered as the
                ' trim-duplicates basis.
                Dim mpQuery As IEnumerable(Of XElement) = From rp In mpXDoc.Descendants("FASTSearchProperties")
                                                          Where rp.Element("Type").Value = "System.Int32" _
                                                          Select rp


                For Each mpElement As XElement In mpQuery
                    Dim mpName As String = mpElement.Element("Name").Value
                    sortedProps.Add(mpName)
                Next
                ' Sort them a-z.
                ArrayList.Adapter(sortedProps).Sort()
                ' ArrayList.Adapter sorts the StringCollection in place through its IList, so the
                ' combo receives the names in ascending order.
                cboTrimDuplicateOnProp.ItemsSource = sortedProps

                ' Set last, so a failure anywhere above leaves the flag False and the next
                ' generate click fetches again.
                _isMetaDataRetrieved = True


            Catch ex As Exception
                Me.Cursor = Cursors.Arrow
                MessageBox.Show(ex.Message)
                Return False
            End Try
        End If
        Me.Cursor = Cursors.Arrow
        Return True
    End Function


    ''' <summary>
    ''' Generates the packet and fetches metadata first if no load has succeeded yet. If that fetch
    ''' returns False, no packet is built.
    ''' </summary>
    Private Sub btnGenerateQuery_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnGenerateQuery.Click
        If _isMetaDataRetrieved Then
            CreateQueryXml()
        Else
            If GetMetaData() Then
                CreateQueryXml()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the packet text exactly as it stands in txtQuery, so hand edits made after generating
    ''' are kept. Query returns the response as a string, and the results window receives it along
    ''' with the connection values.
    ''' </summary>
    Private Sub btnRunQuery_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRunQuery.Click
        ' Rebuilds the proxy so the credentials and URL now in the form apply to this call.
        InitWS()

        Me.Cursor = Cursors.Wait

        Try
            Dim tempQuery As String = txtQuery.Text
            Dim results As String = _SearchService.Query(tempQuery)
            Dim queryWin As New SearchResultsWindow()

            queryWin.SetResultsWinProperties_Query(tempQuery, results)
            queryWin.Username = txtUsername.Text.Trim
            queryWin.Password = txtPassword.Password
            queryWin.Domain = txtDomain.Text.Trim
            queryWin.WebserviceUrl = txtSiteUrl.Text.Trim()


            queryWin.Show()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Same flow as btnRunQuery_Click, except that QueryEx returns the results as a DataSet and the
    ''' window is filled through SetResultsWinProperties_QueryEx.
    ''' </summary>
    Private Sub btnRunQueryEx_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRunQueryEx.Click
        InitWS()

        Me.Cursor = Cursors.Wait

        Try
            Dim tempQuery As String = txtQuery.Text
            Dim results As DataSet = _SearchService.QueryEx(tempQuery)

            Dim queryWin As New SearchResultsWindow()
            queryWin.SetResultsWinProperties_QueryEx(tempQuery, results)
            queryWin.Username = txtUsername.Text.Trim
            queryWin.Password = txtPassword.Password
            queryWin.Domain = txtDomain.Text.Trim
            queryWin.WebserviceUrl = txtSiteUrl.Text.Trim


            queryWin.Show()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Rebuilds the language list for the chosen provider and rebinds the metadata grid to that
    ''' provider's table when metadata is loaded. It also swaps the query type choices in column 7.
    ''' Each new first item is marked selected before it is added, so the language combo selects it.
    ''' </summary>
    Private Sub cboResultProvider_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboResultProvider.SelectionChanged
        Dim selectedItem As ComboBoxItem = cboResultProvider.SelectedItem
        ' Any content other than FAST takes the second branch, which offers MSSQL and Keyword.
        If selectedItem.Content = "FAST" Then
            ' Clearing the items also clears the selection, which is why
            ' cboQueryLanguage_SelectionChanged checks for Nothing.
            cboQueryLanguage.Items.Clear()

            Dim itemA As ComboBoxItem = New ComboBoxItem()
            itemA.Content = "FQL"
            itemA.IsSelected = True

            Dim itemB As ComboBoxItem = New ComboBoxItem()
            itemB.Content = "Keyword"

            cboQueryLanguage.Items.Add(itemA)
            cboQueryLanguage.Items.Add(itemB)

            ' Before metadata is fetched _metaDS is Nothing, so only the language list and column
            ' choices change; GetMetaData binds the grid later.
            If Not _metaDS Is Nothing Then
                dgMetadata.DataContext = _metaDS.Tables("FASTSearchProperties")
                SetSortingProperties()
            End If

            ' The null check covers a call made before the grid field is set.
            If Not dgMetadata Is Nothing Then
                DirectCast(dgMetadata.Columns(7), DataGridComboBoxColumn).ItemsSource = _queryTypesFAST
            End If
        Else
            cboQueryLanguage.Items.Clear()
            Dim itemA As ComboBoxItem = New ComboBoxItem()
            itemA.Content = "MSSQL"
            itemA.IsSelected = True

            Dim itemB As ComboBoxItem = New ComboBoxItem()
            itemB.Content = "Keyword"

            cboQueryLanguage.Items.Add(itemA)
            cboQueryLanguage.Items.Add(itemB)

            If Not _metaDS Is Nothing Then
                dgMetadata.DataContext = _metaDS.Tables("Properties")
                SetSortingProperties()
            End If

            If Not dgMetadata Is Nothing Then
                ' Under the non-FAST provider only equals and contains are offered, matching the
                ' two cases MakeMSSQLQuery turns into conditions.
                DirectCast(dgMetadata.Columns(7), DataGridComboBoxColumn).ItemsSource = _queryTypesMS
            End If

        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the language combo's item text; any other text yields an empty query.
    ''' </summary>
    Private Function CreateQueryText() As String
        Dim result As String = String.Empty
        Dim selectedLanguage As String = CType(cboQueryLanguage.SelectedItem, ComboBoxItem).Content
        If selectedLanguage = "FQL" Then
            result = MakeFQLQuery()
        ElseIf selectedLanguage = "Keyword" Then
            result = MakeKeywordQuery()
        ElseIf selectedLanguage = "MSSQL" Then
            result = MakeMSSQLQuery()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds a full-text SQL query. The Select list is six fixed columns plus every Properties row
    ''' flagged IncludeInResults. The WHERE clause comes from the query box text, per-property terms
    ''' and checked scopes. Returns an empty string when none of these exists or when a flagged
    ''' property is not retrievable.
    ''' </summary>
    Private Function MakeMSSQLQuery() As String
        Dim metapropsTable As DataTable = dgMetadata.DataContext
        ' The whole DataSet is serialized, so the query below picks the Properties table by
        ' element name whatever table the grid is bound to.
        Dim doc As XDocument = XDocument.Load(New StringReader(metapropsTable.DataSet.GetXml))

        'Grab properties to be returned
        Dim mpQuery As IEnumerable(Of XElement) = From rp In doc.Descendants("Properties")
                                                  Where CBool(rp.Element("IncludeInResults").Value)
                                                  Select rp

        Dim tempQuery As String
        Dim qtPropertycollection As StringCollection
        Dim retCount As Integer = 1


        Dim sbReturnProps As New System.Text.StringBuilder()
        tempQuery = txtQueryTerms.Text.Trim

        qtPropertycollection = New System.Collections.Specialized.StringCollection()
        ' These six columns are always selected, and flagged properties follow in lower case.
        ' Checking Author gives Select Rank, Title, Path, Description, Write, Size, author FROM
        ' Scope().
        qtPropertycollection.AddRange(New String() {"Rank", "Title", "Path", "Description", "Write", "Size"})

        For Each element As XElement In mpQuery
            Dim prop As String = element.Element("Name").Value

            'List out check of elements.
            If Not CBool(element.Element("Retrievable").Value) Then
                MessageBox.Show("Managed Property: " & prop & vbCrLf & "Not retrievable",
                                "Error",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Return String.Empty
            End If

            qtPropertycollection.Add(prop.ToLower)
        Next

        sbReturnProps.Append("Select ")
        retCount = 1

        ' The counter puts a comma after every item except the last: with three items, counts 1
        ' and 2 append a comma and count 3 does not.
        For Each retProp In qtPropertycollection
            sbReturnProps.Append(retProp)
            If retCount < qtPropertycollection.Count Then
                sbReturnProps.Append(", ")
            End If
            retCount += 1

        Next

        sbReturnProps.Append(" FROM Scope() ")

        'First, grab only the checked scopes
        Dim checkedScopes As DataTable = dgScopes.DataContext
        Dim scopeXDoc As XDocument = XDocument.Load(New StringReader(checkedScopes.DataSet.GetXml))
        Dim scopeQuery As IEnumerable(Of XElement) = From sp In scopeXDoc.Descendants("Scopes")
                                        Where CBool(sp.Element("AddScope").Value)
                                        Select sp

        'Next, grab any querytext from metadata
        Dim fullTextQuery As IEnumerable(Of XElement) = From rp In doc.Descendants("Properties")
                                                        Where Not rp.Element("QueryTerm").Value = String.Empty
                                                        Select rp
        'If there's either a query string or a property query term, then do the query
        If tempQuery <> String.Empty OrElse fullTextQuery.Count > 0 OrElse scopeQuery.Count > 0 Then

            ' Each of the three sources may be empty, and the joins below add AND only between
            ' parts that exist. Text budget with FREETEXT, Author equals Smith and scope All Sites
            ' give WHERE FREETEXT(DefaultProperties, 'budget')  AND ("Author" = 'Smith') AND
            ' (("SCOPE"='All Sites')) ORDER BY "Rank" DESC.
            Dim whereClause As New System.Text.StringBuilder()
            whereClause.Append("WHERE ")

            If tempQuery <> "" Then
                ' Only the predicate text CONTAINS builds a CONTAINS phrase; any other text builds
                ' FREETEXT over DefaultProperties.
                Dim qtp As String = CType(cboQTPredicate.SelectedItem, ComboBoxItem).Content
                If qtp = "CONTAINS" Then
                    ' The text is wrapped in double quotes inside the single-quoted literal, so
                    ' CONTAINS treats it as one phrase: budget report becomes CONTAINS ('"budget
                    ' report"'). An apostrophe is doubled so it does not end the literal; this
                    ' branch does not pass through EncodeCriteria, the FREETEXT branch does.
                    whereClause.Append("CONTAINS ('""" & tempQuery.Replace("'", "''") & """') ")
                Else
                    ' In FREETEXT the text passes through EncodeCriteria, so an ampersand reaches
                    ' the query as &amp;.
                    whereClause.Append("FREETEXT(DefaultProperties, '")
                    whereClause.Append(EncodeCriteria(tempQuery) & "') ")
                End If

            End If

            'Note: Need to create a collection of querystrings for combining only.
            Dim qtCollection As New StringCollection
            If fullTextQuery.Count > 0 Then
                For Each element As XElement In fullTextQuery
                    Dim mpName As String = element.Element("Name").Value
                    ' Apostrophes in a property term are doubled so they stay inside the
                    ' single-quoted literal: O'Neil becomes 'O''Neil'.
                    Dim mpQueryTerm As String = element.Element("QueryTerm").Value.Replace("'", "''")
                    Dim mpType As String = element.Element("Type").Value
                    ' The query type is lower-cased before matching. Any value other than equals
                    ' or contains adds no condition for that property.
                    Dim mpQueryType As String = element.Element("QueryType").Value.ToLower

                    If mpQueryType = "equals" Then
                        ' The property name is double-quoted as a column identifier and compared
                        ' with the term as a string literal.
                        qtCollection.Add("(""" & mpName & """ = '" & mpQueryTerm & "')")
                    ElseIf mpQueryType = "contains" Then
                        qtCollection.Add("CONTAINS(""" & mpName & """, '" & mpQueryTerm & "')")
                    End If
                Next
            End If

            Dim scopeQT As New StringCollection
            If scopeQuery.Count > 0 Then
                For Each element As XElement In scopeQuery
                    Dim mpScope As String = element.Element("Name").Value
                    ' Each checked scope becomes a SCOPE equality. The scopes are ORed inside one
                    ' group, and the group is ANDed with the rest, so a result needs to match only
                    ' one scope.
                    scopeQT.Add("(""SCOPE""='" & mpScope & "')")

                Next
            End If
            Dim counter As Integer = 1

            'Join the querystring and the property conditions.
            If tempQuery <> String.Empty And qtCollection.Count > 0 Then
                ' The AND between the text condition and the property conditions is added only
                ' when both exist.
                whereClause.Append(" AND ")
            End If

            For Each qt In qtCollection
                whereClause.Append(qt)
                If counter < qtCollection.Count Then
                    whereClause.Append(" AND ")
                End If
                counter += 1

            Next

            If scopeQT.Count > 0 Then
                'only add an "AND" if there's a querystring or a property condition.
                If tempQuery <> String.Empty Or qtCollection.Count > 0 Then
                    whereClause.Append(" AND ")
                End If

                whereClause.Append("(")
                Dim counter2 As Integer = 1
                For Each qt In scopeQT
                    If counter2 <> 1 Then
                        whereClause.Append(" OR ")
                    End If
                    whereClause.Append(qt)

                    counter2 += 1
                Next
                whereClause.Append(")")
            End If

            ' Results are always ordered by Rank descending here; the sort controls affect only
            ' the packet's SortByProperties element.
            whereClause.Append(" ORDER BY ""Rank"" DESC")

            Return sbReturnProps.ToString & whereClause.ToString

        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Builds a keyword query by joining with spaces the query box text, one scope term per checked
    ''' scope and one name:"term" per FAST property that has a term and is full-text queryable. The
    ''' property query type is read but not applied, so every property term is a plain match.
    ''' </summary>
    Private Function MakeKeywordQuery() As String
        Dim metapropsTable As DataTable = dgMetadata.DataContext
        Dim doc As XDocument = XDocument.Load(New StringReader(metapropsTable.DataSet.GetXml))

        Dim qtCollection As New StringCollection
        ' The query box text is always the first item, even when empty, so an empty box makes the
        ' result start with a space.
        qtCollection.Add(txtQueryTerms.Text.Trim)

        'Grab only the checked scopes
        Dim checkedScopes As DataTable = dgScopes.DataContext
        Dim scopeXDoc As XDocument = XDocument.Load(New StringReader(checkedScopes.DataSet.GetXml))
        Dim scopeQuery As IEnumerable(Of XElement) = From sp In scopeXDoc.Descendants("Scopes")
                                        Where CBool(sp.Element("AddScope").Value)
                                        Select sp

        If scopeQuery.Count > 0 Then
            For Each element As XElement In scopeQuery
                Dim mpScope As String = element.Element("Name").Value
                qtCollection.Add("scope:""" & mpScope & """")

            Next
        End If

        'if any properties for fast keyword queryability
        'Grab properties with a query term
        Dim mpQuery As IEnumerable(Of XElement) = From rp In doc.Descendants("FASTSearchProperties")
                                                  Where Not rp.Element("QueryTerm").Value = String.Empty
                                                  Select rp

        ' FAST properties are read whichever provider is selected, because the DataSet XML holds
        ' every table.
        If mpQuery.Count > 0 Then
            For Each element As XElement In mpQuery

                ' Properties whose FullTextQueriable is false are skipped even when a term was
                ' entered.
                Dim mpFTQ As Boolean = CBool(element.Element("FullTextQueriable").Value)
                If mpFTQ Then
                    Dim mpName As String = element.Element("Name").Value.ToLower
                    Dim mpQueryType As String = element.Element("QueryType").Value
                    Dim mpQueryTerm As String = element.Element("QueryTerm").Value

                    ' Names are lower-cased and terms double-quoted: Title with term quarterly
                    ' budget gives title:"quarterly budget".
                    Dim outString As String = String.Format("{0}:""{1}""",
                                                            mpName,
                                                            mpQueryTerm)
                    qtCollection.Add(outString)
                End If

            Next
        End If

        Dim sbReturnProps As New System.Text.StringBuilder()

        'Grab the querystring
        For Each qt As String In qtCollection
            ' Every item, the last one included, is followed by a space, so the result ends with a
            ' trailing space.
            sbReturnProps.Append(qt & " ")

        Next

        Return sbReturnProps.ToString
    End Function

    ''' <summary>
    ''' Builds an FQL expression from the query box text and each full-text queryable FAST property
    ''' that has a term. Several clauses are joined with and(), and the result goes through
    ''' AddXRANKToQuery. Scopes are not used. With no clause it returns an empty string and skips
    ''' XRANK.
    ''' </summary>
    Private Function MakeFQLQuery() As String
        Dim rpt As DataTable = dgMetadata.DataContext
        Dim doc As XDocument = XDocument.Load(New StringReader(rpt.DataSet.GetXml))
        Dim mpQuery As IEnumerable(Of XElement)
        Dim qtCollection As New StringCollection
        Dim str As String = txtQueryTerms.Text.Trim
        Dim retProps As String = String.Empty
        ' The string mode combo's item text becomes the Mode parameter of the string() operator.
        Dim stringMode As String = CType(cboStringMode.SelectedItem, ComboBoxItem).Content

        'Make the query string first, if any.
        If str <> String.Empty Then
            ' The text goes inside double quotes as typed: budget report becomes string("budget
            ' report", Mode="x"), where x is the combo text.
            qtCollection.Add(String.Format("string(""{0}"", Mode=""{1}"")",
                                           str,
                                           stringMode))
        End If

        'if any properties for fqlable
        'Grab properties with a query term
        mpQuery = From rp In doc.Descendants("FASTSearchProperties")
                  Where Not rp.Element("QueryTerm").Value = String.Empty
                  Select rp

        If mpQuery.Count > 0 Then
            For Each element As XElement In mpQuery

                Dim mpFTQ As Boolean = CBool(element.Element("FullTextQueriable").Value)
                If mpFTQ Then
                    ' GetFilterQuery picks the builder from the property's Type column.
                    retProps = GetFilterQuery(element)
                    qtCollection.Add(retProps)
                End If

            Next
        End If

        If qtCollection.Count > 0 Then

            ' Two or more clauses are wrapped in and() with comma separators. Text budget plus
            ' Size greater than 10 give and(string("budget", Mode="x"), filter(size:range(10, max,
            ' from="GT"))). A single clause is passed on unwrapped.
            If qtCollection.Count > 1 Then
                Dim sb As New System.Text.StringBuilder
                sb.Append("and(")
                Dim counter As Integer = 1
                For Each qt As String In qtCollection
                    sb.Append(qt)
                    If counter < qtCollection.Count Then
                        sb.Append(", ")
                    End If
                    counter += 1
                Next
                sb.Append(")")

                Return AddXRANKToQuery(sb.ToString)
            Else
                'There's only 1 clause.
                Return AddXRANKToQuery(qtCollection.Item(0))
            End If

        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Chooses a filter builder from the property's type name, compared in lower case. Unlisted
    ''' types such as System.Int64 fall back to the string builder, and System.Double uses
    ''' GetFilterQueryFloat.
    ''' </summary>
    Private Function GetFilterQuery(ByVal mpElement As XElement) As String
        Dim retVal As String = String.Empty
        Dim mpType As String = mpElement.Element("Type").Value.ToLower

        Select Case mpType
            Case "system.int32"
                retVal = GetFilterQueryInt(mpElement)
            Case "system.datetime"
                retVal = GetFilterQueryDateTime(mpElement)
            Case "system.string"
                retVal = GetFilterQueryString(mpElement)
            Case "system.boolean"
                retVal = GetFilterQueryBoolean(mpElement)
            Case "system.decimal"
                retVal = GetFilterQueryDecimal(mpElement)
            Case "system.double"
                retVal = GetFilterQueryFloat(mpElement)
            Case Else
                retVal = GetFilterQueryString(mpElement)
        End Select

        Return retVal

    End Function

    ''' <summary>
    ''' Builds a filter for a text property with the name lower-cased and the term double-quoted.
    ''' Title with term budget gives filter(title:string("budget")) for contains and
    ''' filter(title:equals("budget")) for equals; starts-with and ends-with follow the equals form
    ''' with their own operator name.
    ''' </summary>
    Private Function GetFilterQueryString(ByVal mpElement As XElement) As String
        Dim retVal As String = String.Empty
        Dim mpName As String = String.Empty
        Dim mpQueryType As String = String.Empty
        Dim mpQueryTerm As String = String.Empty

        mpQueryType = mpElement.Element("QueryType").Value
        mpQueryTerm = mpElement.Element("QueryTerm").Value
        mpName = mpElement.Element("Name").Value.ToLower
        Select Case mpQueryType
            Case "contains"
                mpQueryTerm = "string(""" & mpQueryTerm & """)"
                retVal = String.Format("filter({0}:{1})",
                                      mpName,
                                      mpQueryTerm)
            Case "equals"
                mpQueryTerm = """" & mpQueryTerm & """"
                retVal = String.Format("filter({0}:{1}({2}))",
                                       mpName,
                                       mpQueryType,
                                       mpQueryTerm)
            Case "starts-with"
                mpQueryTerm = """" & mpQueryTerm & """"
                retVal = String.Format("filter({0}:{1}({2}))",
                                       mpName,
                                       mpQueryType,
                                       mpQueryTerm)
            Case "ends-with"
                mpQueryTerm = """" & mpQueryTerm & """"
                retVal = String.Format("filter({0}:{1}({2}))",
                                       mpName,
                                       mpQueryType,
                                       mpQueryTerm)
            ' Any other query type wraps a string() term in that operator: less-than with m gives
            ' filter(title:less-than(string("m"))).
            Case Else
                mpQueryTerm = "string(""" & mpQueryTerm & """)"
                retVal = String.Format("filter({0}:{1}({2}))",
                                       mpName,
                                       mpQueryType,
                                       mpQueryTerm)
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Builds a filter for a date property. Outside the range case the term is parsed with
    ''' DateTime.Parse under the current culture and rewritten as year-month-day with dashes; a term
    ''' that does not parse is kept as typed.
    ''' </summary>
    Private Function GetFilterQueryDateTime(ByVal mpElement As XElement) As String
        Dim retVal As String = String.Empty
        Dim mpName As String = String.Empty
        Dim mpQueryType As String = String.Empty
        Dim mpQueryTerm As String = String.Empty

        mpQueryType = mpElement.Element("QueryType").Value
        mpQueryTerm = mpElement.Element("QueryTerm").Value
        mpName = mpElement.Element("Name").Value.ToLower

        ' Range terms skip this step because they hold two dates, which are parsed separately
        ' below.
        If Not mpQueryType = "range" Then
            Try
                Dim tdt As DateTime = DateTime.Parse(mpQueryTerm)
                mpQueryTerm = tdt.ToString("yyyy'-'MM'-'dd")
            Catch ex As Exception

            End Try
        End If

        Select Case mpQueryType
            Case "greater-than"
                mpQueryTerm = "datetime(""" & mpQueryTerm & """)"
                ' Greater-than and less-than become one-sided ranges with max or min as the open
                ' end: greater-than on Write gives filter(write:range(datetime("..."), max,
                ' from="GT")).
                retVal = String.Format("filter({0}:range({1}, max, from=""GT""))",
                                       mpName,
                                       mpQueryTerm)
            Case "less-than"
                mpQueryTerm = "datetime(""" & mpQueryTerm & """)"
                retVal = String.Format("filter({0}:range(min,{1}, to=""LT""))",
                                       mpName,
                                       mpQueryTerm)
            Case "equals"
                mpQueryTerm = "datetime(""" & mpQueryTerm & """)"
                retVal = String.Format("filter({0}:{1})",
                                       mpName,
                                       mpQueryTerm)
            Case "range"

                Try
                    ' A range term holds two dates separated by a comma, and both are parsed and
                    ' reformatted. A term with no comma or with an unparseable date makes the
                    ' whole clause filter(DATEFORMATERROR), so the bad value shows up in the
                    ' generated query.
                    Dim arrDates() As String = mpQueryTerm.Split(",")
                    Dim minDate As String = arrDates(0)
                    Dim maxDate As String = arrDates(1)

                    Dim tdt As DateTime = DateTime.Parse(minDate)
                    Dim minDate1 As String = tdt.ToString("yyyy'-'MM'-'dd")

                    tdt = DateTime.Parse(maxDate)
                    Dim maxDate1 As String = tdt.ToString("yyyy'-'MM'-'dd")

                    minDate1 = "datetime(""" & minDate1 & """)"
                    maxDate1 = "datetime(""" & maxDate1 & """)"

                    retVal = String.Format("filter({0}:range({1}, {2}))",
                                           mpName,
                                           minDate1,
                                           maxDate1)
                Catch ex As Exception
                    retVal = String.Format("filter(DATEFORMATERROR)",
                                           mpName,
                                           mpQueryTerm)
                End Try

            Case Else
                mpQueryTerm = "datetime(""" & mpQueryTerm & """)"
                retVal = String.Format("filter({0}:{1})",
                                       mpName,
                                       mpQueryTerm)

        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Builds a filter for an integer property with the term inserted as typed. For Size with term
    ''' 10, greater-than gives filter(size:range(10, max, from="GT")) and less-than gives
    ''' filter(size:range(min,10, to="LT")). Equals and any other type give filter(size=10).
    ''' </summary>
    Private Function GetFilterQueryInt(ByVal mpElement As XElement) As String
        Dim retVal As String = String.Empty
        Dim mpName As String = String.Empty
        Dim mpQueryType As String = String.Empty
        Dim mpQueryTerm As String = String.Empty

        mpQueryType = mpElement.Element("QueryType").Value
        mpQueryTerm = mpElement.Element("QueryTerm").Value
        mpName = mpElement.Element("Name").Value.ToLower
        Select Case mpQueryType
            Case "greater-than"
                retVal = String.Format("filter({0}:range({1}, max, from=""GT""))",
                                       mpName,
                                       mpQueryTerm)
            Case "less-than"
                retVal = String.Format("filter({0}:range(min,{1}, to=""LT""))",
                                       mpName,
                                       mpQueryTerm)
            Case "equals"
                retVal = String.Format("filter({0}={1})",
                                       mpName,
                                       mpQueryTerm)
            ' For range the user types both ends, such as 10,20, giving filter(size:range(10,20,
            ' from="GE", to="LT")), which includes 10 and excludes 20.
            Case "range"
                retVal = String.Format("filter({0}:range({1}, from=""GE"", to=""LT""))",
                                       mpName,
                                       mpQueryTerm)
            Case Else
                retVal = String.Format("filter({0}={1})",
                                       mpName,
                                       mpQueryTerm)
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Decimal properties follow the same rules and formats as GetFilterQueryInt, with the term
    ''' inserted as typed.
    ''' </summary>
    Private Function GetFilterQueryDecimal(ByVal mpElement As XElement) As String
        Dim retVal As String = String.Empty
        Dim mpName As String = String.Empty
        Dim mpQueryType As String = String.Empty
        Dim mpQueryTerm As String = String.Empty

        mpQueryType = mpElement.Element("QueryType").Value
        mpQueryTerm = mpElement.Element("QueryTerm").Value
        mpName = mpElement.Element("Name").Value.ToLower
        Select Case mpQueryType
            Case "greater-than"
                retVal = String.Format("filter({0}:range({1}, max, from=""GT""))",
                                       mpName,
                                       mpQueryTerm)
            Case "less-than"
                retVal = String.Format("filter({0}:range(min,{1}, to=""LT""))",
                                       mpName,
                                       mpQueryTerm)
            Case "equals"
                retVal = String.Format("filter({0}={1})",
                                       mpName,
                                       mpQueryTerm)
            Case "range"
                retVal = String.Format("filter({0}:range({1}, from=""GE"", to=""LT""))",
                                       mpName,
                                       mpQueryTerm)
            Case Else
                retVal = String.Format("filter({0}={1})",
                                       mpName,
                                       mpQueryTerm)
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Double properties also use the integer formats. The term text goes into the filter
    ''' unchanged, so its decimal separator is whatever was typed.
    ''' </summary>
    Private Function GetFilterQueryFloat(ByVal mpElement As XElement) As String
        Dim retVal As String = String.Empty
        Dim mpName As String = String.Empty
        Dim mpQueryType As String = String.Empty
        Dim mpQueryTerm As String = String.Empty

        mpQueryType = mpElement.Element("QueryType").Value
        mpQueryTerm = mpElement.Element("QueryTerm").Value
        mpName = mpElement.Element("Name").Value.ToLower
        Select Case mpQueryType
            Case "greater-than"
                retVal = String.Format("filter({0}:range({1}, max, from=""GT""))",
                                       mpName,
                                       mpQueryTerm)
            Case "less-than"
                retVal = String.Format("filter({0}:range(min,{1}, to=""LT""))",
                                       mpName,
                                       mpQueryTerm)
            Case "equals"
                retVal = String.Format("filter({0}={1})",
                                       mpName,
                                       mpQueryTerm)
            Case "range"
                retVal = String.Format("filter({0}:range({1}, from=""GE"", to=""LT""))",
                                           mpName,
                                           mpQueryTerm)
            Case Else
                retVal = String.Format("filter({0}={1})",
                                       mpName,
                                       mpQueryTerm)
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Boolean properties have only an equality form, and both branches produce it: IsDocument with
    ''' term true gives filter(isdocument=true).
    ''' </summary>
    Private Function GetFilterQueryBoolean(ByVal mpElement As XElement) As String
        Dim retVal As String = String.Empty
        Dim mpName As String = String.Empty
        Dim mpQueryType As String = String.Empty
        Dim mpQueryTerm As String = String.Empty

        mpQueryType = mpElement.Element("QueryType").Value
        mpQueryTerm = mpElement.Element("QueryTerm").Value
        mpName = mpElement.Element("Name").Value.ToLower
        Select Case mpQueryType
            Case "equals"
                retVal = String.Format("filter({0}={1})",
                                       mpName,
                                       mpQueryTerm)
            Case Else
                retVal = String.Format("filter({0}={1})",
                                       mpName,
                                       mpQueryTerm)
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Wraps an FQL expression in xrank() when the XRANK box is checked and at least one boost
    ''' exists. There is one boost per FASTXrankProperties row with a BoostTerm, plus the optional
    ''' general term. Any exception returns the query unboosted.
    ''' </summary>
    Private Function AddXRANKToQuery(ByVal queryText As String) As String
        Try
            ' IsChecked is nullable; comparing it with True treats an indeterminate box as
            ' unchecked.
            If chkXRANK.IsChecked = True Then

                'Scrape out the checked stuff here...
                Dim xrankTable As DataTable = dgXRANK.DataContext
                Dim doc As XDocument = XDocument.Load(New StringReader(xrankTable.DataSet.GetXml))

                Dim xrankCollection As New StringCollection
                Dim mpQuery As IEnumerable(Of XElement) = From rp In doc.Descendants("FASTXrankProperties")
                                                          Where Not rp.Element("BoostTerm").Value = String.Empty
                                                          Select rp


                Dim parsedQuery As String = String.Empty
                For Each element As XElement In mpQuery
                    Dim mpName As String = element.Element("Name").Value.ToLower
                    Dim mpQueryType As String = element.Element("QueryType").Value
                    Dim mpBoostTerm As String = element.Element("BoostTerm").Value

                    'Since 'contains' is only valid for string properties, just make it 'string'.
                    If mpQueryType.ToLower = "contains" Then
                        mpQueryType = "string"
                    End If

                    ' Each boost has the form name:operator("term"). Title with contains and
                    ' finance gives title:string("finance"), and with equals it gives
                    ' title:equals("finance").
                    parsedQuery = String.Format("{0}:{1}(""{2}"")",
                                                mpName,
                                                mpQueryType,
                                                mpBoostTerm)
                    xrankCollection.Add(parsedQuery)
                Next

                If txtXRANKBoostTerm.Text.Trim <> String.Empty Then
                    'Add the general term here
                    Dim genCriteria As String = txtXRANKBoostTerm.Text.Trim
                    ' The general term is a string() boost with no property, added after the
                    ' per-property boosts.
                    Dim genQuery As String = String.Format("{0}(""{1}"")",
                                            "string",
                                            genCriteria)
                    xrankCollection.Add(genQuery)
                End If


                If xrankCollection.Count > 0 Then

                    Dim sbReturnProps As New System.Text.StringBuilder()
                    'Add the searchtext.
                    sbReturnProps.Append("xrank(" & queryText & ", ")

                    'Grab the querystring
                    Dim i As Integer = 1
                    For Each qt As String In xrankCollection
                        sbReturnProps.Append(qt)
                        'Add parameter delimiter as needed.
                        If i < xrankCollection.Count Then
                            sbReturnProps.Append(", ")
                        End If
                        i += 1

                    Next

                    'Add weight
                    Dim xrankweight As String = txtXRANKWeight.Text.Trim
                    ' A blank weight box gives boost=100. With query Q, one boost
                    ' title:string("finance") and a blank weight, the result is xrank(Q,
                    ' title:string("finance"), boost=100, boostall=b), where b is the boost-all
                    ' combo text in lower case.
                    If xrankweight = String.Empty Then
                        xrankweight = "100"
                    End If

                    sbReturnProps.Append(", boost=" & xrankweight)

                    'Add boostAll param
                    Dim xrankboosta As String = CType(cboXRANKBoostAll.SelectedItem, ComboBoxItem).Content
                    ' The boost-all combo's item text is lower-cased before it is written.
                    sbReturnProps.Append(", boostall=" & xrankboosta.ToLower)

                    'Close parenthesis.
                    sbReturnProps.Append(")")

                    Return sbReturnProps.ToString
                Else
                    Return queryText

                End If

            Else
                Return queryText
            End If

        Catch ex As Exception
            ' Any error while reading the XRANK grid or its combos falls back to the unboosted
            ' query, so packet generation continues without the boost.
            Return queryText
        End Try
    End Function

    ''' <summary>
    ''' HTML-encodes the text for the FREETEXT literal, then replaces any apostrophes left with %27;
    ''' budget &amp; plans becomes budget &amp;amp; plans.
    ''' </summary>
    Private Function EncodeCriteria(ByVal Value As String) As String

        ' Return the HTML encoded value.
        EncodeCriteria = System.Net.WebUtility.HtmlEncode(Value)

        EncodeCriteria = EncodeCriteria.Replace("'", "%27")

    End Function


    ''' <summary>
    ''' Turns the scopes grid off for FQL, since MakeFQLQuery ignores scopes, and on for Keyword and
    ''' MSSQL, which both add checked scopes.
    ''' </summary>
    Private Sub cboQueryLanguage_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboQueryLanguage.SelectionChanged
        ' SelectedItem is Nothing while the provider handler clears and refills the list, so that
        ' intermediate event is skipped.
        If cboQueryLanguage.SelectedItem Is Nothing = False Then

            Dim selectedItem As String = CType(cboQueryLanguage.SelectedItem, ComboBoxItem).Content
            'Disable scope running for FQL queries
            If selectedItem = "FQL" Then
                dgScopes.IsEnabled = False
            ElseIf selectedItem = "Keyword" Then
                dgScopes.IsEnabled = True
            ElseIf selectedItem = "MSSQL" Then
                dgScopes.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The property, keep-count and include-ID controls are editable only while trimming on a
    ''' chosen property is checked; GetTrimDuplicatesElement reads the property and keep count.
    ''' </summary>
    Private Sub chkTrimDuplicatesSetProperty_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkTrimDuplicatesSetProperty.Checked
        txtTrimDuplicateKC.IsEnabled = True
        cboTrimDuplicateOnProp.IsEnabled = True
        chkTrimDuplicatesIncludeID.IsEnabled = True
    End Sub

    Private Sub chkTrimDuplicatesSetProperty_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkTrimDuplicatesSetProperty.Unchecked

        txtTrimDuplicateKC.IsEnabled = False
        cboTrimDuplicateOnProp.IsEnabled = False
        chkTrimDuplicatesIncludeID.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Assembles the QueryPacket from the form and shows it in txtQuery for review or editing
    ''' before it is run. Helper methods build each child. Helpers that can return Nothing are added
    ''' only when they return an element, and the children stay in the order they are added here.
    ''' </summary>
    Private Sub CreateQueryXml()
        Me.Cursor = Cursors.Wait

        Try
            Dim metapropsTable As DataTable = dgMetadata.DataContext
            Dim propsDoc As XDocument = XDocument.Load(New StringReader(metapropsTable.DataSet.GetXml))
            'Root queryPacket
            Dim querypacketDoc As XDocument = New XDocument
            Dim querypacketEle As XElement = New XElement("QueryPacket")
            ' The Revision attribute is written as a fixed string on every packet.
            querypacketEle.SetAttributeValue("Revision", "1000")

            'Child Query Object
            Dim queryEle As XElement = New XElement("Query")

            'Query Text element
            Dim contextEle As XElement = New XElement("Context")

            ' GetQueryTextElement runs the language-specific builder, so any message box from
            ' those builders appears during this call.
            Dim qtExtension As XElement = GetQueryTextElement()


            'Supported Formats element
            Dim formatsEle As XElement = New XElement("SupportedFormats")
            formatsEle.SetAttributeValue("Format", "urn:Microsoft.Search.Response.Document.Document")

            'Result provider element.
            Dim resultProviderEle As XElement = GetSelectedProviderElement()
            'Add the Range element
            Dim rangeEle As XElement = GetRangeElement()

            ' IIf returns an Object and evaluates both branches; both are string literals here, so
            ' the element text is true or false.
            Dim enableStemEle As XElement = New XElement("EnableStemming", IIf(chkEnableStemming.IsChecked, "true", "false"))
            'Add the sort-by fields.
            Dim sortEle As XElement = GetSortByPropertiesElement()

            ' The spell check element takes the combo item's text directly.
            Dim enableSpellChkEle As XElement = New XElement("EnableSpellCheck", CType(cboEnableSpellCheck.SelectedItem, ComboBoxItem).Content)
            'TrimDuplicates element
            Dim trimDuplicatesEle As XElement = GetTrimDuplicatesElement()

            Dim includeSpTermsEle As XElement = New XElement("IncludeSpecialTermsResults", IIf(chkIncSpecialTermsResults.IsChecked, "true", "false"))
            Dim includeRelevantEle As XElement = New XElement("IncludeRelevantResults", IIf(chkIncRelevantResults.IsChecked, "true", "false"))
            Dim implicitAndBehaviorEle As XElement = New XElement("ImplicitAndBehavior", IIf(chkImplicitAndBehavior.IsChecked, "true", "false"))

            Dim includeRefinerEle As XElement = GetIncludeRefinementResultsElement()

            'Return properties element
            Dim returnPropsEle As XElement = GetReturnPropertiesElement()


            '************************************************
            'Add all the elements to the queryEle element.|
            '************************************************

            contextEle.Add(qtExtension)
            queryEle.Add(contextEle)

            queryEle.Add(formatsEle)

            If Not resultProviderEle Is Nothing Then queryEle.Add(resultProviderEle)
            If Not rangeEle Is Nothing Then queryEle.Add(rangeEle)
            If Not enableStemEle Is Nothing Then queryEle.Add(enableStemEle)
            If Not enableSpellChkEle Is Nothing Then queryEle.Add(enableSpellChkEle)

            If Not includeSpTermsEle Is Nothing Then queryEle.Add(includeSpTermsEle)
            If Not includeRelevantEle Is Nothing Then queryEle.Add(includeRelevantEle)
            If Not implicitAndBehaviorEle Is Nothing Then queryEle.Add(implicitAndBehaviorEle)

            If Not sortEle Is Nothing Then queryEle.Add(sortEle)
            If Not trimDuplicatesEle Is Nothing Then queryEle.Add(trimDuplicatesEle)

            If Not includeRefinerEle Is Nothing Then queryEle.Add(includeRefinerEle)

            If Not returnPropsEle Is Nothing Then queryEle.Add(returnPropsEle)

            ' UserContext is always added, even when its text boxes are empty.
            queryEle.Add(GetUserContextElement())

            If Not queryEle Is Nothing Then querypacketEle.Add(queryEle)
            querypacketDoc.Add(querypacketEle)

            ' XDocument.ToString indents the XML, so txtQuery holds a readable packet; the run
            ' buttons send this text as it stands.
            txtQuery.Text = querypacketDoc.ToString()


        Catch ex As Exception
            ' The cursor is reset here and again after the block, so it returns to the arrow on
            ' both paths.
            MessageBox.Show(ex.Message, "Error Generating Query")
            Me.Cursor = Cursors.Arrow
        End Try
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Fills the sort property combo from _metaDS, which must already be loaded. For FAST it lists
    ''' the sortable FAST properties plus Rank, sorted, with Rank selected. For any other provider
    ''' it lists every Properties row in DataSet order with nothing selected.
    ''' </summary>
    Private Sub SetSortingProperties()

        Dim resultProvider As String = CType(cboResultProvider.SelectedItem, ComboBoxItem).Content
        If resultProvider = "FAST" Then

            Dim mpXDoc As XDocument = XDocument.Load(New StringReader(_metaDS.GetXml))

            'FAST provider
            Dim fastMPQuery As IEnumerable(Of XElement) = From rp In mpXDoc.Descendants("FASTSearchProperties")
                                                          Where CBool(rp.Element("Sortable").Value)
                                                          Select rp

            Dim tempSC As New StringCollection
            For Each element As XElement In fastMPQuery
                Dim mpName As String = element.Element("Name").Value
                tempSC.Add(mpName)
            Next
            ' Rank is added by hand so it is always listed and can be preselected as the default
            ' sort.
            tempSC.Add("Rank")
            ' Sort them a-z.
            ArrayList.Adapter(tempSC).Sort()
            cboSortPropName.ItemsSource = tempSC
            cboSortPropName.SelectedItem = "Rank"
        Else
            Dim mpXDoc As XDocument = XDocument.Load(New StringReader(_metaDS.GetXml()))
            Dim tempSC As New StringCollection

            Dim mpQuery As IEnumerable(Of XElement) _
            = From rp In mpXDoc.Descendants("Properties")
              Select rp

            For Each element As XElement In mpQuery
                Dim mpName As String = element.Element("Name").Value
                tempSC.Add(mpName)

            Next
            ' Nothing is selected on this path, so a property sort needs a manual choice before
            ' the packet is generated.
            cboSortPropName.ItemsSource = tempSC
        End If


    End Sub

    ''' <summary>
    ''' Builds IncludeRefinementResults from the FAST properties flagged IncludeInRefiner, read from
    ''' FASTSearchProperties whatever the provider. A property that is not refinable is reported but
    ''' still added. Returns Nothing when none is flagged, so CreateQueryXml omits the element.
    ''' </summary>
    Private Function GetIncludeRefinementResultsElement() As XElement
        Dim rpt As DataTable = dgMetadata.DataContext
        Dim doc As XDocument = XDocument.Load(New StringReader(rpt.DataSet.GetXml))
        Dim mpQuery As IEnumerable(Of XElement) = From rp In doc.Descendants("FASTSearchProperties")
                                                  Where CBool(rp.Element("IncludeInRefiner").Value)
                                                  Select rp

        If mpQuery.Count > 0 Then
            Dim refinerEle As XElement = New XElement("IncludeRefinementResults")
            Dim refinerRootEle As XElement = New XElement("Refiners")
            For Each element As XElement In mpQuery
                Dim mpName As String = element.Element("Name").Value
                Dim mpRefinable As Boolean = CBool(element.Element("Refinable").Value)

                'verify if managed property is refinable
                If Not mpRefinable Then
                    MessageBox.Show("Managed Property: " & mpName & vbCrLf & "Not refinable",
                    "Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
                End If

                ' Refiner names are lower-cased in the packet.
                Dim queryEle As XElement = New XElement("Refiner", mpName.ToLower())
                refinerRootEle.Add(queryEle)
            Next

            ' The shallow refinement hit limit is written as a fixed 100 and is not taken from the
            ' form.
            Dim maxRefinersEle As XElement = New XElement("MaxShallowRefinementHits", "100")

            refinerEle.Add(refinerRootEle)
            refinerEle.Add(maxRefinersEle)

            Return refinerEle
        Else
            Return Nothing
        End If


    End Function


    ''' <summary>
    ''' Returns TrimDuplicates set to true or false from the checkbox. When trimming on a property
    ''' it also writes onproperty, lower-cased, and keepcount as typed. If that option is checked
    ''' with no property selected, it shows a message and returns Nothing, and the packet is built
    ''' without the element.
    ''' </summary>
    Private Function GetTrimDuplicatesElement() As XElement
        Dim trimDuplicatesEle As XElement = New XElement("TrimDuplicates")
        ' SetValue(True) writes the text true, the value both checked branches below keep.
        trimDuplicatesEle.SetValue(True)

        If chkTrimDuplicates.IsChecked = True Then
            If chkTrimDuplicatesSetProperty.IsChecked = True Then
                ' The combo holds the System.Int32 FAST properties listed by GetMetaData.
                Dim sortedProp As String = cboTrimDuplicateOnProp.SelectedItem
                Dim keeperCount As String = txtTrimDuplicateKC.Text.Trim

                'Back out?
                If sortedProp Is Nothing Then
                    MessageBox.Show("Please select a Property as the Trim Duplicate basis",
                                    "Error",
                                    MessageBoxButton.OK)
                    Return Nothing
                End If

                trimDuplicatesEle.SetAttributeValue("onproperty", sortedProp.ToLower)
                trimDuplicatesEle.SetAttributeValue("keepcount", keeperCount)
                trimDuplicatesEle.SetValue(True)

            Else
                'If no trimDuplicatesOnProp is specified, default to TrimDuplicatesOn title and URL.
                trimDuplicatesEle.SetValue(True)
            End If

        Else
            trimDuplicatesEle.SetValue(False)
        End If

        Return trimDuplicatesEle

    End Function

    ''' <summary>
    ''' Creates QueryText with the locale box as its language attribute and the built query as its
    ''' value. The type attribute is mapped from the query language: FQL stays FQL, MSSQL becomes
    ''' MSSQLFT, and Keyword becomes STRING.
    ''' </summary>
    Private Function GetQueryTextElement() As XElement
        Dim qtExtension As XElement = New XElement("QueryText")
        qtExtension.SetAttributeValue("language", txtLocale.Text.Trim)

        Dim qtType As String = CType(cboQueryLanguage.SelectedItem, ComboBoxItem).Content
        Dim qtText As String
        Dim outText As String = String.Empty

        If qtType = "FQL" Then
            outText = "FQL"
        ElseIf qtType = "MSSQL" Then
            outText = "MSSQLFT"
        Else
            outText = "STRING"
        End If

        qtExtension.SetAttributeValue("type", outText)

        ' CreateQueryText can return an empty string, which leaves QueryText empty without any
        ' error here.
        qtText = CreateQueryText()
        qtExtension.SetValue(qtText)

        Return qtExtension
    End Function

    ''' <summary>
    ''' The provider combo's text maps to FASTSearch for FAST and to SharepointSearch for any other
    ''' text.
    ''' </summary>
    Private Function GetSelectedProviderElement() As XElement
        Dim providerExtension As XElement = New XElement("ResultProvider")
        Dim activeProvider As String = CType(cboResultProvider.SelectedItem, ComboBoxItem).Content
        Dim providerString As String

        If activeProvider = "FAST" Then
            providerString = "FASTSearch"
        Else
            providerString = "SharepointSearch"
        End If
        providerExtension.SetValue(providerString)
        Return providerExtension
    End Function

    ''' <summary>
    ''' StartAt and Count are copied as typed, so a value that is not a number is sent unchanged.
    ''' </summary>
    Private Function GetRangeElement() As XElement
        Dim rangeExtension As XElement = New XElement("Range")
        rangeExtension.SetElementValue("StartAt", txtStartNum.Text.Trim)
        rangeExtension.SetElementValue("Count", txtNumResults.Text.Trim)

        Return rangeExtension
    End Function

    ''' <summary>
    ''' Returns a SortByProperties element for whichever sort radio button is checked, testing FQL
    ''' formula, rank profile and property in that order, or Nothing when none is checked. A
    ''' nullable IsChecked with no value counts as unchecked.
    ''' </summary>
    Private Function GetSortByPropertiesElement() As XElement

        If radSortByFQL.IsChecked Then
            'Add a SortByProperties element
            Dim sortbyPropsEle As XElement = New XElement("SortByProperties")

            Dim sortbyPropEle As XElement = New XElement("SortByProperty")
            sortbyPropEle.SetAttributeValue("name", txtSortByFQL.Text.Trim)
            ' For an FQL formula the formula text goes in the name attribute, and direction is the
            ' literal FQLFormula.
            sortbyPropEle.SetAttributeValue("direction", "FQLFormula")
            sortbyPropsEle.Add(sortbyPropEle)
            Return sortbyPropsEle
        ElseIf radSortByRankProfile.IsChecked Then
            'Add a SortByProperties element
            Dim sortbyPropsEle As XElement = New XElement("SortByProperties")

            Dim sortbyPropEle As XElement = New XElement("SortByProperty")
            ' A rank profile sort writes only the profile name, with no direction.
            sortbyPropEle.SetAttributeValue("name", txtSortByRankProfile.Text.Trim)
            sortbyPropsEle.Add(sortbyPropEle)
            Return sortbyPropsEle
        ElseIf radSortByProp.IsChecked Then
            'Add a SortByProperties element
            Dim sortbyPropsEle As XElement = New XElement("SortByProperties")

            Dim sortbyPropEle As XElement = New XElement("SortByProperty")
            ' A property must be selected, because converting Nothing and calling ToLower throws,
            ' which CreateQueryXml then reports. The direction is the Ascending or Descending text
            ' from the direction combo.
            sortbyPropEle.SetAttributeValue("name", CType(cboSortPropName.SelectedItem, String).ToLower)
            sortbyPropEle.SetAttributeValue("direction", cboSortByDirection.SelectedItem)
            sortbyPropsEle.Add(sortbyPropEle)
            Return sortbyPropsEle

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Builds the Properties element from the provider's default list plus each row flagged
    ''' IncludeInResults in that provider's table. Flagged rows that are not retrievable are
    ''' reported but still added, and names already in the list are not added twice.
    ''' </summary>
    Private Function GetReturnPropertiesElement() As XElement

        Dim metapropsTable As DataTable = dgMetadata.DataContext
        Dim mpXDoc As XDocument = XDocument.Load(New StringReader(metapropsTable.DataSet.GetXml))
        Dim retPropsEle As XElement = New XElement("Properties")
        Dim currentProvider As String = CType(cboResultProvider.SelectedItem, ComboBoxItem).Content

        'This reads the contents of the default properties textbox and adds
        ' the properties marked to be included in results. Properties that
        ' are not retrievable are reported to the user.
        If currentProvider = "FAST" Then
            ' Empty entries are dropped but entries are not trimmed, so the text Rank, Title
            ' yields a second name with a leading space.
            Dim returnProps() As String = (txtDefaultPropertiesFAST.Text.Trim.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries))
            Dim propsList As New ArrayList(returnProps)

            Dim mpQuery = From cp In mpXDoc.Descendants("FASTSearchProperties")
                          Where CBool(cp.Element("IncludeInResults").Value)
                          Select cp

            'First, validate that each property to include is in fact retrievable.
            For Each element As XElement In mpQuery
                ' ArrayList.Contains compares strings exactly, so a flagged Title is skipped when
                ' the list holds Title but added again when it holds title.
                Dim mpName As String = element.Element("Name").Value
                Dim mpRetrievable As Boolean = CBool(element.Element("Retrievable").Value)

                'Warn if saved property is not retrievable.
                If Not mpRetrievable Then
                    MessageBox.Show("Managed Property: " & mpName & vbCrLf & "Not retrievable",
                    "Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
                End If
                'Only add properties if they aren't already in the return property list.
                If propsList.Contains(mpName) = False Then propsList.Add(mpName)


            Next

            'At this point, propsList contains all of the properties that need to basically be
            'added to the query packet.
            For Each propString As String In propsList

                ' Defaults come first in the order typed, then flagged properties in table row
                ' order: defaults Rank,Title with Title and Author flagged give Rank, Title,
                ' Author.
                Dim propEle As XElement = New XElement("Property")
                propEle.SetAttributeValue("name", propString)
                retPropsEle.Add(propEle)

            Next
        Else
            'Doing DefaultProperties MOSS
            Dim returnProps() As String = (txtDefaultPropertiesMOSS.Text.Trim.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries))
            ' The non-FAST branch applies the same steps to the MOSS default list and the
            ' Properties table.
            Dim propsList As New ArrayList(returnProps)

            Dim mpQuery = From cp In mpXDoc.Descendants("Properties")
                          Where CBool(cp.Element("IncludeInResults").Value)
                          Select cp

            'First, validate that each property to include is in fact retrievable.
            For Each element As XElement In mpQuery
                Dim mpName As String = element.Element("Name").Value
                Dim mpRetrievable As Boolean = CBool(element.Element("Retrievable").Value)

                'Warn if saved property is not retrievable.
                If Not mpRetrievable Then
                    MessageBox.Show("Managed Property: " & mpName & vbCrLf & "Not retrievable",
                    "Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
                End If
                'Only add properties if they aren't already in the return property list.
                If propsList.Contains(mpName) = False Then propsList.Add(mpName)


            Next

            'At this point, propsList contains all of the properties that need to basically be
            'added to the query packet.
            For Each propString As String In propsList

                Dim propEle As XElement = New XElement("Property")
                propEle.SetAttributeValue("name", propString)
                retPropsEle.Add(propEle)

            Next
        End If


        Return retPropsEle
    End Function

    ''' <summary>
    ''' Adds UserContextData and ContextGroupID with the box text as typed, empty values included.
    ''' </summary>
    Private Function GetUserContextElement() As XElement
        'Add a UserContext element

        Dim userContextEle As XElement = New XElement("UserContext")
        Dim userContextDataEle As XElement = New XElement("UserContextData")
        Dim userContextGroupIDEle As XElement = New XElement("ContextGroupID")

        userContextDataEle.Value = txtUserContextData.Text
        userContextGroupIDEle.Value = txtUserContextGroupID.Text

        userContextEle.Add(userContextDataEle)
        userContextEle.Add(userContextGroupIDEle)

        Return userContextEle
    End Function


    ''' <summary>
    ''' Resets both default return-property boxes to fixed lists; the new text is saved with the
    ''' other settings on closing.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
        txtDefaultPropertiesFAST.Text = "Rank,Title,Author,Size,Path,Write,SiteName,HitHighlightedSummary,HitHighlightedProperties,ContentClass,IsDocument,Url,FileExtension,SpSiteUrl,docvector,fcocount,fcoid"
        txtDefaultPropertiesMOSS.Text = "Rank,Title,Author,Size,Path,Write,HitHighlightedSummary,HitHighlightedProperties"

    End Sub

    'SSL Certificate validation
    Public Shared Function ServerCertificateValidationCallback(ByVal sender As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        ' Accepts a server certificate only when the handshake reports no policy errors, so a name
        ' mismatch or an untrusted chain makes the service call fail.
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    Private Sub winQuery_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Puts the cursor in the site URL box, the first value InitWS needs.
        txtSiteUrl.Focus()
    End Sub


End Class
