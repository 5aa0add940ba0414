Option Strict On
Option Explicit On


Partial Public Class PeachAPI
End Class
