''' <summary>Outcome of a manual activation, deactivation or verification.</summary>
Public Class OperationResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property ErrorCode As String
    ''' <summary>True when the server could not be reached at all.</summary>
    Public Property IsNetworkError As Boolean

    ''' <summary>
    ''' A success leaves ErrorCode as Nothing and IsNetworkError as False.
    ''' </summary>
    Public Shared Function Ok(message As String) As OperationResult
        Return New OperationResult With {.Success = True, .Message = message}
    End Function

    ''' <summary>
    ''' The code and the network flag are optional. Callers set network only when the server
    ''' could not be reached.
    ''' </summary>
    Public Shared Function Fail(message As String, Optional code As String = Nothing, Optional network As Boolean = False) As OperationResult
        Return New OperationResult With {
            .Success = False,
            .Message = message,
            .ErrorCode = code,
            .IsNetworkError = network
        }
    End Function
End Class
