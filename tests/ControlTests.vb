' Drives TCPClientActivex as a hosting program does: in a shown Form, over 127.0.0.1.
Public Class ControlTests
    Implements IDisposable

    ''' <summary>
    ''' Collects each control made by Shown, so Dispose can stop and close all of them.
    ''' </summary>
    Private ReadOnly Controls As New List(Of TCPClientActivex)

    Private Function Shown(ByVal Port As Integer, ByVal Size As Size) As TCPClientActivex
        ' Each test uses its own port (2031 to 2036), so a listener left by one test cannot
        ' collide with another.
        Dim Control As New TCPClientActivex With {.Port = Port, .Size = Size}
        Dim Window As New Form
        Window.Controls.Add(Control)
        ' The form is shown so the control gets a window handle, which Control.Invoke needs for
        ' the listening side's calls from its worker thread.
        Window.Show()
        Controls.Add(Control)
        Return Control
    End Function

    ''' <summary>
    ''' The wait pumps messages, because the test thread is the UI thread. Timer ticks and the
    ''' Host's blocking Invoke calls run only while it pumps. It gives up after 10 seconds and
    ''' returns the final check.
    ''' </summary>
    Private Shared Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        Dim Deadline As Date = Now.AddSeconds(10)
        Do Until Condition() OrElse Now > Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return Condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Control As TCPClientActivex In Controls
            ' The camera is stopped first, so no frame tick writes to a link that is being
            ' dropped.
            Control.StopCamera()
            Control.Disconnect()
            Control.StopListening()
            Control.FindForm().Close()
        Next
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub StartCameraShowsFramesOfTheControlsSizeUntilStopCamera()
        Dim Camera As TCPClientActivex = Shown(2031, New Size(200, 150))
        Camera.StartCamera()
        Assert.True(Camera.isCameraOn)
        Assert.True(WaitFor(Function() Camera.GetImage() IsNot Nothing))
        Assert.Equal(New Size(200, 150), Camera.GetImage().Size)
        Camera.StopCamera()
        Assert.False(Camera.isCameraOn)
    End Sub

    <Fact>
    Public Sub FrameRateSlowsTheRunningCamera()
        Dim Camera As TCPClientActivex = Shown(2032, New Size(200, 150))
        Camera.StartCamera()
        ' At 2 fps the interval is 500 ms, so about 3 new frames arrive in 1.5 s. The 2 to 6 range
        ' also allows for a Nothing entry before the first tick, an earlier frame, and timing
        ' slack.
        Camera.FrameRate = 2
        Dim Frames As New HashSet(Of Image)
        Dim Until As Date = Now.AddSeconds(1.5)
        Do While Now < Until
            Frames.Add(Camera.GetImage())
            Application.DoEvents()
        Loop
        Assert.InRange(Frames.Count, 2, 6)
    End Sub

    <Fact>
    Public Sub CameraSettingsOpensADialog()
        Dim Camera As TCPClientActivex = Shown(2033, New Size(200, 150))
        Dim Settings As Control = Nothing
        ' ShowDialog blocks this thread in a modal loop. The timer ticks inside that loop, records
        ' the dialog's first control and closes the dialog so CameraSettings returns. It is
        ' stopped first so it does not tick again.
        Dim Closer As New Timer With {.Interval = 200}
        AddHandler Closer.Tick, Sub()
                                    Dim Opened As Form = Application.OpenForms.Cast(Of Form).Single(Function(Open) Open.Modal)
                                    Settings = Opened.Controls(0)
                                    Closer.Stop()
                                    Opened.Close()
                                End Sub
        Closer.Start()
        Camera.CameraSettings()
        Closer.Stop()
        Assert.IsType(Of PropertyGrid)(Settings)
    End Sub

    <Fact>
    Public Sub ListeningControlShowsAndDrawsTheSendersFrames()
        Dim Receiver As TCPClientActivex = Shown(2034, New Size(320, 240))
        ' Same port so it connects to the Receiver. The smaller size shows that the received frame
        ' is the Sender's.
        Dim Sender As TCPClientActivex = Shown(2034, New Size(160, 120))
        Dim Connections, Draws As Integer
        AddHandler Receiver.OnConnection, Sub() Connections += 1
        ' Draws counts only draws that happen after an image has been received.
        AddHandler Receiver.OnFrameDraw, Sub(e) If Receiver.GetImage() IsNot Nothing Then Draws += 1
        Receiver.NoDelay = True
        Receiver.StartListening()
        Sender.Connect("127.0.0.1")
        Sender.StartCamera()
        Assert.True(WaitFor(Function() Receiver.GetImage() IsNot Nothing AndAlso Draws > 1))
        Assert.Equal(1, Connections)
        Assert.Equal(New Size(160, 120), Receiver.GetImage().Size)
        ' The accepted socket keeps the NoDelay that was set before StartListening.
        Dim Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' Reflection reaches the private Host property and the Host's Connection field. The
        ' NoDelay read on an Object is late-bound.
        Dim Host As Object = GetType(TCPClientActivex).GetProperty("Host", Hidden).GetValue(Receiver)
        Assert.True(GetType(TCPCam.Host).GetField("Connection", Hidden).GetValue(Host).NoDelay)
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnectRaiseTheirEventsOnBothSidesAndTheNextConnectIsTaken()
        Dim Receiver As TCPClientActivex = Shown(2035, New Size(200, 150))
        Dim Sender As TCPClientActivex = Shown(2035, New Size(200, 150))
        Dim Events As New List(Of String)
        AddHandler Sender.Connected, Sub() Events.Add("Connected")
        AddHandler Sender.Disconnected, Sub() Events.Add("Disconnected")
        AddHandler Receiver.OnConnection, Sub() Events.Add("OnConnection")
        AddHandler Receiver.LostConnection, Sub() Events.Add("LostConnection")
        Receiver.StartListening()
        Sender.Connect("127.0.0.1")
        Assert.True(Sender.isConnected)
        ' Connected is raised inside Connect, but OnConnection arrives later through Invoke from
        ' the worker, hence the wait.
        Assert.True(WaitFor(Function() Events.Count = 2))
        Sender.Disconnect()
        Assert.False(Sender.isConnected)
        Assert.True(WaitFor(Function() Events.Count = 4))
        Sender.Connect("127.0.0.1")
        ' The reconnect is accepted because Listen loops back to AcceptTcpClient after
        ' LostConnection.
        Assert.True(WaitFor(Function() Events.Count = 6))
        Assert.Equal({"Connected", "OnConnection", "Disconnected", "LostConnection", "Connected", "OnConnection"}, Events)
    End Sub

    <Fact>
    Public Sub StopListeningDropsTheSenderAndRefusesTheNextConnect()
        Dim Receiver As TCPClientActivex = Shown(2036, New Size(200, 150))
        Dim Sender As TCPClientActivex = Shown(2036, New Size(200, 150))
        Dim Connections, Drops As Integer
        AddHandler Receiver.OnConnection, Sub() Connections += 1
        AddHandler Sender.Disconnected, Sub() Drops += 1
        Receiver.StartListening()
        Sender.Connect("127.0.0.1")
        ' The camera must run. The Sender notices the dropped link only when a frame write fails,
        ' which raises Disconnected.
        Sender.StartCamera()
        Assert.True(WaitFor(Function() Connections = 1))
        Receiver.StopListening()
        Assert.False(Receiver.isListening)
        Assert.True(WaitFor(Function() Drops = 1))
        Assert.False(Sender.isConnected)
        ' With the listener stopped, nothing accepts on the port, so Connect throws a
        ' SocketException.
        Assert.ThrowsAny(Of Net.Sockets.SocketException)(Sub() Sender.Connect("127.0.0.1"))
    End Sub

End Class
