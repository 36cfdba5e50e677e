''' <summary>
''' Contract for a command that sends itself, then consumes response lines until it is completed.
''' </summary>
Public Interface ICommand
    Function Process(ByVal pLine As String) As Boolean
    ReadOnly Property IsCompleted() As Boolean
    Sub Send()
End Interface
