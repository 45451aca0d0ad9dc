Partial Public Class StoreServiceSettings

End Class
