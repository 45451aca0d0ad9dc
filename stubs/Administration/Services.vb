' Stand-in for the mail services, the system monitor and message tracking over the SMTP activity logs.
Namespace CylaTia.Administration
    Public Class Service
        Public ShortName As String = ""

        Public Function StartService() As Integer
            Throw New NotImplementedException("I: services")
        End Function

        Public Function StopService() As Integer
            Throw New NotImplementedException("I: services")
        End Function
    End Class

    Public Module modTrackMessage
        Public Function LocateOrigin(ByVal sService As String, ByVal dtDate As Date, ByVal sSender As String, ByVal sRecipient As String, ByVal bBacktrace As Boolean) As List(Of CylaTia.TrackMessageResult)
            Throw New NotImplementedException("I: message tracking")
        End Function

        Public Function GetTransaction(ByVal dtDate As Date, ByVal sMessageId As String) As String
            Throw New NotImplementedException("I: message tracking")
        End Function

        Public Function GetMessageTrace(ByVal dtDate As Date, ByVal sMessageId As String, ByVal bBacktrace As Boolean, ByVal sBuffer As System.Text.StringBuilder, ByRef bErrors As Boolean) As Long
            Throw New NotImplementedException("I: message tracking")
        End Function
    End Module
End Namespace

Namespace CylaTia
    Public Class TrackMessageResult
        Public LogTime As String = ""
        Public MessageID As String = ""
        Public Data As String = ""
    End Class

    Public Class SystemMonitor
        Public Enum CounterOutputFormat
            HTML = 0
            JSON = 1
        End Enum

        Public Function SerializeCounters(ByVal sFilter As String, ByVal eFormat As CounterOutputFormat) As String
            Throw New NotImplementedException("I: system monitor")
        End Function
    End Class
End Namespace
