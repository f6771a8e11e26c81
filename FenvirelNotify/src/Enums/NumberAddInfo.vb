' Reports the result of adding a destination: NAI_OK is 0 as the first implicit member, and each
' NAI_REJTD_ value gives a rejection reason.
Namespace Enums

    ''' <summary>
    ''' Enumerates the various phone number addition states.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    <System.Runtime.InteropServices.Guid("DA67B834-95E6-4604-9D80-B645B0D4E507")> _
    Public Enum NumberAddInfo

        ' *** ADDED ***
        NAI_OK

        ' *** REJECTION EXPLANATIONS ***
        NAI_REJTD_INVALID
        NAI_REJTD_EXISTS
        NAI_REJTD_ROUTE
        NAI_REJTD_MSGID_LENGTH
        NAI_REJTD_MSGID_EXISTS
        NAI_REJTD_MSGID_INVALID
        ''' <summary>
        ''' The four VALUES codes concern a destination's personalised values.
        ''' </summary>
        NAI_REJTD_VALUES_EMPTY
        NAI_REJTD_VALUES_EXIST
        NAI_REJTD_VALUES_COUNT
        NAI_REJTD_VALUES_MISVAL
        NAI_REJTD_NON_PSND

    End Enum

End Namespace
