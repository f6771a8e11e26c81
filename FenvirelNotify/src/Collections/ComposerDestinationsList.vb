' Read-only, COM-visible view over a list of `ComposerDestination` objects that is supplied by the
' caller. The list is stored by reference, so changes the owner makes to it show up through
' `getItem`, `getCount` and enumeration.
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Store

Namespace Collections
<ComVisible(True)> _
<ProgId("Notify.ComposerDestinationsList")> _
<Guid("577ECB66-D54E-4EC9-9720-0A357CBB6447")> _
Public Class ComposerDestinationsList
    Implements IEnumerable

    Private _destsList As List(Of ComposerDestination)

    ''' <summary>
    ''' The private parameterless constructor leaves the list null, so instances can only come from
    ''' the public constructor.
    ''' </summary>
    Private Sub New()
        _destsList = Nothing
    End Sub

    Public Sub New(ByVal destsList As List(Of ComposerDestination))
        If (destsList Is Nothing) Then
            Throw New Exception("Invalid object reference for composer destinations list.")
        End If

        ' The supplied list is kept, not copied.
        _destsList = destsList
    End Sub

    <ComVisible(True)> _
    Public Function getItem(ByVal idx As Integer) As ComposerDestination
        ' Valid indexes run from 0 to count minus 1; anything else throws a plain `Exception`
        ' rather than an index exception.
        If ((idx < 0) Or (idx > _destsList.Count - 1)) Then
            Throw New Exception("Index out of range for getting list item.")
        End If

        Return _destsList(idx)
    End Function

    <ComVisible(True)> _
    Public Function getCount() As Integer
        Return _destsList.Count
    End Function

    <ComVisible(True)> _
    Public Function isEmpty() As Boolean
        Return (_destsList.Count = 0)
    End Function

    <ComVisible(True)> _
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _destsList.GetEnumerator
    End Function
End Class
End Namespace
