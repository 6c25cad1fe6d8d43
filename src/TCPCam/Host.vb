Namespace TCPCam

    ' The listening side: takes one Client at a time and shows the frames it sends.
    Public Class Host

        Public Event OnConnection()
        Public Event LostConnection()

        ''' <summary>
        ''' Applied to each socket that Listen accepts, so values set before a Client connects are
        ''' used for that Client.
        ''' </summary>
        Public SendBufferSize As Integer = 8192
        Public ReceiveBufferSize As Integer = 8192
        Public NoDelay As Boolean

        Private ReadOnly Picture As PictureBox
        Private ReadOnly Port As Integer
        Private Listener As TcpListener
        Private Connection As TcpClient
        Private LastImage As Image

        Public Sub New(ByVal Picture As PictureBox, ByVal Port As Integer)
            Me.Picture = Picture
            Me.Port = Port
        End Sub

        Public Sub StartConnection()
            ' Listens on every local interface. If Start throws, for example because the port is
            ' taken, Listener stays unchanged.
            Dim Started As New TcpListener(IPAddress.Any, Port)
            Started.Start()
            Listener = Started
            ' The loop gets its own listener reference. When Listener no longer points to it, the
            ' loop can treat the resulting exception as a requested stop.
            Dim Worker As New Threading.Thread(Sub() Listen(Started)) With {.IsBackground = True}
            Worker.Start()
        End Sub

        Public Sub CloseConnection()
            Dim Stopped As TcpListener = Listener
            ' Listener is cleared before Stop. The exceptions that Stop and Close cause in the
            ' blocked worker then fail Receive's filter and pass Listen's, so they end the loop
            ' quietly. Requires an earlier StartConnection.
            Listener = Nothing
            Stopped.Stop()
            ' Closing the accepted socket unblocks a pending read. The Client learns of it only
            ' when one of its later writes fails.
            If Connection IsNot Nothing Then Connection.Close()
        End Sub

        Public ReadOnly Property isListening() As Boolean
            Get
                Return Listener IsNot Nothing
            End Get
        End Property

        Public Function GetImage() As Image
            Return LastImage
        End Function

        Private Sub OnPicture(ByVal Action As MethodInvoker)
            ' Invoke runs the action on the PictureBox's thread and waits for it, so events and
            ' image updates from the worker happen there, in order.
            Picture.Invoke(Action)
        End Sub

        Private Sub Listen(ByVal Started As TcpListener)
            Try
                Do
                    ' Only one Client is served at a time. The next AcceptTcpClient is reached
                    ' only after Receive returns, and until then a new connect waits in the
                    ' listener's queue.
                    Connection = Started.AcceptTcpClient()
                    Connection.SendBufferSize = SendBufferSize
                    Connection.ReceiveBufferSize = ReceiveBufferSize
                    Connection.NoDelay = NoDelay
                    OnPicture(Sub() RaiseEvent OnConnection())
                    Receive(New BinaryReader(Connection.GetStream()))
                    Connection.Close()
                    ' Raised after every Client ends, whether it closed cleanly or the read
                    ' failed.
                    OnPicture(Sub() RaiseEvent LostConnection())
                Loop
            Catch ex As Exception When Listener IsNot Started
                ' CloseConnection stopped the listener or closed the connection.
            End Try
        End Sub

        ' Reads messages until the Client closes or the connection breaks: an Int32 length, then a JPEG frame.
        Private Sub Receive(ByVal Reader As BinaryReader)
            Try
                Do
                    ' A clean close by the Client ends ReadInt32 with an EndOfStreamException, an
                    ' IOException, which the filter catches while still listening.
                    Dim Length As Integer = Reader.ReadInt32()
                    Dim Data As Byte() = Reader.ReadBytes(Length)
                    ' ReadBytes returns fewer bytes than asked only at end of stream, so a frame
                    ' cut short ends the loop instead of being decoded.
                    If Data.Length < Length Then Exit Do
                    ' The MemoryStream stays open, because an Image made by FromStream needs its
                    ' stream for as long as the image is used.
                    Dim Frame As Image = Image.FromStream(New MemoryStream(Data))
                    LastImage = Frame
                    ' The lambda captures the local Frame, so it shows this frame even if
                    ' LastImage has changed by the time it runs.
                    OnPicture(Sub() Picture.Image = Frame)
                Loop
            Catch ex As IOException When Listener IsNot Nothing
            End Try
        End Sub

    End Class

End Namespace
