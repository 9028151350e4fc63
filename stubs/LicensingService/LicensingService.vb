' Stand-in for the online licensing service, which can't be reached from here. It listens on the
' loopback prefix given on its command line, reads each POSTed AvailableLicenses request and, being
' a licence server, always refuses it with an AuthenticationFailure. It runs until stopped.

Public Module LicensingService
    Public Sub Main(ByVal Args As String())
        Serve(Listen(Args(0)))
    End Sub

    Public Function Listen(ByVal Prefix As String) As HttpListener
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(Prefix)
        Listener.Start()
        Console.WriteLine("Listening on {0}", Prefix)
        Return Listener
    End Function

    Public Sub Serve(ByVal Listener As HttpListener)
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Using RequestReader As New IO.StreamReader(Context.Request.InputStream)
                RequestReader.ReadToEnd()
            End Using
            Console.WriteLine("Refused {0} {1}", Context.Request.HttpMethod, Context.Request.Url)
            Dim Response As Byte() = Text.Encoding.UTF8.GetBytes("<AvailableLicenses><AuthenticationFailure/></AvailableLicenses>")
            Context.Response.ContentType = "text/xml"
            Context.Response.ContentLength64 = Response.Length
            Context.Response.OutputStream.Write(Response, 0, Response.Length)
            Context.Response.Close()
        Loop
    End Sub
End Module
