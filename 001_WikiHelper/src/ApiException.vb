' Carries an error message, an error code and a path, and exposes them through the overridden
' Message and StackTrace and the added ErrorCode. The parameterless and message-only constructors
' delegate to the three-argument one. The inner-exception constructor sets an empty code and path
' instead. GetObjectData and the serialization constructor store and restore the three values
' under matching keys.
Imports System.Runtime.Serialization

<Serializable>
Public Class ApiException
Inherits Exception
    Private msg As String
    Private code As String
    Private errpath As String
    Private innerexc As Exception

    Public Sub New(ByVal message As String, ByVal errorCode As String, ByVal path As String)
        msg = message
        code = errorCode
        errpath = path
    End Sub

    Public Sub New()
        Me.New("An unknowned error occured.", "unknownerror", "")
    End Sub

    Public Sub New(ByVal message As String)
        Me.New(message, "", "")
    End Sub


    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        ' The base constructor has already run when this check fires, so a null inner exception
        ' still ends in ArgumentNullException rather than an ApiException without a cause.
        If (innerException Is Nothing) Then
            Throw New ArgumentNullException("innerException")
        End If
        msg = message
        innerexc = innerException
        code=""
        errpath = ""
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        msg = info.GetString("ApiException.Message")
        code = info.GetString("ApiException.ErrorCode")
        errpath = info.GetString("ApiException.Path")
        ' The inner exception has no key of its own; it comes back through the base class's
        ' deserialized InnerException, which keeps GetBaseException working after a round trip.
        innerexc = InnerException
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("ApiException.Message", msg)
        info.AddValue("ApiException.ErrorCode", code)
        info.AddValue("ApiException.Path", errpath)
    End Sub

    ''' <summary>
    ''' Returns the root of the inner exception given to the two-argument constructor, and this
    ''' exception for the other constructors.
    ''' </summary>
    Public Overrides Function GetBaseException() As Exception
        Return If(innerexc?.GetBaseException(), Me)
    End Function

    Public Overrides ReadOnly Property Message As String
        Get
            Return msg
        End Get
    End Property

    Public Overrides ReadOnly Property StackTrace As String
        Get
            ' StackTrace reports the path given at construction, which is empty for the
            ' message-only and inner-exception constructors, rather than any runtime stack.
            Return errpath
        End Get
    End Property

    Public ReadOnly Property ErrorCode As String
        Get
            Return code
        End Get
    End Property
End Class
