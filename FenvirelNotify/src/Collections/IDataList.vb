Namespace Collections

    ''' <summary>
    ''' Represents a template for a message layout's destination and 
    ''' values lists.
    ''' </summary>
    ''' <remarks>Implementing classes are expected to inherit from the
    ''' 'System.Collections.Generic.List(Of T)' class for list collection functionality.
    ''' </remarks>
    Public Interface IDataList
        Inherits IEnumerable

        ''' <summary>
        ''' Gets the number of elements contained in the instance.
        ''' </summary>
        ''' <returns>Integer.</returns>
        Function getCount() As Integer

        ''' <summary>
        ''' Adds an object to the end of the list collection.
        ''' </summary>
        ''' <param name="item">The object to be added to the end of the list collection.</param>
        Sub addItem(ByVal item As Object)

    End Interface

End Namespace
