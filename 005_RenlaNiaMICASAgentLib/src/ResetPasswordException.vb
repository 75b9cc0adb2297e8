''' <summary>
''' Exception type with no members beyond those inherited from Exception.
''' </summary>
Public Class ResetPasswordException
    Inherits Exception

End Class
