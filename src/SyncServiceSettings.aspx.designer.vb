Partial Public Class SyncServiceSettings

End Class
