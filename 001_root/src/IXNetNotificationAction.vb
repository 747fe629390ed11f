''' <summary>
''' The action a request belongs to. The XNet clients report each outcome to it, and its workflow
''' id travels with requests of the magmath-6 app.
''' </summary>
Public Interface IXNetNotificationAction
    ReadOnly Property WorkflowId As Guid
    Sub ObserveResult(success As Boolean, message As String)
    Sub RecordFailure(message As String)
End Interface
