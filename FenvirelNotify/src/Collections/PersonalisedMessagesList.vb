' Holds personalised message strings in insertion order behind the `IDataList` interface. Its
' count, `clear` and enumeration are visible to COM, while adding is not.
Imports System.Runtime.InteropServices

Namespace Collections
<ComVisible(True)> _
<Guid("E9BEDF51-8CA7-4EF2-8AA1-2C6969921704")> _
<ProgId("Notify.PersonalisedMessagesList")> _
Public Class PersonalisedMessagesList
    Implements IDataList

    Private _messages As List(Of String)

    Sub New()
        _messages = New List(Of String)
    End Sub

    ''' <summary>
    ''' Marked not COM-visible, so only .NET callers can add entries.
    ''' </summary>
    <ComVisible(False)> _
    Public Sub addItem(ByVal item As Object) Implements IDataList.addItem
        ' Null values and non-string objects are refused.
        If ((item Is Nothing) OrElse (Not TypeOf item Is String)) Then
            Throw New Exception("Invalid object for adding personalised message item.")
        End If

        _messages.Add(CStr(item))
    End Sub

    <ComVisible(True)> _
    Public Function getCount() As Integer Implements IDataList.getCount
        Return _messages.Count
    End Function

    <ComVisible(True)> _
    Public Sub clear()
        ' Empties the list in place so the same instance can be refilled.
        _messages.Clear()
    End Sub

    <ComVisible(True)> _
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _messages.GetEnumerator
    End Function
End Class
End Namespace
