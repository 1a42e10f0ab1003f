' A stand-in for the Leap Motion service, for playing without the controller: a WebSocket server
' on 127.0.0.1:6437 (any path) that sends each client a JSON frame about ten times a second, with
' as many pointables as the fingers typed on the console (0 to 5). End of input or Ctrl+C quits,
' closing each client with a close frame.
Imports System.Net.WebSockets
Imports System.Threading
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.Hosting

Module Program
    Private app As WebApplication
    Private fingers As Integer = 0
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()

    Sub Main()
        app = WebApplication.CreateBuilder({"--Logging:LogLevel:Default=Warning"}).Build()
        app.UseWebSockets()
        app.Run(AddressOf Serve)
        Task.Run(AddressOf ReadFingers)
        Console.WriteLine("Leap Motion stand-in on ws://127.0.0.1:6437; type 0 to 5 and Enter to set the fingers")
        app.Run("http://127.0.0.1:6437")
    End Sub

    Private Sub ReadFingers()
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            Dim count As Integer
            If Integer.TryParse(line, count) AndAlso count >= 0 AndAlso count <= 5 Then
                fingers = count
            Else
                Console.WriteLine("Refused: type a number from 0 to 5.")
            End If
            line = Console.ReadLine()
        End While
        app.Lifetime.StopApplication()
    End Sub

    Private Async Function Serve(context As HttpContext) As Task
        If Not context.WebSockets.IsWebSocketRequest Then
            context.Response.StatusCode = 400
            Return
        End If
        Using socket = Await context.WebSockets.AcceptWebSocketAsync()
            Console.WriteLine("Client connected: " & context.Request.Path.ToString())
            Dim reading = Ignore(socket)
            Dim frame = 0
            While socket.State = WebSocketState.Open AndAlso Not app.Lifetime.ApplicationStopping.IsCancellationRequested
                frame += 1
                Dim pointables = Enumerable.Range(1, fingers).Select(
                    Function(i) $"{{""id"":{i},""handId"":1,""tipPosition"":[{i * 20 - 60},200,0]}}")
                Dim json = $"{{""id"":{frame},""timestamp"":{clock.Elapsed.Ticks \ 10},""pointables"":[{String.Join(",", pointables)}]}}"
                Try
                    Await socket.SendAsync(Text.Encoding.UTF8.GetBytes(json), WebSocketMessageType.Text, True, CancellationToken.None)
                    Await Task.Delay(100)
                Catch ex As WebSocketException
                    Exit While
                End Try
            End While
            If socket.State = WebSocketState.Open OrElse socket.State = WebSocketState.CloseReceived Then
                Await socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)
            End If
        End Using
        Console.WriteLine("Client left")
    End Function

    ' Reads and ignores what the client sends (the app sends {"focused": true}) until it closes.
    Private Async Function Ignore(socket As WebSocket) As Task
        Dim buffer(4095) As Byte
        Try
            While (Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None)).MessageType <> WebSocketMessageType.Close
            End While
        Catch ex As WebSocketException
        End Try
    End Function
End Module
