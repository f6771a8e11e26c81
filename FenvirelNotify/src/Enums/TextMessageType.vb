Namespace Enums

    ''' <summary>
    ''' Enumerated type for different available types 
    ''' of text messages.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.Guid("BE64CAF3-B4B5-4C04-9CC7-211552E1FE35")> _
    Public Enum TextMessageType
        ''' <summary>
        ''' Members take implicit values 0 to 4, so inserting or reordering them changes the numbers
        ''' COM callers see.
        ''' </summary>
        TEXT            '     Plain normal text
        UNICODE         '     Unicode (UCS-2) text
        FLASH_TEXT      '     Flash plain normal text
        FLASH_UNICODE   '     Flash unicode (UCS-2) text
        WAP_PUSH        '     WAP push
    End Enum

End Namespace
