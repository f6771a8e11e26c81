' Holds an ordered list of PersonalisedValues behind a COM-visible class, so COM clients can add,
' count, enumerate and clear items while code in the same assembly reads them by index. Items
' enter through addItem, and export turns each one into a string array in list order.
Imports System.Collections
Imports System.Runtime.InteropServices
Imports Fenvirel.Notify.Store

Namespace Collections
    ''' <summary>
    ''' COM clients create and identify this class by the fixed Guid and ProgId, so changing them
    ''' breaks existing registrations.
    ''' </summary>
    <ComVisible(True), Guid("9E708558-8E76-4AC9-A019-C875138C0242"), ProgId("Notify.PersonalisedValuesList")> _
    Public Class PersonalisedValuesList : Implements IDataList
        Private _valuesContainer As List(Of PersonalisedValues) = Nothing

        Public Sub New()
            _valuesContainer = New List(Of PersonalisedValues)
        End Sub

        ''' <summary>
        ''' Copies the item references into a new list, so later adds or clears here leave the
        ''' caller's list unchanged, though the items themselves are shared.
        ''' </summary>
        Private Sub New(ByVal list As List(Of PersonalisedValues))
            _valuesContainer = New List(Of PersonalisedValues)

            For Each item As PersonalisedValues In list
                _valuesContainer.Add(item)
            Next
        End Sub

        <ComVisible(True)> _
        Public Sub addItem(ByVal item As Object) Implements IDataList.addItem
            If item Is Nothing OrElse Not TypeOf item Is PersonalisedValues Then
                Throw New Exception("Invalid object for adding to personalised values list.")
            End If
            _valuesContainer.Add(DirectCast(item, PersonalisedValues))
        End Sub

        <ComVisible(False)> _
        Friend Function getItem(ByVal index As Integer) As PersonalisedValues
            ' Valid indices run from 0 to Count - 1, so with three items index 3 throws, and on an
            ' empty list every index throws.
            If index < 0 OrElse index > _valuesContainer.Count - 1 Then
                Throw New Exception("Index out of range for getting personalised values.")
            End If
            Return _valuesContainer(index)
        End Function

        Private Function export() As List(Of String())
            Dim list As New List(Of String())

            For Each item As PersonalisedValues In _valuesContainer
                list.Add(item.export())
            Next
            Return list
        End Function

        <ComVisible(True)> _
        Public Function getCount() As Integer Implements IDataList.getCount
            If _valuesContainer Is Nothing Then
                Throw New Exception("Object has not been initialised for getting items count.")
            End If
            Return _valuesContainer.Count
        End Function

        <ComVisible(True)> _
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Enumerates the live list, so adding or clearing during a For Each makes the
            ' enumerator throw on its next step.
            Return _valuesContainer.GetEnumerator()
        End Function

        <ComVisible(True)> _
        Public Sub clear()
            If _valuesContainer Is Nothing Then Exit Sub
            _valuesContainer.Clear()
        End Sub
    End Class
End Namespace
