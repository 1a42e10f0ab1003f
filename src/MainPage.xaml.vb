' Runs a number-guessing game: the page shows a random number from 1 to 5, reads frames from a
' local WebSocket service, and reports whether the counted pointables match that number. Each
' rendered frame calls Connect while messageWebSocket is Nothing, so a failed or closed connection
' is retried on a later frame. Received JSON text goes through MarshalText on the UI dispatcher,
' which turns it into XML, counts the pointables elements and updates the result and message
' controls. The shared flag makes a new number appear only after a judged round ends.
Imports System.Xml.Linq.XElement

Imports System.Threading

Imports Windows.Storage.Streams
Imports Windows.Networking
Imports Windows.Networking.Sockets
Imports Windows.UI
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Media
Imports Windows.UI.Xaml.Navigation
Imports Windows.Web
Imports Newtonsoft.Json

Partial Public NotInheritable Class MainPage
    Inherits Page
    Public Sub New()

        InitializeComponent()
    End Sub

    Private Client As MessageWebSocket
    Private myDataWriter As DataWriter

    Private messageWebSocket As MessageWebSocket '(1)
    Private myData As String

    Dim xmldoc As XElement
    Dim myPointables As IEnumerable(Of XElement)
    Dim myPointableCount As Integer

    Private Rnd As Random
    Private readingText As String
    ''' <summary>
    ''' Set once a nonzero count has been judged, so that only the first empty frame afterwards
    ''' draws a new number, and empty frames before that leave the display unchanged.
    ''' </summary>
    Private flag As Boolean = False

    Protected Overrides Sub OnNavigatedTo(e As NavigationEventArgs)

        ' Rendering fires once per frame, so reconnection attempts happen at frame rate while no
        ' socket is held.
        AddHandler Windows.UI.Xaml.Media.CompositionTarget.Rendering, AddressOf CompositionTarget_Rendering

        DataShow()
    End Sub

    Private Sub CompositionTarget_Rendering(sender As Object, e As Object)
        '(1) 接続が無い場合だけ、Leap Motionサービスに接続する
        If messageWebSocket Is Nothing Then
            Connect()
        End If
    End Sub

    Private Async Sub Connect()
        '(2) 接続中の描画でもう一つ接続しないよう、待つ前にmessageWebSocketに入れる
        Client = New MessageWebSocket()
        messageWebSocket = Client
        Client.Control.MessageType = SocketMessageType.Utf8
        AddHandler Client.MessageReceived, AddressOf Client_MessageReceived
        AddHandler Client.Closed, AddressOf Client_Closed
        Try
            Await Client.ConnectAsync(New Uri("ws://127.0.0.1:6437/v6.json"))
            'フォーカスを要求するメッセージを送信
            myDataWriter = New DataWriter(Client.OutputStream)
            ' The focus request is sent only after ConnectAsync succeeds; a failure in either step
            ' clears messageWebSocket so the next frame tries again.
            myDataWriter.WriteString("{""focused"": true}")
            Await myDataWriter.StoreAsync()
        Catch ex As Exception
            'サービスが無い場合は、次の描画で再接続する
            messageWebSocket = Nothing
        End Try
    End Sub

    Private Sub DataShow()

        Rnd = New Random()
        ' Next(1, 6) excludes the upper bound, giving 1 through 5.
        sourceTextBox.Text = Rnd.Next(1, 6).ToString
    End Sub

    Private Sub Client_MessageReceived(
                sender As MessageWebSocket,
                args As MessageWebSocketMessageReceivedEventArgs)
        '(1) データ受信の場合
        Try
            'データリーダを生成する
            Using myDataReader As DataReader = args.GetDataReader()
                myDataReader.UnicodeEncoding = UnicodeEncoding.Utf8
                Dim myData As String = myDataReader.ReadString(myDataReader.UnconsumedBufferLength)
                '受信メッセージを表示
                MarshalText(OutPutField, myData & vbCrLf)

            End Using
        Catch ex As Exception
            ' Unknown means the exception is not a socket error, so the connection is kept; any
            ' other status is handled like a close.
            Dim status As WebErrorStatus = WebSocketError.GetStatus(ex.GetBaseException().HResult)
            If status = WebErrorStatus.Unknown Then
                Return
            End If
            '接続が切れた場合は、閉じた時と同じく次の描画で再接続する
            Client_Closed(sender, Nothing)
        End Try
    End Sub

    '-----------------------------------------------
    '(1) データ送・受信時、レシーブ時のテキストボックス内容を表示
    Private Sub MarshalText(output As TextBox, value As String)
        '(3) コントロールにデータを表示する。
        Dim actionControl = output.Dispatcher.RunAsync(
            Windows.UI.Core.CoreDispatcherPriority.Normal,
            Sub()
                Try
                    output.Text = value

                    ' Wrapping the frame in a "Leap" root lets any JSON object convert to a single
                    ' XML document; a frame that fails to convert or count is dropped by the empty
                    ' catch.
                    Dim doc = Newtonsoft.Json.JsonConvert.DeserializeXNode(output.Text, "Leap")
                    xmldoc = Parse(doc.ToString)
                    myPointables = From pointable In xmldoc.Descendants("pointables") Select pointable
                    myPointableCount = myPointables.Count
                    resultTextBox.Text = myPointableCount

                    ' Text and the number 0 are compared through conversion. For example, with the
                    ' source showing 3, a count of 3 gives the red "correct" message and a count
                    ' of 2 gives the gray "wrong" message.
                    If resultTextBox.Text <> 0 Then
                        flag = True
                        If sourceTextBox.Text.Equals(resultTextBox.Text) Then
                            messageTextBlock.Foreground = New SolidColorBrush(Colors.Red)
                            readingText = "私は" + sourceTextBox.Text + "の数字を思っていました。すごい！正解です。"
                        Else
                            messageTextBlock.Foreground = New SolidColorBrush(Colors.Gray)
                            readingText = "私は" + sourceTextBox.Text + "の数字を思っていました。残念！不正解です。"
                        End If
                        messageTextBlock.Text = readingText

                    ElseIf (resultTextBox.Text = 0 AndAlso flag = True) Then
                        ' With flag set, the first zero-count frame clears the message, picks a
                        ' new number and resets flag, starting the next round.
                        messageTextBlock.Text = String.Empty
                        DataShow()
                        flag = False

                    End If
                Catch ee As System.Exception
                End Try
            End Sub)
    End Sub
    Private Sub Client_Closed(sender As IWebSocket,
            args As WebSocketClosedEventArgs)
        '(1) 自身のメッセージWebSocketオブジェクトをnullに
        Interlocked.Exchange(Me.messageWebSocket, Nothing)
        ' Clearing messageWebSocket above lets the next frame reconnect; Client still refers to
        ' the old socket until Connect replaces it.
        If Me.Client IsNot Nothing Then
            Me.Client.Dispose()
        End If
    End Sub

End Class
