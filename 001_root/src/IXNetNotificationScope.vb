''' <summary>
''' What XNetNotificationContext.BeginAction hands out; disposing it ends the action.
''' </summary>
Public Interface IXNetNotificationScope
    Inherits IDisposable, IAsyncDisposable
End Interface
