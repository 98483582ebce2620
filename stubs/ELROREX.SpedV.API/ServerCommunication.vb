' Replaces the maker's client library ELROREX.SpedV.API, which is not to be had: the link to the
' SpedV server. One JSON object a line over TCP: requests {"id","cmd",...} are answered with
' {"id","result"}; events come as {"event","args"}.
Imports Newtonsoft.Json.Linq
Imports ELROREX.SpedV.API.Enums
Imports ELROREX.SpedV.API.Objects.Live
Imports ELROREX.SpedV.API.Objects.Users
Imports ELROREX.SpedV.API.Objects.Speditions
Imports ELROREX.SpedV.API.ServerCommunication.Answers
Imports ELROREX.SpedV.API.ServerCommunication.Helper

Namespace ServerCommunication
    ''' <summary>Keeps the link up: when it is lost or can't be made, Connection_Lost; every few
    ''' seconds Reconnect and a new try, which logs in again and sends what is still unanswered.</summary>
    Public MustInherit Class AbstractClient
        Public Enum ConnectionState
            Connection_Lost
            Reconnect
        End Enum

        Public Event ConnectionStatusChanged(newState As ConnectionState)

        Private ReadOnly host As String
        Private ReadOnly port As Integer
        Private ReadOnly pending As New Dictionary(Of Integer, (Line As String, Answer As TaskCompletionSource(Of JToken)))
        Private lastId As Integer
        Private loginLine As String
        Private link As TcpClient
        Private writer As IO.StreamWriter
        Private closed As Boolean
        Private context As SynchronizationContext

        Protected Sub New(host As String, port As Integer)
            Me.host = host
            Me.port = port
        End Sub

        ''' <summary>Starts the link; events are raised on the SynchronizationContext at hand now.</summary>
        Public Sub Connect()
            context = SynchronizationContext.Current
            Dim worker As New Thread(AddressOf Run) With {.IsBackground = True}
            worker.Start()
        End Sub

        Public Sub ExitConnection()
            closed = True
            link?.Close()
        End Sub

        Private Sub Run()
            Do Until closed
                Try
                    link = New TcpClient(host, port)
                    Dim reader As New IO.StreamReader(link.GetStream())
                    SyncLock pending
                        writer = New IO.StreamWriter(link.GetStream()) With {.AutoFlush = True}
                        If loginLine IsNot Nothing Then writer.WriteLine(loginLine)
                        For Each waiting In pending.Values.Where(Function(w) w.Line <> loginLine)
                            writer.WriteLine(waiting.Line)
                        Next
                    End SyncLock
                    Dim line = reader.ReadLine()
                    Do Until line Is Nothing
                        Receive(JObject.Parse(line))
                        line = reader.ReadLine()
                    Loop
                Catch
                End Try
                SyncLock pending
                    writer = Nothing
                End SyncLock
                link?.Close()
                If closed Then Exit Do
                Raise(Sub() RaiseEvent ConnectionStatusChanged(ConnectionState.Connection_Lost))
                Thread.Sleep(3000)
                Raise(Sub() RaiseEvent ConnectionStatusChanged(ConnectionState.Reconnect))
            Loop
        End Sub

        Private Sub Receive(message As JObject)
            If message("event") IsNot Nothing Then
                Raise(Sub() OnEvent(message("event").ToString(), message("args")))
                Return
            End If
            Dim id = message("id").ToObject(Of Integer)()
            Dim waiting As (Line As String, Answer As TaskCompletionSource(Of JToken)) = Nothing
            SyncLock pending
                If Not pending.TryGetValue(id, waiting) Then Return
                pending.Remove(id)
            End SyncLock
            waiting.Answer.SetResult(message("result"))
        End Sub

        Protected Sub Raise(action As Action)
            If context Is Nothing Then
                action()
            Else
                context.Post(Sub(state) action(), Nothing)
            End If
        End Sub

        ''' <summary>Sends a request (again after each reconnect until it is answered); a login
        ''' request is also sent first on every new link.</summary>
        Protected Function Request(command As JObject) As Tasks.Task(Of JToken)
            Dim answer As New TaskCompletionSource(Of JToken)
            SyncLock pending
                lastId += 1
                command("id") = lastId
                Dim line = command.ToString(Newtonsoft.Json.Formatting.None)
                If command("cmd").ToString() = "login" Then loginLine = line
                pending(lastId) = (line, answer)
                Try
                    writer?.WriteLine(line)
                Catch
                End Try
            End SyncLock
            Return answer.Task
        End Function

        Protected MustOverride Sub OnEvent(name As String, args As JToken)
    End Class

    Public Class APIConnection
        Inherits AbstractClient

        Public Event OwnConvoyInfoChanged(changed As List(Of ConvoyInfoPart))
        Public Event FerryUsed(from As String, too As String, value As Integer, currency As String, company As String)
        Public Event NewDeduct(task As Task)
        Public Event NewPrivateMessage(pm As PrivateMessage)
        Public Event OwnTourDeducted(usr As User, task As Task)
        Public Event KickedFromServer(reason As String)
        Public Event TaskChanged(task As Task)

        Private ReadOnly apikey As String

        ''' <summary>certificate: the stand-in server speaks no TLS, so it is not used.</summary>
        Public Sub New(host As String, apikey As String, certificate As Security.Cryptography.X509Certificates.X509Certificate2, port As Integer)
            MyBase.New(host, port)
            Me.apikey = apikey
        End Sub

        Public Async Function Login() As Tasks.Task(Of LoginKeyAnswer)
            Return (Await Request(New JObject From {{"cmd", "login"}, {"key", apikey}})).ToObject(Of LoginKeyAnswer)()
        End Function

        Public Async Function GetActTask() As Tasks.Task(Of ActTaskAnswer)
            Return (Await Request(New JObject From {{"cmd", "acttask"}})).ToObject(Of ActTaskAnswer)()
        End Function

        Public Async Function GetWhoAmI() As Tasks.Task(Of Answer(Of User))
            Return (Await Request(New JObject From {{"cmd", "whoami"}})).ToObject(Of Answer(Of User))()
        End Function

        Public Async Function GetFullConvInfo() As Tasks.Task(Of Answer(Of List(Of ConvoyInfoPart)))
            Return (Await Request(New JObject From {{"cmd", "convinfo"}})).ToObject(Of Answer(Of List(Of ConvoyInfoPart)))()
        End Function

        Protected Overrides Sub OnEvent(name As String, args As JToken)
            Select Case name
                Case "OwnConvoyInfoChanged"
                    RaiseEvent OwnConvoyInfoChanged(args(0).ToObject(Of List(Of ConvoyInfoPart))())
                Case "FerryUsed"
                    RaiseEvent FerryUsed(args(0).ToString(), args(1).ToString(), args(2).ToObject(Of Integer)(), args(3).ToString(), args(4).ToString())
                Case "NewDeduct"
                    RaiseEvent NewDeduct(args(0).ToObject(Of Task)())
                Case "NewPrivateMessage"
                    RaiseEvent NewPrivateMessage(args(0).ToObject(Of PrivateMessage)())
                Case "OwnTourDeducted"
                    RaiseEvent OwnTourDeducted(args(0).ToObject(Of User)(), args(1).ToObject(Of Task)())
                Case "KickedFromServer"
                    RaiseEvent KickedFromServer(args(0).ToString())
                Case "TaskChanged"
                    RaiseEvent TaskChanged(args(0).ToObject(Of Task)())
            End Select
        End Sub
    End Class
End Namespace
