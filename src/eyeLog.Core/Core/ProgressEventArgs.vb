Option Strict On
Option Explicit On 

Namespace Core
''' <summary>
''' Event payload with a progress number, a message, or both. The single-argument constructors leave
''' the other value at 0 or Nothing.
''' </summary>
Public Class ProgressEventArgs
    Inherits EventArgs

    Private mValue As Integer
    Private mMessage As String

    Public Sub New(ByVal value As Integer)
        mValue = value
    End Sub

    Public Sub New(ByVal message As String)
        mMessage = message
    End Sub

    Public Sub New(ByVal value As Integer, ByVal message As String)
        mValue = value
        mMessage = message
    End Sub

    Public ReadOnly Property Value() As Integer
        Get
            Return mValue
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return mMessage
        End Get
    End Property

End Class
End Namespace
