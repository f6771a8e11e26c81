' Defines a COM-visible event argument that carries no data and only signals that a submit has
' finished.
Imports System.Runtime.InteropServices

Namespace Events

    <ComVisible(True)> _
    <Guid("D8D9B4AC-E88A-487d-89E0-30EDCEFC3FD8")> _
    <ProgId("Notify.SubmitCompletedEventArgs")> _
    Public NotInheritable Class SubmitCompletedEventArgs
        Inherits EventArgs

        Public Sub New()
        End Sub
    End Class
End Namespace
