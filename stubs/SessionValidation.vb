' Replacement of the maker's argument shapes for SecurePage.ParseRequestArgument.
Namespace CylaTia.SessionValidation
    Public Enum ArgumentShape
        StandardString = 0
        EmailAddress = 1
    End Enum
End Namespace
