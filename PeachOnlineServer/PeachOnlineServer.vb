Public Class PeachOnlineServer
End Class
