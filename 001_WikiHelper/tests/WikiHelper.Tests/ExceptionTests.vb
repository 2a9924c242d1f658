''' <summary>
''' Checks the library's exceptions in two cases: made without a cause, each is its own base
''' exception; made with one, each keeps that cause as both inner and base exception, along with the
''' given message.
''' </summary>
Public Class ExceptionTests
    <Fact>
    Public Sub AnExceptionKeepsItsCauseAndIsItsOwnBaseWithoutOne()
        Dim cause As New InvalidOperationException("cause")
        For Each ex As Exception In {New SiteUnitalizedException(), New ApiException("message")}
            Assert.Same(ex, ex.GetBaseException())
        Next
        For Each ex As Exception In {New LoginFailException("message", cause), New SiteUnitalizedException("message", cause), New ApiException("message", cause)}
            Assert.Same(cause, ex.InnerException)
            Assert.Same(cause, ex.GetBaseException())
            Assert.Equal("message", ex.Message)
        Next
    End Sub
End Class
