Option Strict On
Option Explicit On


Partial Public Class FilterSettings
End Class
