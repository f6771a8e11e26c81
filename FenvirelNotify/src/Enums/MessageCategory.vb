' Identifies which kind of message a composer builds; values start at 1, so 0 names no category.
Namespace Enums

    ''' <summary>
    ''' Enumerates the message categories.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    <System.Runtime.InteropServices.Guid("6D3745CE-ACEA-479A-A6B9-85051BF9FF74")> _
    Public Enum MessageCategory

        MC_SMS = 1
        MC_VOICE = 2
        MC_USSD = 3

    End Enum

End Namespace
