Imports System.Runtime.InteropServices

Namespace Compose

    ''' <summary>
    ''' COM interface of USSDComposer. It adds no members; everything comes through IComposer.
    ''' </summary>
    <ComVisible(True)> _
    <Guid("9E995D2B-FD9C-4C68-88E4-2C27D218C54C")> _
    Public Interface IUSSDComposer

    End Interface

End Namespace
