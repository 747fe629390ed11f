' Keeps an ambient "current action" per asynchronous flow in an AsyncLocal. A value set here flows
' into awaited continuations and started tasks, but a change made inside a child async call does
' not flow back to its caller. BeginAction builds scopes through a pluggable factory. MarkFailed
' records an exception's message on the current action.
Imports System.Threading
Imports System.Threading.Tasks

Public NotInheritable Class XNetNotificationContext
    Private Shared ReadOnly CurrentSlot As New AsyncLocal(Of IXNetNotificationAction)

    Public Shared Property ScopeFactory As Func(Of IXNetNotificationScope)

    Public Shared Function BeginAction() As IXNetNotificationScope
        ' A missing factory, or one that returns Nothing, yields the no-op scope, so callers can
        ' always dispose the result.
        Return If(ScopeFactory?.Invoke(), EmptyScope.Instance)
    End Function

    Public Shared Sub MarkFailed(failure As Exception)
        ' This does nothing when no action is current in this flow.
        Current?.RecordFailure(failure.Message)
    End Sub

    Public Shared Property Current As IXNetNotificationAction
        Get
            Return CurrentSlot.Value
        End Get
        Set(value As IXNetNotificationAction)
            CurrentSlot.Value = value
        End Set
    End Property

    Private NotInheritable Class EmptyScope
        Implements IXNetNotificationScope

        Public Shared ReadOnly Instance As New EmptyScope()

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync
            Return ValueTask.CompletedTask
        End Function
    End Class
End Class
