' Stand-in for the earthquake feed's server: answers GET /api?c=N, for any host name, with the
' newest N items, by detection_date, of an XML data file that it reads at each request.
' Usage: QuakeApi PORT [DATA_FILE], by default quakes.xml beside the program.
Public Module QuakeApi

    Sub Main(args As String())
        Start(args(0), If(args.Length > 1, args(1), IO.Path.Combine(AppContext.BaseDirectory, "quakes.xml")))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start(port As String, dataFile As String)
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Task.Run(Sub()
                     Do
                         Answer(listener.GetContext(), dataFile)
                     Loop
                 End Sub)
    End Sub

    Private Sub Answer(context As Net.HttpListenerContext, dataFile As String)
        Dim request = context.Request
        If request.HttpMethod = "GET" AndAlso request.Url.AbsolutePath = "/api" Then
            Dim data = XElement.Load(dataFile)
            Dim items = data.Elements("item").OrderByDescending(Function(item) item.Element("detection_date").Value).Take(CInt(If(request.QueryString("c"), "10")))
            Dim body = Text.Encoding.UTF8.GetBytes(New XElement(data.Name, items).ToString())
            context.Response.OutputStream.Write(body)
        Else
            context.Response.StatusCode = 404
        End If
        context.Response.Close()
    End Sub

End Module
