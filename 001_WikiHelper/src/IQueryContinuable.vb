''' <summary>
''' Provides ability to continue retrieval of information
''' </summary>
Public Interface IQueryContinuable

    ''' <summary>
    ''' Hash computed from parameters
    ''' </summary>
    ReadOnly Property ParametersHashCode As Double

    ''' <summary>
    ''' If True, there are still more items to retrieve
    ''' </summary>
    ReadOnly Property CanContinue As Boolean

End Interface
