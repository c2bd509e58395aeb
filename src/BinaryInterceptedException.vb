''' <summary>
''' Thrown by BinaryIntercepter when its matcher accepts a response's content type.
''' </summary>
Public Class BinaryInterceptedException
    Inherits Exception
End Class
