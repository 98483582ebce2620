' Stand-in for the SpedV server, which is not to be had. It speaks the protocol of the replacement
' ELROREX.SpedV.API library on 127.0.0.1 (port 45349 or the second argument), answers from the data
' file (data.json beside it or the first argument), and sends one event for each line typed on its
' standard input (see the README).
Imports Newtonsoft.Json.Linq
Imports ELROREX.SpedV.API.Enums

Module Server
    Private Class Client
        Public Link As TcpClient
        Public Writer As StreamWriter
        Public Key As String
    End Class

    Private data As JObject
    Private ReadOnly clients As New List(Of Client)

    Sub Main(args As String())
        data = JObject.Parse(File.ReadAllText(If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.json"))))
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 45349))
        listener.Start()
        Console.WriteLine("SpedV stand-in server on " & listener.LocalEndpoint.ToString())
        Dim acceptor As New Thread(Sub()
                                       Do
                                           Dim client As New Client With {.Link = listener.AcceptTcpClient()}
                                           Dim serving As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                           serving.Start()
                                       Loop
                                   End Sub) With {.IsBackground = True}
        acceptor.Start()
        Dim line = Console.ReadLine()
        Do Until line Is Nothing
            Try
                Command(line.Trim())
            Catch ex As Exception
                Console.WriteLine("?? " & ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub

    Private Sub Serve(client As Client)
        client.Writer = New StreamWriter(client.Link.GetStream()) With {.AutoFlush = True}
        SyncLock clients
            clients.Add(client)
        End SyncLock
        Try
            Dim reader As New StreamReader(client.Link.GetStream())
            Dim line = reader.ReadLine()
            Do Until line Is Nothing
                Console.WriteLine("<- " & line)
                Dim request = JObject.Parse(line)
                Send(client, New JObject From {{"id", request("id")}, {"result", Answer(client, request)}})
                line = reader.ReadLine()
            Loop
        Catch
        End Try
        SyncLock clients
            clients.Remove(client)
        End SyncLock
        client.Link.Close()
    End Sub

    Private Function Answer(client As Client, request As JObject) As JToken
        SyncLock data
            If request("cmd").ToString() = "login" Then
                client.Key = If(data("users")(request("key").ToString()) Is Nothing, Nothing, request("key").ToString())
                Return CInt(If(client.Key Is Nothing, LoginKeyAnswer.InvalidKey, LoginKeyAnswer.ValidKey))
            End If
            If client.Key Is Nothing Then Return Nothing
            Select Case request("cmd").ToString()
                Case "acttask"
                    Dim task = data("tasks")(data("task").ToString())
                    If task Is Nothing Then Return New JObject From {{"IsTaskActive", False}}
                    Dim active = CType(task.DeepClone(), JObject)
                    active("IsTaskActive") = True
                    Return active
                Case "whoami"
                    Return New JObject From {{"Result", data("users")(client.Key)}}
                Case "convinfo"
                    Return New JObject From {{"Result", Parts(data("convoy"))}}
            End Select
        End SyncLock
        Return Nothing
    End Function

    Private Function Parts(values As JToken) As JArray
        Return New JArray(CType(values, JObject).Properties().Select(Function(p) New JObject From {{"Name", p.Name}, {"Value", p.Value}}))
    End Function

    Private Sub Send(client As Client, message As JObject)
        Dim line = message.ToString(Newtonsoft.Json.Formatting.None)
        Console.WriteLine("-> " & line)
        SyncLock client
            client.Writer.WriteLine(line)
        End SyncLock
    End Sub

    ''' <summary>One typed line: a word and what follows it.</summary>
    Private Sub Command(line As String)
        Dim word = line.Split(" "c)(0)
        Dim rest = line.Substring(word.Length).Trim()
        Dim args As JArray
        SyncLock data
            Select Case word
                Case "ferry"
                    Dim values = rest.Split(";"c)
                    args = New JArray(values(0), values(1), CInt(values(2)), values(3), values(4))
                    Broadcast("FerryUsed", Function(c) args)
                Case "deduct"
                    Dim task = data("tasks")(rest)
                    Broadcast("NewDeduct", Function(c) New JArray(task))
                Case "tour"
                    Dim task = data("tasks")(rest)
                    Broadcast("OwnTourDeducted", Function(c) New JArray(data("users")(If(c.Key, "")), task))
                Case "pm"
                    Broadcast("NewPrivateMessage", Function(c) New JArray(New JObject From {{"Text", rest}}))
                Case "task"
                    data("task") = rest
                    Broadcast("TaskChanged", Function(c) New JArray(If(data("tasks")(rest), JValue.CreateNull())))
                Case "conv"
                    Dim changed = JObject.Parse(rest)
                    CType(data("convoy"), JObject).Merge(changed)
                    Broadcast("OwnConvoyInfoChanged", Function(c) New JArray(CObj(Parts(changed))))
                Case "kick"
                    Broadcast("KickedFromServer", Function(c) New JArray(rest))
                Case "drop"
                    For Each client In clients.ToArray()
                        client.Link.Close()
                    Next
                Case Else
                    Console.WriteLine("?? ferry FROM;TO;VALUE;CURRENCY;COMPANY | deduct ID | tour ID | pm TEXT | task [ID] | conv JSON | kick REASON | drop")
            End Select
        End SyncLock
    End Sub

    Private Sub Broadcast(name As String, args As Func(Of Client, JArray))
        SyncLock clients
            For Each client In clients
                If client.Key IsNot Nothing Then Send(client, New JObject From {{"event", name}, {"args", args(client)}})
            Next
        End SyncLock
    End Sub
End Module
