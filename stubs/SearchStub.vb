' SearchStub: a stand-in for a SharePoint site's search web service, <site>/_vti_bin/search.asmx,
' so that FASTSearchTool can be tried and tested where no such site can be had. It checks no
' sign-in, and it has no real query-language parser: it takes the terms out of the query text and
' matches them against the documents in SearchData.xml.

''' <summary>
''' Answers the GetSearchMetadata, Query and QueryEx web methods over SOAP on
''' http://127.0.0.1:&lt;port&gt;/_vti_bin/search.asmx.
''' </summary>
Public Class SearchStubServer
    Private Shared ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly SearchNs As XNamespace = "urn:Microsoft.Search"

    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _data As New DataSet()
    ' Quoted words that name a managed property, SCOPE or an option value are no terms.
    Private ReadOnly _notTerms As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"SCOPE", "AND", "OR", "ANY", "PHRASE", "NEAR", "ONEAR", "GT", "LT", "GE"}

    Public Sub New(ByVal port As Integer)
        _data.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SearchData.xml"))
        For Each tableName As String In {"FASTSearchProperties", "Properties"}
            For Each row As DataRow In _data.Tables(tableName).Rows
                _notTerms.Add(CStr(row("Name")))
            Next
        Next
        _listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim worker As New Threading.Thread(AddressOf Listen)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Listen()
        Try
            Do
                Answer(_listener.GetContext())
            Loop
        Catch ex As Exception
            ' Stop closed the listener.
        End Try
    End Sub

    ''' <summary>
    ''' Calls the web method that the SOAP body names and writes its result, or a SOAP fault with
    ''' the error's message.
    ''' </summary>
    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim method As String = String.Empty
        Dim result As Object
        Try
            If Not context.Request.Url.AbsolutePath.EndsWith("/_vti_bin/search.asmx", StringComparison.OrdinalIgnoreCase) Then
                Throw New FileNotFoundException("No web service at " & context.Request.Url.AbsolutePath)
            End If
            Dim request As XElement = XDocument.Load(context.Request.InputStream).Root.Element(SoapNs + "Body").Elements().First()
            method = request.Name.LocalName
            Select Case request.Name
                Case SearchNs + "GetSearchMetadata"
                    result = GetSearchMetadata()
                Case SearchNs + "Query"
                    result = Query(XDocument.Parse(request.Element(SearchNs + "queryXml").Value).Root.Element("Query"))
                Case SearchNs + "QueryEx"
                    result = QueryEx(XDocument.Parse(request.Element(SearchNs + "queryXml").Value).Root.Element("Query"))
                Case Else
                    Throw New NotSupportedException("No web method " & request.Name.ToString())
            End Select
        Catch ex As Exception
            result = ex
        End Try

        Dim buffer As New MemoryStream()
        Using writer As XmlWriter = XmlWriter.Create(buffer, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
            writer.WriteStartElement("soap", "Envelope", SoapNs.NamespaceName)
            writer.WriteStartElement("soap", "Body", SoapNs.NamespaceName)
            If TypeOf result Is Exception Then
                context.Response.StatusCode = 500
                writer.WriteStartElement("soap", "Fault", SoapNs.NamespaceName)
                writer.WriteElementString("faultcode", "soap:Server")
                writer.WriteElementString("faultstring", CType(result, Exception).Message)
                ' A detail element marks a fault of the body, not of a header.
                writer.WriteElementString("detail", String.Empty)
            Else
                writer.WriteStartElement(method & "Response", SearchNs.NamespaceName)
                writer.WriteStartElement(method & "Result", SearchNs.NamespaceName)
                If TypeOf result Is DataSet Then
                    ' Schema, then diffgram, as .NET web services write a DataSet.
                    CType(result, IXmlSerializable).WriteXml(writer)
                Else
                    writer.WriteString(CStr(result))
                End If
            End If
            writer.WriteEndDocument()
        End Using
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.OutputStream.Write(buffer.ToArray(), 0, CInt(buffer.Length))
        context.Response.Close()
    End Sub

    Private Function GetSearchMetadata() As DataSet
        Dim metadata As New DataSet("SearchMetadata")
        For Each tableName As String In {"FASTSearchProperties", "Properties", "Scopes"}
            metadata.Tables.Add(_data.Tables(tableName).Copy())
        Next
        Return metadata
    End Function

    ''' <summary>
    ''' A ResponsePacket with the page of documents and the count of all matches.
    ''' </summary>
    Private Function Query(ByVal queryEle As XElement) As String
        Dim terms As List(Of String) = Nothing
        Dim matches As List(Of DataRow) = Nothing
        Dim page As DataTable = Search(queryEle, terms, matches)
        Dim ns As XNamespace = "urn:Microsoft.Search.Response"

        Return New XElement(ns + "ResponsePacket",
                   New XElement(ns + "Response",
                       New XElement(ns + "Range",
                           New XElement(ns + "StartAt", queryEle.Element("Range").Element("StartAt").Value),
                           New XElement(ns + "Count", page.Rows.Count),
                           New XElement(ns + "TotalAvailable", matches.Count),
                           New XElement(ns + "Results",
                               From row In page.Rows.Cast(Of DataRow)()
                               Select New XElement(ns + "Document",
                                   From col In page.Columns.Cast(Of DataColumn)()
                                   Select New XElement(ns + col.ColumnName, FieldText(row(col)))))),
                       New XElement(ns + "Status", "SUCCESS"))).ToString()
    End Function

    ''' <summary>
    ''' The page of documents, the refinements over all matches, the special term results of a
    ''' term that is a keyword, and the query's terms and elapsed time.
    ''' </summary>
    Private Function QueryEx(ByVal queryEle As XElement) As DataSet
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim terms As List(Of String) = Nothing
        Dim matches As List(Of DataRow) = Nothing
        Dim page As DataTable = Search(queryEle, terms, matches)
        Dim results As New DataSet("Results")

        If CStr(queryEle.Element("IncludeRelevantResults")) <> "false" Then
            page.ExtendedProperties("TotalRows") = matches.Count.ToString()
            page.ExtendedProperties("IsTotalRowsExact") = "True"
            results.Tables.Add(page)
        End If

        If queryEle.Element("IncludeRefinementResults") IsNot Nothing Then
            Dim refinements As DataTable = results.Tables.Add("RefinementResults")
            For Each colName As String In {"RefinerName", "RefinementName", "RefinementValue", "RefinementToken"}
                refinements.Columns.Add(colName)
            Next
            refinements.Columns.Add("RefinementCount", GetType(Integer))
            For Each refiner As XElement In queryEle.Element("IncludeRefinementResults").Elements("Refiners").Elements("Refiner")
                If Not _data.Tables("Documents").Columns.Contains(refiner.Value) Then Continue For
                For Each refinement In matches.GroupBy(Function(row) FieldText(row(refiner.Value)))
                    refinements.Rows.Add(refiner.Value, refinement.Key, refinement.Key, refiner.Value & ":" & refinement.Key, refinement.Count())
                Next
            Next
        End If

        If CStr(queryEle.Element("IncludeSpecialTermsResults")) = "true" Then
            For Each keyword As DataRow In _data.Tables("Keywords").Rows
                If Not terms.Contains(CStr(keyword("Keyword")), StringComparer.OrdinalIgnoreCase) Then Continue For
                Dim special As DataTable = results.Tables.Add("SpecialTermResults")
                special.Columns.Add("Title")
                special.Columns.Add("Url")
                special.Rows.Add(keyword("Title"), keyword("Url"))
                If CStr(queryEle.Element("ResultProvider")) = "FASTSearch" Then
                    Dim visual As DataTable = special.Copy()
                    visual.TableName = "VisualBestBetsResults"
                    results.Tables.Add(visual)
                End If
                results.ExtendedProperties("Keyword") = keyword("Keyword")
                results.ExtendedProperties("Definition") = keyword("Definition")
                Exit For
            Next
        End If

        results.ExtendedProperties("QueryTerms") = String.Join(" ", terms)
        results.ExtendedProperties("ElapsedTime") = clock.ElapsedMilliseconds.ToString()
        Return results
    End Function

    ''' <summary>
    ''' Matches the documents against the query text's terms and the refinement filters, orders
    ''' them by rank or by the sort property, and returns the Range's page with the asked-for
    ''' properties.
    ''' </summary>
    Private Function Search(ByVal queryEle As XElement, ByRef terms As List(Of String), ByRef matches As List(Of DataRow)) As DataTable
        Dim documents As DataTable = _data.Tables("Documents")
        Dim queryTerms As List(Of String) = GetTerms(queryEle.Element("Context").Element("QueryText"))
        terms = queryTerms

        ' A document's rank is the number of terms that one of its fields contains.
        Dim ranked = From row In documents.Rows.Cast(Of DataRow)()
                     Let rank = queryTerms.Where(Function(term) row.ItemArray.Any(Function(value) FieldText(value).IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0)).Count()
                     Where rank > 0
                     Select row, rank

        ' A refinement token is the refiner's name and the value, as QueryEx hands them out.
        For Each token As String In queryEle.Elements("RefinementFilters").Elements("RefinementFilter").Select(Function(e) e.Value)
            Dim parts() As String = token.Split(New Char() {":"c}, 2)
            ranked = ranked.Where(Function(m) parts.Length = 2 AndAlso documents.Columns.Contains(parts(0)) AndAlso FieldText(m.row(parts(0))) = parts(1))
        Next

        Dim sortBy As XElement = queryEle.Elements("SortByProperties").Elements("SortByProperty").FirstOrDefault()
        Dim sortName As String = CStr(sortBy?.Attribute("name"))
        If sortName IsNot Nothing AndAlso documents.Columns.Contains(sortName) Then
            If CStr(sortBy.Attribute("direction")) = "Ascending" Then
                ranked = ranked.OrderBy(Function(m) m.row(sortName))
            Else
                ranked = ranked.OrderByDescending(Function(m) m.row(sortName))
            End If
        Else
            ranked = ranked.OrderByDescending(Function(m) m.rank)
        End If
        matches = ranked.Select(Function(m) m.row).ToList()

        Dim columns() As String = (From prop In queryEle.Elements("Properties").Elements("Property")
                                   Let name = CStr(prop.Attribute("name"))
                                   Where documents.Columns.Contains(name)
                                   Select documents.Columns(name).ColumnName).Distinct().ToArray()
        Dim range As XElement = queryEle.Element("Range")
        Dim page As New DataTable("RelevantResults")
        For Each colName As String In columns
            page.Columns.Add(colName, documents.Columns(colName).DataType)
        Next
        For Each row As DataRow In matches.Skip(CInt(range.Element("StartAt").Value) - 1).Take(CInt(range.Element("Count").Value))
            page.Rows.Add(columns.Select(Function(colName) row(colName)).ToArray())
        Next
        Return page
    End Function

    ''' <summary>
    ''' Each quoted value in the query text, and for a keyword (STRING) query each bare word
    ''' without ':', leaving out the words in _notTerms.
    ''' </summary>
    Private Function GetTerms(ByVal queryText As XElement) As List(Of String)
        Dim text As String = queryText.Value
        Dim words As New List(Of String)
        For Each quoted As Match In Regex.Matches(text, """([^""]*)""|'([^']*)'")
            words.Add((quoted.Groups(1).Value & quoted.Groups(2).Value).Trim(""""c, "'"c, " "c))
        Next
        If CStr(queryText.Attribute("type")) = "STRING" Then
            words.AddRange(Regex.Replace(text, """[^""]*""|'[^']*'", " ").Split().Where(Function(word) Not word.Contains(":")))
        End If
        Return words.Where(Function(word) word <> String.Empty AndAlso Not _notTerms.Contains(word)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Private Shared Function FieldText(ByVal value As Object) As String
        If TypeOf value Is DateTime Then Return CDate(value).ToString("s")
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8080)
        Dim server As New SearchStubServer(port)
        server.Start()
        Console.WriteLine("Search stand-in listening. Site URL: http://127.0.0.1:{0}/", port)
        Console.WriteLine("Press Ctrl+C to stop.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
