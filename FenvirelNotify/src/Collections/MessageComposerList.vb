' COM-visible container for message composers, filled one item at a time through `addItem` and
' read back by index or by enumeration in insertion order. Items are checked to be non-null
' `Composer` instances before they are stored.
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Compose
Imports Fenvirel.Notify.Enums

Namespace Collections
<ComVisible(True)> _
<ProgId("Notify.MessageContainerList")> _
<Guid("D8938DE4-5952-458C-A19C-0344F2D4C0EC")> _
Public Class MessageComposerList
    Implements IDataList

    ''' <summary>
    ''' Created empty by the constructor and only appended to; no member removes items.
    ''' </summary>
    Private _containerList As List(Of MessageComposer)

    Sub New()
        _containerList = New List(Of MessageComposer)
    End Sub

    <ComVisible(True)> _
    Public Sub addItem(ByVal item As Object) Implements IDataList.addItem
        ' Null items, and objects that are not a `Composer`, are rejected.
        If ((item Is Nothing) OrElse (Not TypeOf item Is Composer)) Then
            Throw New Exception("Invalid object item for adding to message container list.")
        End If

        _containerList.Add(item)
    End Sub

    <ComVisible(True)> _
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _containerList.GetEnumerator
    End Function

    <ComVisible(True)> _
    Public Function getCount() As Integer Implements IDataList.getCount
        Return _containerList.Count
    End Function

    <ComVisible(True)> _
    Public Function getItem(ByVal index As Integer) As MessageComposer
        ' `OrElse` short-circuits; an index outside 0 to count minus 1 throws.
        If ((index < 0) OrElse (index > _containerList.Count - 1)) Then
            Throw New Exception("Index out of range for getting list item.")
        End If

        Return _containerList.Item(index)
    End Function
End Class
End Namespace
