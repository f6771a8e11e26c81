Namespace Store

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class PersonalisedValues
        Implements IEnumerable

        Private _valuesList As List(Of String)
        Private Sub New()
            _valuesList = New List(Of String)
        End Sub

        ''' <summary>
        ''' Copies the strings in their given order and rejects a null or empty array or any null or
        ''' empty element, so a constructed instance always holds at least one non-empty value.
        ''' </summary>
        Public Sub New(ByVal values() As String)
            If values Is Nothing OrElse values.Length = 0 Then
                Throw New Exception("Invalid items for personalised values.")
            End If
            _valuesList = New List(Of String)
            For Each value As String In values
                If String.IsNullOrEmpty(value) Then
                    Throw New Exception("Missing item for personalised message values.")
                End If
                _valuesList.Add(value)
            Next
        End Sub

        Public Function getSize() As Integer
            Return _valuesList.Count
        End Function

        ''' <summary>
        ''' List.ToArray returns a new array, so changing the result leaves the stored values
        ''' untouched.
        ''' </summary>
        Public Function export() As String()
            Return _valuesList.ToArray()
        End Function

        ''' <summary>
        ''' Enumerates in insertion order; no shown member modifies the list after construction.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _valuesList.GetEnumerator()
        End Function

    End Class

End Namespace
