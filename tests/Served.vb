Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Xunit

' The tests share the served site, its Web.config and its data file: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The two applications that start.sh serves.
Public Module Served

    Public Const Site As String = "http://127.0.0.1"
    Private Const ServiceNamespace As String = "http://localhost/ConnectWebService/ConnectService.asmx"

    ' The repository, above tests/bin/Debug/net48/.
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    ' Calls a web method of the served service over SOAP, as the scanning client does, and gives the
    ' text of its result. The arguments come in pairs: name, value.
    Public Function Soap(ByVal method As String, ByVal ParamArray args() As Object) As String
        Dim ns As XNamespace = ServiceNamespace
        Dim envelopeNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim invocation As New XElement(ns + method)
        For i As Integer = 0 To args.Length - 1 Step 2
            invocation.Add(New XElement(ns + CStr(args(i)), args(i + 1)))
        Next
        Dim request As New HttpRequestMessage(HttpMethod.Post, Site & "/ConnectWebService/ConnectService.asmx")
        request.Headers.Add("SOAPAction", """" & ServiceNamespace & "/" & method & """")
        request.Content = New StringContent(New XElement(envelopeNs + "Envelope", New XElement(envelopeNs + "Body", invocation)).ToString(), Encoding.UTF8, "text/xml")
        Using client As New HttpClient()
            Dim answer As String = client.SendAsync(request).Result.Content.ReadAsStringAsync().Result
            Return XDocument.Parse(answer).Descendants(ns + (method & "Result")).Single().Value
        End Using
    End Function

End Module

' A browser on a page of the site: it keeps its cookies and posts the page's own fields back.
Public Class Browser

    Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Public Page As String

    Public Function Open(ByVal path As String) As String
        Page = _client.GetStringAsync(Site & path).Result
        Return Page
    End Function

    ' Posts the form back with its values, changed by the pairs given: name, value.
    Public Function Post(ByVal path As String, ByVal ParamArray changes() As String) As String
        Dim posted As Dictionary(Of String, String) = Fields()
        For i As Integer = 0 To changes.Length - 1 Step 2
            posted(changes(i)) = changes(i + 1)
        Next
        Page = _client.PostAsync(Site & path, New FormUrlEncodedContent(posted)).Result.Content.ReadAsStringAsync().Result
        Return Page
    End Function

    ' What the browser would post: text and hidden inputs, checked boxes, each list's selected option.
    Public Function Fields() As Dictionary(Of String, String)
        Dim found As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Page, "<input ([^>]*)>")
            Dim attributes As New Dictionary(Of String, String)
            For Each attribute As Match In Regex.Matches(input.Groups(1).Value, "(\w+)=""([^""]*)""")
                attributes(attribute.Groups(1).Value) = WebUtility.HtmlDecode(attribute.Groups(2).Value)
            Next
            Dim type As String = If(attributes.ContainsKey("type"), attributes("type"), "text")
            If Not attributes.ContainsKey("name") OrElse type = "submit" OrElse type = "button" Then Continue For
            If type = "checkbox" AndAlso Not attributes.ContainsKey("checked") Then Continue For
            found(attributes("name")) = If(type = "checkbox", "on", If(attributes.ContainsKey("value"), attributes("value"), ""))
        Next
        For Each list As Match In Regex.Matches(Page, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim options As List(Of Match) = Regex.Matches(list.Groups(2).Value, "<option (selected=""selected"" )?value=""([^""]*)""").Cast(Of Match)().ToList()
            Dim chosen As Match = If(options.FirstOrDefault(Function(o) o.Groups(1).Success), options.FirstOrDefault())
            found(list.Groups(1).Value) = If(chosen Is Nothing, "", WebUtility.HtmlDecode(chosen.Groups(2).Value))
        Next
        Return found
    End Function

    Public Function Value(ByVal name As String) As String
        Return Fields()(name)
    End Function

End Class
