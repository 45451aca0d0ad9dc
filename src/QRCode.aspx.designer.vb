Partial Public Class QRCode

End Class
