''' <summary>
''' Exception for a site that is used before initialization. It keeps its own message and inner
''' exception in private fields, which the Message and GetBaseException overrides read, and it
''' carries the message through serialization under its own key.
''' </summary>
<Serializable()> Public Class SiteUnitalizedException
    Inherits Exception
    Public Sub New()
        Me.New("当前网站尚未被初始化。")
    End Sub

    ''' <summary>
    ''' Stores only the private message; the base class gets neither message nor inner exception, so
    ''' GetBaseException returns this instance.
    ''' </summary>
    Public Sub New(message As String)
        msg = message
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
        ' Unlike the base class, this constructor rejects a Nothing inner exception.
        If innerException Is Nothing Then
            Throw New ArgumentNullException(NameOf(innerException))
        End If
        msg = message
        innerExc = innerException
    End Sub

    Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        msg = info.GetString("SiteUnitalizedException.Message")
        innerExc = InnerException
    End Sub

    Private msg As String
    Private innerExc As Exception
    Public Overrides ReadOnly Property Message As String
        Get
            Return msg
        End Get
    End Property

    ''' <summary>
    ''' Returns the root of the stored inner exception, or this instance when there is none.
    ''' </summary>
    Public Overrides Function GetBaseException() As Exception
        Return If(innerExc?.GetBaseException(), Me)
    End Function

    Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("SiteUnitalizedException.Message", msg)
    End Sub
End Class
