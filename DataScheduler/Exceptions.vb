''' <summary>
''' Six exception types that derive directly from Exception, add no members and pass only the
''' message text to the base constructor, so callers can catch a failure by its type.
''' </summary>
Public Class GeneralPurposeException
    Inherits Exception
    ''' <summary>
    ''' Main throws this after killing the companion processes, and its own Catch hands it straight
    ''' to the error handler.
    ''' </summary>
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
Public Class NotAllUpdatesAppliedException
    Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

Public Class OverCompressingException
    Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

Public Class InvalidPrinterNameException
    Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

Public Class InvalidSystemDateException
    Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

Public Class PTRegistrySettingsMissingException
    Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
