' Callback signature for submit progress, whose handlers receive the sender and progress
' arguments.
Namespace Events

    Public Delegate Sub SubmitProgressEventHandler(ByVal sender As Object, ByVal ea As SubmitProgressEventArgs)

End Namespace
