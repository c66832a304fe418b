''' <summary>
''' The interface <see cref="IDblCommandTarget"/> specifies an interface that can execute commands objects
''' </summary>
Public Interface IDblCommandTarget
    ''' <summary>
    ''' Returns nothing, so the outcome of a command is not reported.
    ''' </summary>
    Sub Execute(ByVal cmd As String, ByVal data As Object)
End Interface
