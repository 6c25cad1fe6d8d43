Namespace TCPCam

    ' The sending side: runs the webcam, shows its frames and sends each one to a Host.
    Public Class Client

        Public Event Connected()
        Public Event Disconnected()

        ''' <summary>
        ''' Passed to Camera.Open only in StartCamera, so a new size takes effect at the next
        ''' StartCamera, not on a running camera.
        ''' </summary>
        Public CameraOutputSize As Size
        ''' <summary>
        ''' These three options are copied onto each new TcpClient in Connect, so changes made after
        ''' Connect do not reach an open connection.
        ''' </summary>
        Public SendBufferSize As Integer = 8192
        Public ReceiveBufferSize As Integer = 8192
        Public NoDelay As Boolean

        Private ReadOnly Picture As PictureBox
        Private ReadOnly Camera As New Webcam
        ''' <summary>
        ''' The interval is 1000 \ FPS milliseconds in integer division: 15 fps gives 66 ms. The
        ''' CameraFPS setter keeps it in step with FPS.
        ''' </summary>
        Private WithEvents FrameTimer As New Timer With {.Interval = 1000 \ 15}
        Private FPS As Integer = 15
        Private Connection As TcpClient
        Private LastImage As Image

        Public Sub New(ByVal Picture As PictureBox)
            Me.Picture = Picture
        End Sub

        Public Sub Connect(ByVal IP As String, ByVal Port As Integer)
            ' Connection is assigned only after Connect returns, so a failed connect throws,
            ' leaves isConnected unchanged and raises no Connected.
            Dim Socket As New TcpClient With {.SendBufferSize = SendBufferSize, .ReceiveBufferSize = ReceiveBufferSize, .NoDelay = NoDelay}
            Socket.Connect(IP, Port)
            Connection = Socket
            RaiseEvent Connected()
        End Sub

        Public Sub Disconnect()
            ' Expects an open connection. Send also calls this when a write fails, which is how a
            ' Host closing its end reaches Disconnected.
            Connection.Close()
            Connection = Nothing
            RaiseEvent Disconnected()
        End Sub

        Public ReadOnly Property isConnected() As Boolean
            Get
                Return Connection IsNot Nothing
            End Get
        End Property

        Public Sub StartCamera()
            Camera.Open(CameraOutputSize)
            FrameTimer.Start()
        End Sub

        Public Sub StopCamera()
            FrameTimer.Stop()
            Camera.Close()
        End Sub

        Public Sub CameraSettings()
            Camera.ShowSettings()
        End Sub

        Public ReadOnly Property isCameraOn() As Boolean
            Get
                ' "Camera on" means the frame timer is running; the Webcam itself is not queried.
                Return FrameTimer.Enabled
            End Get
        End Property

        Public Property CameraFPS() As Integer
            Get
                Return FPS
            End Get
            Set(ByVal value As Integer)
                FPS = value
                ' For example, 2 gives 500 ms. The value must be nonzero, because it is the
                ' divisor.
                FrameTimer.Interval = 1000 \ value
            End Set
        End Property

        Public Function GetImage() As Image
            Return LastImage
        End Function

        Private Sub FrameTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles FrameTimer.Tick
            ' Frames are taken, stored for GetImage and shown whether or not a Host is connected.
            ' Only the sending depends on Connection.
            LastImage = Camera.GetFrame()
            Picture.Image = LastImage
            If Connection IsNot Nothing Then Send(LastImage)
        End Sub

        ' One message a frame: its length as an Int32, then the frame as JPEG.
        Private Sub Send(ByVal Frame As Image)
            ' The frame is first encoded completely in memory, so its byte count is known before
            ' the length prefix is written.
            Using Jpeg As New MemoryStream
                Frame.Save(Jpeg, Imaging.ImageFormat.Jpeg)
                Try
                    ' The writer is not disposed, because disposing a BinaryWriter closes its
                    ' stream, which here is the connection's.
                    Dim Writer As New BinaryWriter(Connection.GetStream())
                    ' BinaryWriter writes a 4-byte little-endian Int32, which matches Host's
                    ' ReadInt32. A 5,000-byte JPEG goes out as 4 + 5,000 bytes.
                    Writer.Write(CInt(Jpeg.Length))
                    Writer.Write(Jpeg.ToArray())
                Catch ex As IOException
                    ' Disconnect clears Connection, so later ticks stop sending and Disconnected
                    ' is raised once.
                    Disconnect()
                End Try
            End Using
        End Sub

    End Class

End Namespace
