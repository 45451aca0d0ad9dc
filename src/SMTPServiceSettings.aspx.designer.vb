Partial Public Class SMTPServiceSettings

End Class
