' Thin replacement of Gma.QrCodeNet.Encoding (package QrCode.Net, not served): hands on to QRCoder.
Imports QRCoder

Namespace Gma.QrCodeNet.Encoding
    Public Enum ErrorCorrectionLevel
        L = 0
        M = 1
        Q = 2
        H = 3
    End Enum

    Public Class BitMatrix
        Public ReadOnly InternalArray As Boolean(,)

        Friend Sub New(ByVal abModules As Boolean(,))
            InternalArray = abModules
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return InternalArray.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return InternalArray.GetLength(1)
            End Get
        End Property
    End Class

    Public Class QrCode
        Public ReadOnly Matrix As BitMatrix

        Friend Sub New(ByVal oMatrix As BitMatrix)
            Matrix = oMatrix
        End Sub
    End Class

    Public Class QrEncoder
        Private ReadOnly eLevel As ErrorCorrectionLevel

        Public Sub New(ByVal eLevel As ErrorCorrectionLevel)
            Me.eLevel = eLevel
        End Sub

        ''' <summary>The code's modules without a quiet zone, indexed (x, y).</summary>
        Public Function Encode(ByVal sContent As String) As QrCode
            Using oGenerator As New QRCodeGenerator()
                Dim oData As QRCodeData = oGenerator.CreateQrCode(sContent, CType(eLevel, QRCodeGenerator.ECCLevel))
                Dim iQuiet As Integer = 4
                Dim iSize As Integer = oData.ModuleMatrix.Count - 2 * iQuiet
                Dim abModules(iSize - 1, iSize - 1) As Boolean
                For y As Integer = 0 To iSize - 1
                    For x As Integer = 0 To iSize - 1
                        abModules(x, y) = oData.ModuleMatrix(y + iQuiet)(x + iQuiet)
                    Next
                Next
                Return New QrCode(New BitMatrix(abModules))
            End Using
        End Function
    End Class
End Namespace
