' COM-visible, append-only list of `MessageDestination` objects, used through the `IDataList`
' add/count calls and through indexed or enumerated reads. Each added item is type-checked, so the
' list holds only non-null destinations in insertion order.
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Store

Namespace Collections
<ComVisible(True)> _
<ProgId("Notify.MessageDestinationsList")> _
<Guid("E21214C4-41DE-4F7D-A9AB-2C5B9F30C227")> _
Public Class MessageDestinationsList
    Implements IDataList

    Private _destinations As List(Of MessageDestination)

    Sub New()
        _destinations = New List(Of MessageDestination)
    End Sub

    <ComVisible(True)> _
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _destinations.GetEnumerator
    End Function

    <ComVisible(True)> _
    Public Sub addItem(ByVal item As Object) Implements IDataList.addItem
        ' Only non-null `MessageDestination` objects are accepted; anything else throws before the
        ' list changes.
        If ((item Is Nothing) OrElse (Not TypeOf item Is MessageDestination)) Then
            Throw New Exception("Invalid item for adding to message destinations list.")
        End If

        _destinations.Add(item)
    End Sub

    <ComVisible(True)> _
    Public Function getCount() As Integer Implements IDataList.getCount
        ' Raises an explicit error instead of a null reference fault if the backing list is
        ' absent.
        If (_destinations Is Nothing) Then
            Throw New Exception("Object has not been initialised.")
        End If

        Return _destinations.Count
    End Function

    <ComVisible(True)> _
    Public Function getItem(ByVal idx As Integer) As MessageDestination
        ' Index must lie between 0 and count minus 1.
        If ((idx < 0) OrElse (idx > _destinations.Count - 1)) Then
            Throw New Exception("Index is out of range for message destination item.")
        End If

        Return _destinations(idx)
    End Function
End Class
End Namespace
