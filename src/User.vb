''' <summary>
''' A new mailbox's details, as the new-mailbox wizard posts them.
''' </summary>
Public Class UserObject
    Public sUsername, sPostoffice, sPassword, sRights, sRedirectAddress, sDisplayName As String
    Public iUserEnabled As Integer
    Public bRedirectStatus, bHasQuota, bUnlimitedQuota, bAddToPublicDirectory As Boolean
    Public iQuotaSize As Integer
    Public oAddressMaps As List(Of String)

    Public Sub New(ByVal sUsername As String, ByVal sPostoffice As String, ByVal sPassword As String, ByVal sRights As String, ByVal iUserEnabled As Integer, ByVal bRedirectStatus As Boolean, ByVal sRedirectAddress As String, ByVal bHasQuota As Boolean, ByVal iQuotaSize As Integer, ByVal bUnlimitedQuota As Boolean, ByVal oAddressMaps As List(Of String), ByVal sDisplayName As String, ByVal bAddToPublicDirectory As Boolean)
        Me.sUsername = sUsername
        Me.sPostoffice = sPostoffice
        Me.sPassword = sPassword
        Me.sRights = sRights
        Me.iUserEnabled = iUserEnabled
        Me.bRedirectStatus = bRedirectStatus
        Me.sRedirectAddress = sRedirectAddress
        Me.bHasQuota = bHasQuota
        Me.iQuotaSize = iQuotaSize
        Me.bUnlimitedQuota = bUnlimitedQuota
        Me.oAddressMaps = oAddressMaps
        Me.sDisplayName = sDisplayName
        Me.bAddToPublicDirectory = bAddToPublicDirectory
    End Sub
End Class

''' <summary>
''' Creates and removes mailboxes.
''' </summary>
Public Class User
    ''' <summary>
    ''' 0 when the mailbox is made; otherwise an error code, with sError filled where a text is known.
    ''' </summary>
    Public Shared Function Create(ByVal oUser As UserObject, ByRef sError As String, ByVal sLanguage As String) As Long
        Throw New NotImplementedException("C: create mailbox")
    End Function

    ''' <summary>
    ''' 1 when the mailbox is removed.
    ''' </summary>
    Public Shared Function Remove(ByVal sUsername As String, ByVal sPostoffice As String) As Long
        Throw New NotImplementedException("C: remove mailbox")
    End Function
End Class
