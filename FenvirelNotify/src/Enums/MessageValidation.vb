' Lists the outcomes of validating a message, numbered from 1301 so they stay apart from the other
' enums' codes.
Namespace Enums

    ''' <summary>
    ''' Enumerates the message validation results.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    <System.Runtime.InteropServices.Guid("12B6D3D8-BADD-424A-836D-904CAE29A4E0")> _
    Public Enum MessageValidation

        ''' <summary>
        ''' MV_NONE and MV_OK are the two non-error codes; the MV_ERR_ codes run without gaps from
        ''' 1303 to 1320.
        ''' </summary>
        MV_NONE = 1301
        MV_OK = 1302
        MV_ERR_INTERNAL = 1303
        MV_ERR_DATA = 1304
        MV_ERR_MESSAGE = 1305
        MV_ERR_MESSAGE_TYPE = 1306
        MV_ERR_SENDER = 1307
        MV_ERR_SENDER_NUMERIC = 1308
        MV_ERR_SENDER_PROHIBITED = 1309
        MV_ERR_DESTINATION = 1310
        MV_ERR_SCHEDULE_DATETIME = 1311
        MV_ERR_SCHEDULE_OFFSET = 1312
        MV_ERR_SCHEDULE_DUE = 1313
        MV_ERR_WAP_PUSH_URL = 1314
        MV_ERR_NOTIFY_URL = 1315
        MV_ERR_NOTIFY_ACCEPT = 1316
        MV_ERR_AUDIO = 1317
        MV_ERR_TPL_REF_EXISTS = 1318
        MV_ERR_TPL_REF_INVALID = 1319
        MV_ERR_TPL_SAVE_ERROR = 1320

    End Enum

End Namespace
