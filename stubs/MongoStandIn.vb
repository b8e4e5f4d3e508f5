''' <summary>
''' Stand-in for a MongoDB server, for this machine where none can be installed. It speaks the
''' wire protocol that MongoDB.Driver 2.30 uses (the first handshake as OP_QUERY answered with
''' OP_REPLY, everything else as OP_MSG) and keeps the documents in memory, per database and
''' collection. Commands: hello/isMaster, find, count, insert, delete. Filters: top-level fields
''' (implicitly and-ed), $and, $gte, $exists.
''' </summary>
Public Class MongoStandIn
    Private Const OpReply As Integer = 1
    Private Const OpQuery As Integer = 2004
    Private Const OpMsg As Integer = 2013

    Private ReadOnly Collections As New Dictionary(Of String, List(Of BsonDocument))
    Private NextRequestId As Integer

    ''' <summary>Adds the documents of an Extended JSON array to a collection.</summary>
    Public Sub Load(database As String, collection As String, json As String)
        For Each entry In BsonSerializer.Deserialize(Of BsonArray)(json)
            Documents(database & "." & collection).Add(entry.AsBsonDocument)
        Next
    End Sub

    Public Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim reader As New BinaryReader(stream)
            Try
                Do
                    Dim length = reader.ReadInt32()
                    Dim requestId = reader.ReadInt32()
                    reader.ReadInt32()
                    Dim opCode = reader.ReadInt32()
                    Dim body = reader.ReadBytes(length - 16)
                    ' Each message is read whole before it is answered, so a client that pipelines
                    ' several requests gets replies in order on this one thread.
                    Dim reply As Byte()
                    If opCode = OpQuery Then
                        reply = ReplyToQuery(requestId, body)
                    ElseIf opCode = OpMsg Then
                        reply = ReplyToMsg(requestId, body)
                    Else
                        Exit Do
                    End If
                    stream.Write(reply, 0, reply.Length)
                Loop
            Catch ex As EndOfStreamException
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' OP_QUERY: flags, full collection name, skip, return count, the command document.
    Private Function ReplyToQuery(requestId As Integer, body As Byte()) As Byte()
        Using reader As New BinaryReader(New MemoryStream(body))
            reader.ReadInt32()
            Dim fullName = ReadCString(reader)
            reader.ReadInt64()
            Dim command = ReadDocument(reader)
            Dim answer = Execute(fullName.Substring(0, fullName.IndexOf("."c)), command)
            Return Message(requestId, OpReply,
                Sub(w)
                    w.Write(0)
                    w.Write(0L)
                    w.Write(0)
                    w.Write(1)
                    w.Write(answer.ToBson())
                End Sub)
        End Using
    End Function

    ' OP_MSG: flag bits, then sections: kind 0 the command document, kind 1 a named document
    ' sequence that becomes an array field of the command.
    Private Function ReplyToMsg(requestId As Integer, body As Byte()) As Byte()
        Dim command As BsonDocument = Nothing
        Dim sequences As New BsonDocument
        Using reader As New BinaryReader(New MemoryStream(body))
            reader.ReadInt32()
            While reader.BaseStream.Position < body.Length
                If reader.ReadByte() = 0 Then
                    command = ReadDocument(reader)
                Else
                    Dim sectionEnd = reader.BaseStream.Position + reader.ReadInt32()
                    Dim name = ReadCString(reader)
                    Dim list As New BsonArray
                    While reader.BaseStream.Position < sectionEnd
                        list.Add(ReadDocument(reader))
                    End While
                    sequences(name) = list
                End If
            End While
        End Using
        command.Merge(sequences)
        Dim answer = Execute(command.GetValue("$db", "admin").AsString, command)
        Return Message(requestId, OpMsg,
            Sub(w)
                w.Write(0)
                w.Write(CByte(0))
                w.Write(answer.ToBson())
            End Sub)
    End Function

    Private Function Message(responseTo As Integer, opCode As Integer, write As Action(Of BinaryWriter)) As Byte()
        Using buffer As New MemoryStream, writer As New BinaryWriter(buffer)
            writer.Write(0)
            writer.Write(Interlocked.Increment(NextRequestId))
            writer.Write(responseTo)
            writer.Write(opCode)
            write(writer)
            writer.Seek(0, SeekOrigin.Begin)
            writer.Write(CInt(buffer.Length))
            Return buffer.ToArray()
        End Using
    End Function

    Private Function Execute(database As String, command As BsonDocument) As BsonDocument
        Dim name = command.GetElement(0).Name
        Try
            SyncLock Collections
                Select Case name
                    Case "hello", "isMaster", "ismaster"
                        Return New BsonDocument From {
                            {"ismaster", True}, {"isWritablePrimary", True}, {"helloOk", True},
                            {"maxBsonObjectSize", 16777216}, {"maxMessageSizeBytes", 48000000},
                            {"maxWriteBatchSize", 100000}, {"localTime", DateTime.UtcNow},
                            {"logicalSessionTimeoutMinutes", 30}, {"connectionId", 1},
                            {"minWireVersion", 0}, {"maxWireVersion", 21}, {"readOnly", False}, {"ok", 1}}
                    Case "find"
                        ' find answers with every match in one first batch and cursor id 0,
                        ' ignoring limit, skip, projection and batchSize. A real MongoDB server
                        ' applies those options and can leave a cursor open for getMore.
                        Dim found = Query(database, command, "filter")
                        Return New BsonDocument From {
                            {"cursor", New BsonDocument From {{"firstBatch", New BsonArray(found)}, {"id", 0L}, {"ns", database & "." & command(0).AsString}}},
                            {"ok", 1}}
                    Case "count"
                        Return New BsonDocument From {{"n", Query(database, command, "query").Count}, {"ok", 1}}
                    Case "insert"
                        Dim list = Documents(database & "." & command(0).AsString)
                        Dim inserted = command("documents").AsBsonArray
                        For Each document In inserted
                            list.Add(document.AsBsonDocument)
                        Next
                        Return New BsonDocument From {{"n", inserted.Count}, {"ok", 1}}
                    Case "delete"
                        Dim list = Documents(database & "." & command(0).AsString)
                        Dim removed = 0
                        For Each delete In command("deletes").AsBsonArray
                            Dim filter = delete("q").AsBsonDocument
                            ' Every delete statement removes all documents its filter matches,
                            ' whatever its limit. In MongoDB, a statement with limit 1 removes at
                            ' most one document.
                            Dim matching = list.Where(Function(d) Matches(d, filter)).ToList()
                            For Each document In matching
                                list.Remove(document)
                            Next
                            removed += matching.Count
                        Next
                        Return New BsonDocument From {{"n", removed}, {"ok", 1}}
                    Case Else
                        Throw New NotSupportedException(String.Format("no such command: '{0}'", name))
                End Select
            End SyncLock
        Catch ex As Exception
            ' Every failure, including an unsupported filter, gets the same error code here. A
            ' real server picks the code by the kind of error.
            Return New BsonDocument From {{"ok", 0}, {"errmsg", ex.Message}, {"code", 59}}
        End Try
    End Function

    Private Function Documents(fullName As String) As List(Of BsonDocument)
        If Not Collections.ContainsKey(fullName) Then Collections(fullName) = New List(Of BsonDocument)
        Return Collections(fullName)
    End Function

    ''' <summary>The documents that pass the command's filter, sorted.</summary>
    Private Function Query(database As String, command As BsonDocument, filterName As String) As List(Of BsonDocument)
        Dim filter = command.GetValue(filterName, New BsonDocument).AsBsonDocument
        Dim found = Documents(database & "." & command(0).AsString).Where(Function(d) Matches(d, filter)).ToList()
        If command.Contains("sort") Then
            Dim sort = command("sort").AsBsonDocument
            found.Sort(
                Function(a, b)
                    For Each key In sort
                        Dim order = a.GetValue(key.Name, BsonNull.Value).CompareTo(b.GetValue(key.Name, BsonNull.Value))
                        If order <> 0 Then Return If(key.Value.ToInt32() < 0, -order, order)
                    Next
                    Return 0
                End Function)
        End If
        Return found
    End Function

    Private Function Matches(document As BsonDocument, filter As BsonDocument) As Boolean
        For Each condition In filter
            If condition.Name = "$and" Then
                If Not condition.Value.AsBsonArray.All(Function(f) Matches(document, f.AsBsonDocument)) Then Return False
            ElseIf condition.Value.IsBsonDocument Then
                For Each op In condition.Value.AsBsonDocument
                    Dim present = document.Contains(condition.Name)
                    Select Case op.Name
                        Case "$exists"
                            If present <> op.Value.ToBoolean() Then Return False
                        Case "$gte"
                            ' Only values of the same kind compare: numbers, strings or dates.
                            If Not present OrElse Kind(document(condition.Name)) <> Kind(op.Value) OrElse
                                document(condition.Name).CompareTo(op.Value) < 0 Then Return False
                        Case Else
                            Throw New NotSupportedException("unknown operator: " & op.Name)
                    End Select
                Next
            Else
                ' A plain equality condition such as {sgv: 120} is refused here, while MongoDB
                ' matches documents whose field equals the value.
                Throw New NotSupportedException("unsupported filter on " & condition.Name)
            End If
        Next
        Return True
    End Function

    Private Function Kind(value As BsonValue) As String
        Select Case value.BsonType
            Case BsonType.Int32, BsonType.Int64, BsonType.Double, BsonType.Decimal128
                Return "number"
            Case BsonType.String, BsonType.Symbol
                Return "string"
            Case Else
                Return value.BsonType.ToString()
        End Select
    End Function

    Private Function ReadCString(reader As BinaryReader) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b = reader.ReadByte()
            If b = 0 Then Exit Do
            bytes.Add(b)
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Private Function ReadDocument(reader As BinaryReader) As BsonDocument
        Dim size = reader.ReadInt32()
        reader.BaseStream.Seek(-4, SeekOrigin.Current)
        Return BsonSerializer.Deserialize(Of BsonDocument)(reader.ReadBytes(size))
    End Function
End Class
