' Replacement of the server's settings service: the service dialogs' settings, and the filter list table.
Imports System.Collections.Specialized

Namespace CylaTia.Administration
    Partial Public Class Settings
        Public Class Setting
            Public id As String = ""
            Public control As String = ""
            Public ErrorString As String = ""
        End Class


        Public Sub Load()
            Throw New NotImplementedException("H: settings")
        End Sub

        Public Function Fetch(ByVal sMachine As String, ByVal sControls As String, ByVal sParams As String, ByVal sTarget As String) As String
            Throw New NotImplementedException("H: settings")
        End Function

        Public Sub SetFromKeyPairList(ByVal oValues As NameValueCollection, ByVal oErrors As List(Of Setting), ByVal oReserved As Object)
            Throw New NotImplementedException("H: settings")
        End Sub

        Public Sub Close()
        End Sub
    End Class
End Namespace
