''' <summary>
''' Declares an empty class with no members or behaviour.
''' </summary>
Public Class PortalConstants
End Class
