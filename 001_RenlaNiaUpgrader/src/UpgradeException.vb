''' <summary>
''' Thrown by Main after a failing step has already logged its result.
''' </summary>
Public Class UpgradeException
    Inherits Exception

End Class
