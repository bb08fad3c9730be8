''' <summary>
''' Each web-service job of the windows, through SearchService.QueryService set up as
''' MainWindow.InitWS sets it up, against the stand-in search service on a free loopback port.
''' </summary>
Public Class SearchServiceTests
    Implements IDisposable

    Private ReadOnly _stub As SearchStub.SearchStubServer
    Private ReadOnly _service As New FASTSearchTool.SearchService.QueryService()

    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        _stub = New SearchStub.SearchStubServer(port)
        _stub.Start()

        _service.Url = "http://127.0.0.1:" & port & "/_vti_bin/search.asmx"
        _service.PreAuthenticate = True
        _service.UseDefaultCredentials = False
        _service.Credentials = New NetworkCredential("user", "password")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _stub.Stop()
    End Sub

    ''' <summary>
    ''' A packet as MainWindow.CreateQueryXml writes it for the FAST provider.
    ''' </summary>
    Private Shared Function Packet(ByVal fql As String, ByVal startAt As Integer, ByVal count As Integer, ByVal ParamArray more() As XElement) As String
        Dim queryEle As XElement =
            <Query>
                <Context>
                    <QueryText language="en-US" type="FQL"><%= fql %></QueryText>
                </Context>
                <SupportedFormats Format="urn:Microsoft.Search.Response.Document.Document"/>
                <ResultProvider>FASTSearch</ResultProvider>
                <Range>
                    <StartAt><%= startAt %></StartAt>
                    <Count><%= count %></Count>
                </Range>
                <EnableStemming>true</EnableStemming>
                <EnableSpellCheck>Suggest</EnableSpellCheck>
                <IncludeSpecialTermsResults>true</IncludeSpecialTermsResults>
                <IncludeRelevantResults>true</IncludeRelevantResults>
                <ImplicitAndBehavior>true</ImplicitAndBehavior>
                <TrimDuplicates>true</TrimDuplicates>
                <%= more %>
                <Properties>
                    <Property name="Rank"/>
                    <Property name="Title"/>
                    <Property name="Author"/>
                    <Property name="Path"/>
                </Properties>
            </Query>
        Return New XDocument(<QueryPacket Revision="1000"><%= queryEle %></QueryPacket>).ToString()
    End Function

    Private Shared ReadOnly AuthorRefiner As XElement =
        <IncludeRefinementResults>
            <Refiners>
                <Refiner>author</Refiner>
            </Refiners>
            <MaxShallowRefinementHits>100</MaxShallowRefinementHits>
        </IncludeRefinementResults>

    <Fact>
    Public Sub GetMetadata_ReturnsPropertiesAndScopes()
        Dim metaDS As DataSet = _service.GetSearchMetadata()

        Assert.Contains("Size", metaDS.Tables("FASTSearchProperties").Select("Type = 'System.Int32'").Select(Function(row) CStr(row("Name"))))
        Assert.NotEmpty(metaDS.Tables("Properties").Rows)
        ' The order matters here: rows keep their order from the data file.
        Assert.Equal({"Engineering", "Finance", "Marketing"}, metaDS.Tables("Scopes").Rows.Cast(Of DataRow)().Select(Function(row) CStr(row("Name"))))
    End Sub

    <Fact>
    Public Sub RunQuery_ReturnsResponsePacketWithTotalAndDocuments()
        ' Count 20 is more than there are matches, so Take returns all 4 and TotalAvailable is
        ' also 4.
        Dim results As String = _service.Query(Packet("string(""budget"", Mode=""AND"")", 1, 20))

        Dim ns As XNamespace = "urn:Microsoft.Search.Response"
        Dim range As XElement = XDocument.Parse(results).Element(ns + "ResponsePacket").Element(ns + "Response").Element(ns + "Range")
        Assert.Equal("4", range.Element(ns + "TotalAvailable").Value)
        Dim titles = range.Descendants(ns + "Document").Select(Function(doc) doc.Element(ns + "Title").Value)
        Assert.Equal(4, titles.Count())
        ' The search matched "budget" without regard to case, but this assertion is
        ' case-sensitive.
        Assert.All(titles, Sub(title) Assert.Contains("Budget", title))
    End Sub

    <Fact>
    Public Sub RunQueryEx_ReturnsPageTotalRefinementsAndSpecialTerms()
        ' With Count 3 and 4 matches, the page has 3 rows while TotalRows is 4. Refinements are
        ' grouped over all matches, not just the page, which is how Bob Jones gets 2.
        Dim results As DataSet = _service.QueryEx(Packet("string(""budget"", Mode=""AND"")", 1, 3, AuthorRefiner))

        Dim relevant As DataTable = results.Tables("RelevantResults")
        Assert.Equal(3, relevant.Rows.Count)
        Assert.Equal("4", relevant.ExtendedProperties("TotalRows"))
        Assert.Equal({"Title", "Author", "Path"}, relevant.Columns.Cast(Of DataColumn)().Select(Function(col) col.ColumnName))
        Dim bob As DataRow = results.Tables("RefinementResults").Select("RefinementName = 'Bob Jones'").Single()
        Assert.Equal(2, CInt(bob("RefinementCount")))
        Assert.NotEmpty(CStr(bob("RefinementToken")))
        Assert.Equal("budget", results.ExtendedProperties("QueryTerms"))
        Assert.True(CInt(results.ExtendedProperties("ElapsedTime")) >= 0)
        ' The keyword row is found because "budget" is a term. The FASTSearch provider also adds a
        ' VisualBestBetsResults copy of the table.
        Assert.Equal("budget", results.ExtendedProperties("Keyword"))
        Assert.Single(results.Tables("SpecialTermResults").Rows)
    End Sub

    ''' <summary>
    ''' Query Next sends the stored query with StartAt one past the last row shown.
    ''' </summary>
    <Fact>
    Public Sub QueryNext_ReturnsTheNextPage()
        Dim firstPage As DataTable = _service.QueryEx(Packet("string(""budget"", Mode=""AND"")", 1, 3)).Tables("RelevantResults")
        Dim doc As New XmlDocument
        doc.LoadXml(Packet("string(""budget"", Mode=""AND"")", 1, 3))
        ' Every match has rank 1, and the ordering keeps ties in table order. So Skip(3).Take(3)
        ' returns only the fourth row, and that row was not on the first page.
        doc.SelectSingleNode("//StartAt").InnerText = "4"

        Dim nextPage As DataTable = _service.QueryEx(doc.OuterXml).Tables("RelevantResults")

        Assert.Single(nextPage.Rows)
        Assert.Equal("4", nextPage.ExtendedProperties("TotalRows"))
        Assert.DoesNotContain(nextPage.Rows(0)("Title"), firstPage.Rows.Cast(Of DataRow)().Select(Function(row) row("Title")))
    End Sub

    ''' <summary>
    ''' Add To Refinements puts the ticked refinement's token into RefinementFilters, and Rerun
    ''' sends that query.
    ''' </summary>
    <Fact>
    Public Sub Rerun_WithRefinementFilter_KeepsOnlyThatRefinement()
        Dim token As String = CStr(_service.QueryEx(Packet("string(""budget"", Mode=""AND"")", 1, 10, AuthorRefiner)).Tables("RefinementResults").Select("RefinementName = 'Bob Jones'").Single()("RefinementToken"))

        Dim results As DataSet = _service.QueryEx(Packet("string(""budget"", Mode=""AND"")", 1, 10, <RefinementFilters><RefinementFilter><%= token %></RefinementFilter></RefinementFilters>))

        Dim relevant As DataTable = results.Tables("RelevantResults")
        ' TotalRows counts the matches that remain after filtering, not the unfiltered total of 4.
        Assert.Equal("2", relevant.ExtendedProperties("TotalRows"))
        Assert.All(relevant.Rows.Cast(Of DataRow)(), Sub(row) Assert.Equal("Bob Jones", row("Author")))
    End Sub

    ''' <summary>
    ''' A query text edited into bad XML and rerun comes back as a SOAP fault, which the windows
    ''' show as a message.
    ''' </summary>
    <Fact>
    Public Sub Rerun_WithBrokenQueryXml_RaisesSoapException()
        Assert.Throws(Of Web.Services.Protocols.SoapException)(Function() _service.QueryEx("<QueryPacket><Query>"))
    End Sub
End Class
