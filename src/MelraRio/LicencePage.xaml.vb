''' <summary>
''' Declares a page class that has no members or behaviour of its own in this code.
''' </summary>
Public Class LicencePage

End Class
