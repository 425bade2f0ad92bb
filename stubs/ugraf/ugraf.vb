' The stand-in for a running NX session (the process ugraf), which can't be had here. It creates the
' NX stand-in's Session, UFSession and UI and publishes them over .NET Remoting's HTTP channel under
' the names Session, UFSession and UI, on its process id mod 65535 or, where that port is taken, the
' next free one of the ten after it, as frm_debug looks for them. It runs until its window is closed.

Module ugraf
    Sub Main()
        Dim id As Integer = Process.GetCurrentProcess().Id
        Dim channel As HttpChannel = Nothing
        Dim port As Integer
        For port = id Mod 65535 To id Mod 65535 + 10
            Try
                channel = New HttpChannel(port)
                Exit For
            Catch ex As Net.Sockets.SocketException
            End Try
        Next
        ChannelServices.RegisterChannel(channel, False)
        ' The objects given out live as long as the session, not for the default lease of minutes
        ' (Mono takes a lease time of zero as expired, not as endless).
        Lifetime.LifetimeServices.LeaseTime = TimeSpan.FromDays(3650)
        RemotingServices.Marshal(NXOpen.Session.GetSession(), "Session")
        RemotingServices.Marshal(NXOpen.UF.UFSession.GetUFSession(), "UFSession")
        RemotingServices.Marshal(NXOpen.UI.GetUI(), "UI")
        Console.WriteLine("NX session " & id & " listening on port " & port)
        Application.Run(New Form With {.Text = "NX session " & id})
    End Sub
End Module
