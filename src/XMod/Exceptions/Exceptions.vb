' Defines three exception types for the module. SearchParameterOverflow stores its own copy of the
' message and returns it through an overridden Message. XMLNodeReadException and ImportException
' pass the message, and an optional inner exception, straight to the Exception base.
Namespace XMod.Exceptions

    Public Class SearchParameterOverflow
        Inherits ApplicationException
        Dim _Message As String
        Public Overloads Overrides ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property
        ''' <summary>
        ''' The base constructor is never given msg, so only the overridden Message property returns
        ''' it.
        ''' </summary>
        Public Sub New(ByVal msg As String)
            _Message = msg
        End Sub
    End Class

    Public Class XMLNodeReadException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    Public Class ImportException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

End Namespace
