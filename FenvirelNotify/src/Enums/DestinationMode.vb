Namespace Enums

    ''' <summary>
    ''' Enumerates the write modes of a message destination.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    <System.Runtime.InteropServices.Guid("9AD38125-D492-433F-A9E9-1636EA690C8B")> _
    Public Enum DestinationMode

        ''' <summary>
        ''' DM_NONE is 0, so an unset DestinationMode field reads as DM_NONE.
        ''' </summary>
        DM_NONE = 0
        DM_ADD = 1
        DM_UPDATE = 2
        DM_DELETE = 3

    End Enum

End Namespace
