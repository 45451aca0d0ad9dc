Partial Public Class UseMobilePrompt
End Class
