' Reports a failed login as an ApiException whose Message comes from its own field, which binary
' serialization keeps under a key of its own. The parameterless constructor supplies a default
' text. Only the two-argument constructor also hands the message and inner exception to the base
' class.
Imports System.Runtime.Serialization

<Serializable>
Public Class LoginFailException
    Inherits ApiException
    ''' <summary>
    ''' Backs the overridden Message, so each constructor must set it.
    ''' </summary>
    Private msg As String
    Private innerExc As Exception
    Public Sub New()
        MyClass.New("登录失败。")
    End Sub
    Public Sub New(message As String)
        msg = message
    End Sub
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
        If innerException Is Nothing Then
            Throw New ArgumentNullException(NameOf(innerException))
        End If
        msg = message
        innerExc = innerException
    End Sub
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        msg = info.GetString("LoginFailException.Message")
        ' Takes the inner exception that the base constructor restored, so GetBaseException still
        ' works after deserializing.
        innerExc = InnerException
    End Sub
    Public Overrides ReadOnly Property Message As String
        Get
            Return Me.msg
        End Get
    End Property
    ''' <summary>
    ''' Returns the root of the exception given to the two-argument constructor, or this exception
    ''' for the other constructors.
    ''' </summary>
    Public Overrides Function GetBaseException() As Exception
        Return If(innerExc?.GetBaseException(), Me)
    End Function
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
        ' This key must match the one read by the serialization constructor.
        info.AddValue("LoginFailException.Message", msg)
    End Sub
End Class
