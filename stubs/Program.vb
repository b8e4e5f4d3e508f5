''' <summary>
''' Starts the stand-ins for the outside servers of the back end on this machine: a MongoDB server
''' on 127.0.0.1:27017 and Dropbox's content server on 127.0.0.1:8090. Arguments: the back end's
''' Web.config, the folder that the Dropbox stand-in serves, then optionally an Extended JSON array
''' of entries to load into the collection that Web.config names.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim config = XDocument.Load(args(0))
        Dim setting = Function(key As String) config.Descendants("add").First(Function(x) x.@key = key).@value

        Dim mongo As New MongoStandIn
        If args.Length > 2 Then mongo.Load(setting("Mongo.Database"), setting("Mongo.Collection"), File.ReadAllText(args(2)))
        Listen(27017, AddressOf mongo.Serve)
        Console.WriteLine("MongoDB stand-in on 127.0.0.1:27017")

        Directory.CreateDirectory(args(1))
        Dim dropbox As New DropboxStandIn(args(1), setting("Dropbox.Access.Token"))
        Listen(8090, AddressOf dropbox.Serve)
        Console.WriteLine("Dropbox stand-in on 127.0.0.1:8090, serving " & Path.GetFullPath(args(1)))

        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Accepts connections on 127.0.0.1:port, each served on its own thread.</summary>
    Public Sub Listen(port As Integer, serve As Action(Of TcpClient))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Thread(
            Sub()
                Do
                    Dim client = listener.AcceptTcpClient()
                    Dim worker As New Thread(Sub() serve(client)) With {.IsBackground = True}
                    worker.Start()
                Loop
            End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub
End Module
