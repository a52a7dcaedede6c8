''' <summary>
''' Defines eight exception types that add no members of their own. Five of them give a fixed
''' default message from their parameterless constructor, while ResponseException,
''' UserCanceledException and DecryptionException leave the parameterless message to the base
''' Exception class. Every type also accepts a caller's message and passes it unchanged to the base
''' constructor, and none of them takes an inner exception.
''' </summary>
Public Class MissingRequiredValueException
    Inherits Exception
    Public Sub New()
        MyBase.New("Missing Required Value")
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
Public Class RecordNotFoundException
    Inherits Exception
    Public Sub New()
        MyBase.New("Record Not Found")
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
Public Class InvalidValueException
    Inherits Exception
    Public Sub New()
        MyBase.New("Invalid Value")
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
Public Class RequestNotAllowedException
    Inherits Exception
    Public Sub New()
        MyBase.New("Request Not Allowed")
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
Public Class RequestThrottledException
    Inherits Exception
    Public Sub New()
        MyBase.New("Request Throttled")
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
Public Class ResponseException
    Inherits Exception
    Public Sub New()
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
Public Class UserCanceledException
    Inherits Exception
    Public Sub New()
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class DecryptionException
    Inherits Exception
    Public Sub New()
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
