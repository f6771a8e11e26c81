' COM-visible, append-only list of `MessageReport` objects exposed through `IDataList`, an
' indexer-style `getItem` and enumeration. Additions are type-checked, and reads follow insertion
' order.
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Store

Namespace Collections
<ComVisible(True)> _
<ProgId("Notify.MessageReportList")> _
<Guid("841BC69E-C43D-47FF-AAB3-50984F4CC721")> _
Public Class MessageReportList
    Implements IDataList

    Private _reportsList As List(Of MessageReport)

    Sub New()
        _reportsList = New List(Of MessageReport)
    End Sub

    <ComVisible(True)> _
    Public Sub addItem(ByVal item As Object) Implements IDataList.addItem
        ' Null items, and objects that are not a `MessageReport`, are rejected.
        If ((item Is Nothing) OrElse (Not TypeOf item Is MessageReport)) Then
            Throw New Exception("Invalid object for adding to message reports list.")
        End If

        _reportsList.Add(item)
    End Sub

    <ComVisible(True)> _
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _reportsList.GetEnumerator
    End Function

    <ComVisible(True)> _
    Public Function getCount() As Integer Implements IDataList.getCount
        Return _reportsList.Count
    End Function

    <ComVisible(True)> _
    Public Function getItem(ByVal index As Integer) As MessageReport
        ' Index must lie between 0 and count minus 1; outside that range it throws.
        If ((index < 0) Or (index > _reportsList.Count - 1)) Then
            Throw New Exception("Index is out of range for getting message report.")
        End If

        Return _reportsList.Item(index)
    End Function
End Class
End Namespace
