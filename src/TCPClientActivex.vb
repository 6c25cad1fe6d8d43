''' <summary>
''' Wraps a camera-over-TCP client and host in one control, with both drawing frames into
''' PictureBox1. Connect and the camera calls go to Client, while StartListening and StopListening
''' go to Host, and each component's connection events are raised again as this control's own
''' events. Port is shared: Connect passes it on each call, and Host reads it when it is built in
''' the constructor and again on each StartListening. The buffer and NoDelay setters write to both
''' components, but their getters read Client only.
''' </summary>
Public Class TCPClientActivex

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Client = New TCPCam.Client(PictureBox1)
        Host = New TCPCam.Host(PictureBox1, Port)

    End Sub

    Public Event OnFrameDraw(ByVal e As System.Windows.Forms.PaintEventArgs)
    Public Event Connected()
    Public Event Disconnected()
    Public Event OnConnection()
    Public Event LostConnection()
    Dim WithEvents Client As TCPCam.Client


    ''' <summary>
    ''' Changing Port leaves a Host that is already listening on its old port; the new value takes
    ''' effect at the next Connect or StartListening.
    ''' </summary>
    Public Port As Integer = 2020

    Public Sub Connect(ByVal IP As String)
        If Client Is Nothing Then Client = New TCPCam.Client(PictureBox1)
        Client.Connect(IP, Port)

    End Sub

    Private Sub Client_Connected() Handles Client.Connected
        RaiseEvent Connected()

    End Sub

    Private Sub Client_Disconnected() Handles Client.Disconnected
        RaiseEvent Disconnected()

    End Sub

    Public Sub StartCamera()
        ' The output size is read from the picture box only here, so a later resize is not picked
        ' up until StartCamera runs again.
        Client.CameraOutputSize = Me.PictureBox1.Size
        Client.StartCamera()
    End Sub

    Public Sub StopCamera()
        Client.StopCamera()
    End Sub

    Public Sub CameraSettings()
        Client.CameraSettings()
    End Sub

    Public Sub Disconnect()
        ' Calling Disconnect while not connected does nothing.
        If Client.isConnected Then Client.Disconnect()
    End Sub

    ReadOnly Property isConnected() As Boolean
        Get
            Return Client.isConnected
        End Get
    End Property

    ReadOnly Property isCameraOn() As Boolean
        Get
            Return Client.isCameraOn
        End Get

    End Property


#Region "Host"
    'Host

    Dim WithEvents Host As TCPCam.Host



    Private Sub Host_OnConnection() Handles Host.OnConnection
        RaiseEvent OnConnection()
    End Sub

    Private Sub Host_LostConnection() Handles Host.LostConnection
        RaiseEvent LostConnection()
    End Sub


    Public Sub StartListening()
        ' A new Host picks up the current Port, and WithEvents moves the event handlers to it.
        ' Buffer sizes and NoDelay set earlier are handed on from the replaced instance, which
        ' stops listening first.
        StopListening()
        Host = New TCPCam.Host(PictureBox1, Port) With {.SendBufferSize = Host.SendBufferSize, .ReceiveBufferSize = Host.ReceiveBufferSize, .NoDelay = Host.NoDelay}
        Host.StartConnection()
    End Sub

    Public Sub StopListening()
        ' Calling StopListening while not listening does nothing.
        If Host.isListening Then Host.CloseConnection()
    End Sub

    ReadOnly Property isListening() As Boolean
        Get
            Return Host.isListening
        End Get
    End Property

    Public Function GetImage() As Image
        ' While listening, the image comes from Host; otherwise it comes from Client, even when
        ' Client is not connected.
        If isListening Then
            Return Host.GetImage
        Else
            Return Client.GetImage
        End If
    End Function

    Public Property FrameRate() As Integer
        Get
            ' Only Client's frame rate is read and set; Host is left untouched.
            Return Client.CameraFPS
        End Get
        Set(ByVal value As Integer)
            Client.CameraFPS = value
        End Set
    End Property


    Public Property SendBufferSize() As Integer
        Get
            ' The getter reports Client's value, and the setter writes the same value to Host so
            ' that the two match.
            Return Client.SendBufferSize
        End Get
        Set(ByVal value As Integer)
            Client.SendBufferSize = value
            Host.SendBufferSize = value
        End Set
    End Property

    Public Property ReceiveBufferSize() As Integer
        Get
            Return Client.ReceiveBufferSize
        End Get
        Set(ByVal value As Integer)
            Client.ReceiveBufferSize = value
            Host.ReceiveBufferSize = value
        End Set
    End Property

    Public Property NoDelay() As Boolean
        Get
            Return Client.NoDelay
        End Get
        Set(ByVal value As Boolean)
            Client.NoDelay = value
            Host.NoDelay = value
        End Set
    End Property

#End Region


    Private Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        ' The paint arguments are passed through, so handlers can draw over each frame whenever
        ' the picture box repaints.
        RaiseEvent OnFrameDraw(e)
    End Sub
End Class
