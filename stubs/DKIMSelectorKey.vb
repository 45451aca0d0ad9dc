' Replacement of the maker's DKIM selector keys: makes a selector's private key with openssl
' ("openssl genrsa"), written as sKeyFile in the config folder (modConfig.GetMailConfigDirectory).
Namespace CylaTia
    Public Class DKIMSelectorKey
        Private ReadOnly sKeyPath As String

        Public Sub New(ByVal sKeyFile As String)
            sKeyPath = Path.Combine(CylaTia.Administration.modConfig.GetMailConfigDirectory(""), sKeyFile)
        End Sub

        ''' <summary>1 when openssl made an RSA private key of sKeySize bits; 0 otherwise.</summary>
        Public Function GenerateNewPrivateKey(ByVal sKeySize As String) As Integer
            If Not IsNumeric(sKeySize) Then Return 0
            Try
                Dim oStart As New System.Diagnostics.ProcessStartInfo("openssl", "genrsa -out """ & sKeyPath & """ " & CInt(sKeySize))
                oStart.UseShellExecute = False
                oStart.RedirectStandardError = True
                oStart.RedirectStandardOutput = True
                Using oProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(oStart)
                    oProcess.StandardError.ReadToEnd()
                    oProcess.StandardOutput.ReadToEnd()
                    oProcess.WaitForExit()
                    If oProcess.ExitCode = 0 AndAlso File.Exists(sKeyPath) Then Return 1
                End Using
            Catch ex As Exception
            End Try
            Return 0
        End Function
    End Class
End Namespace
