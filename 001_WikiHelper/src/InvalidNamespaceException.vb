''' <summary>
''' Thrown by <see cref="WikiSite"/> for a namespace id that the site did not report.
''' </summary>
<Serializable()> Public Class InvalidNamespaceException
    Inherits Exception
    Public Sub New()
        ' The default message says the current site has no namespace with this id.
        MyBase.New("当前网站没有此命名空间。")
    End Sub
End Class
