''' <summary>
''' Starts the stand-ins for the outside servers of the back end on this machine: a MongoDB server
''' on 127.0.0.1:27017. Arguments: the back end's Web.config, then optionally an Extended JSON
''' array of entries to load into the collection that Web.config names.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim config = XDocument.Load(args(0))
        Dim setting = Function(key As String) config.Descendants("add").First(Function(x) x.@key = key).@value

        Dim mongo As New MongoStandIn
        If args.Length > 1 Then mongo.Load(setting("Mongo.Database"), setting("Mongo.Collection"), File.ReadAllText(args(1)))
        mongo.Start(27017)
        Console.WriteLine("MongoDB stand-in on 127.0.0.1:27017")

        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
