Option Strict On
Option Explicit On 

Namespace Core
''' <summary>
''' Arguments used for notifications raised from Utilities
''' </summary>
''' <remarks>Used also for raising generic errors by some modules</remarks>
Public Class NotifyEventArgs
    Inherits EventArgs

    Private mMessage As String

    Public Sub New(ByVal message As String)
        mMessage = message
    End Sub

    Public ReadOnly Property Message() As String
        Get
            Return mMessage
        End Get
    End Property

End Class
End Namespace
