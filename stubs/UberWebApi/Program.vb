' Stand-in for the menu web service behind the UberWebApi client, which can't be had here: a SOAP 1.1
' server (namespace http://tempuri.org/) that keeps each store's menu in memory while it runs.
' Start: mono UberWebApiStub.exe [port]; the port defaults to that of the client's default Url.
Imports System.Net
Imports System.Xml.Linq

Module Program
    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
    Private ReadOnly Menus As New Dictionary(Of String, String)

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), New Uri(New ubereat_api.UberEatWebApi.UberWebApi().Url).Port)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Console.WriteLine("UberWebApi stand-in at http://localhost:" & port & "/UberWebApi.asmx")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Serve(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Serve(context As HttpListenerContext)
        If Not context.Request.Url.AbsolutePath.Equals("/UberWebApi.asmx", StringComparison.OrdinalIgnoreCase) OrElse context.Request.HttpMethod <> "POST" Then
            context.Response.StatusCode = 404
            Return
        End If
        Dim request As XElement = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First()
        Dim operation As String = request.Name.LocalName
        Dim storeId As String = CStr(request.Element(Tempuri + "store_id"))
        Dim result As String
        Try
            result = Answer(operation, storeId, CStr(request.Element(Tempuri + "new_menu_json")))
        Catch ex As ArgumentException
            context.Response.StatusCode = 500
            Write(context, New XElement(Soap + "Fault",
                New XElement("faultcode", "soap:Client"),
                New XElement("faultstring", ex.Message),
                New XElement("detail")))
            Return
        End Try
        Write(context, New XElement(Tempuri + (operation & "Response"), New XElement(Tempuri + (operation & "Result"), result)))
    End Sub

    Private Function Answer(operation As String, storeId As String, menu As String) As String
        Select Case operation
            Case "HelloWorld"
                Return "Hello World"
            Case "update_menu"
                If String.IsNullOrEmpty(storeId) Then Throw New ArgumentException("store_id is empty")
                Try
                    Newtonsoft.Json.Linq.JToken.Parse(menu)
                Catch ex As Exception
                    Throw New ArgumentException("new_menu_json is not JSON: " & ex.Message)
                End Try
                Menus(storeId) = menu
                Return menu
            Case "get_store_menu"
                If storeId Is Nothing OrElse Not Menus.ContainsKey(storeId) Then Throw New ArgumentException("store " & storeId & " has no menu")
                Return Menus(storeId)
        End Select
        Throw New ArgumentException("unknown operation " & operation)
    End Function

    Private Sub Write(context As HttpListenerContext, body As XElement)
        context.Response.ContentType = "text/xml; charset=utf-8"
        Dim envelope As New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap), New XElement(Soap + "Body", body)))
        Dim bytes As Byte() = New Text.UTF8Encoding(False).GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
