' Stand-in for the My.Application that Visual Basic makes for a class library (MyType Windows).
' Mono's runtime keeps that My.Application per call context, so after each Await a new Log opens
' a second FileLog listener on the same file and throws "IOException: Sharing violation". With
' MyType Empty this module gives the library one shared application object, and so one log.
Namespace My
    <HideModuleName()>
    Friend Module MyApplicationStandIn
        Friend ReadOnly Property Application As New ApplicationServices.ApplicationBase
    End Module
End Namespace
