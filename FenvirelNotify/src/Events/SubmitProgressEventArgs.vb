' Carries a submit progress value to event handlers; the constructor stores the integer as given,
' with no range check, and getPercentage returns it.
Imports System.Runtime.InteropServices

Namespace Events

    <ComVisible(True)> _
    <Guid("9381F056-243C-462e-8968-A0EB24D6589A")> _
    <ProgId("Notify.SubmitProgressEventArgs")> _
    Public NotInheritable Class SubmitProgressEventArgs
        Inherits EventArgs


        Private _percentage As Integer


        Public Sub New(perc As Integer)
            Me._percentage = perc
        End Sub

        Public Function getPercentage() As Integer
            Return _percentage
        End Function
    End Class
End Namespace
