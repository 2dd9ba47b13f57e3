Namespace DB
    ''' <summary>
    ''' Thrown by ErrorFunction, carrying only the original exception's message.
    ''' </summary>
    Public Class SQLAssistException
        Inherits System.ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class
End Namespace
