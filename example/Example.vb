' Two controls side by side: the left one listens on its Port, the right one connects to the
' address given as the first argument and sends its camera's frames.
Module Example

    Sub Main(ByVal Args As String())
        Dim Listening As New TCPClientActivex With {.Dock = DockStyle.Left}
        Dim Sending As New TCPClientActivex With {.Dock = DockStyle.Right}
        Dim Window As New Form With {.Text = "TCPCamActivex", .ClientSize = New Size(720, 272)}
        Window.Controls.AddRange({Listening, Sending})
        AddHandler Window.Shown, Sub()
                                     Listening.StartListening()
                                     Sending.Connect(Args(0))
                                     Sending.StartCamera()
                                 End Sub
        Application.Run(Window)
    End Sub

End Module
