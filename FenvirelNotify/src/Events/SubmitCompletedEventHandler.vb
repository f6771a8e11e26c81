' Callback signature for submit completion, whose handlers receive only the sender.
Namespace Events

    Public Delegate Sub SubmitCompletedEventHandler(ByVal sender As Object)

End Namespace
