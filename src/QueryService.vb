Namespace SearchService

    ''' <summary>
    ''' Client for the site's search web service, &lt;site&gt;/_vti_bin/search.asmx, with the three web
    ''' methods that the windows call.
    ''' </summary>
    <Global.System.Web.Services.WebServiceBindingAttribute(Name:="QueryServiceSoap", [Namespace]:="urn:Microsoft.Search")> _
    Partial Public Class QueryService
        Inherits Global.System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The constructor takes the endpoint from the application settings. Callers can set Url
        ''' again afterwards, as the tests do, before any web method is invoked.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = My.Settings.FASTSearchTool_SearchService_QueryService
        End Sub

        <Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:Microsoft.Search/GetSearchMetadata", RequestNamespace:="urn:Microsoft.Search", ResponseNamespace:="urn:Microsoft.Search", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetSearchMetadata() As Global.System.Data.DataSet
            ' The method has no parameters, so an empty argument array is passed. Invoke sends the
            ' SOAP action named in the attribute above, and results(0) holds the deserialized
            ' return value. A SOAP fault from the server is raised as a SoapException and never
            ' reaches this cast.
            Dim results() As Object = Me.Invoke("GetSearchMetadata", New Object(-1) {})
            Return CType(results(0), Global.System.Data.DataSet)
        End Function

        <Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:Microsoft.Search/Query", RequestNamespace:="urn:Microsoft.Search", ResponseNamespace:="urn:Microsoft.Search", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function Query(ByVal queryXml As String) As String
            ' The query packet goes out as one XML string. The ResponsePacket comes back as a
            ' string too, and it is not parsed here.
            Dim results() As Object = Me.Invoke("Query", New Object() {queryXml})
            Return CType(results(0), String)
        End Function

        <Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:Microsoft.Search/QueryEx", RequestNamespace:="urn:Microsoft.Search", ResponseNamespace:="urn:Microsoft.Search", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function QueryEx(ByVal queryXml As String) As Global.System.Data.DataSet
            ' This sends the same packet as Query, but the result comes back as a DataSet, rebuilt
            ' from the schema and diffgram in the response body.
            Dim results() As Object = Me.Invoke("QueryEx", New Object() {queryXml})
            Return CType(results(0), Global.System.Data.DataSet)
        End Function
    End Class
End Namespace
