' Lists numeric status codes, with zero for success and every other member a distinct error code,
' grouped by hundreds into 1100s, 1200s, 1400s, 1500s and 1800s blocks. Within the 1100s, 1200s,
' 1500s and 1800s blocks, the members share a name prefix. The fixed GUID together with ComVisible
' gives COM callers a stable type identity.
Namespace Enums

    <System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.Guid("F73E7D63-5CD4-4FEC-AE12-8E3E871D1BF6")> _
    Public Enum RequestHandshake
        HSHK_OK = 0
        ''' <summary>
        ''' The values are sparse, so casting an unlisted integer succeeds but matches no member.
        ''' </summary>
        HSHK_ERR_RH_HTTP_ACCEPT = 1101
        HSHK_ERR_RH_CONTENT_TYPE = 1102

        HSHK_ERR_UA_MODEL = 1201
        HSHK_ERR_UA_PID = 1202
        HSHK_ERR_UA_AUTH = 1203
        HSHK_ERR_UA_API_NO_ACCESS = 1204
        HSHK_ERR_UA_API_NO_PPASS = 1205

        HSHK_ERR_DATA = 1401
        HSHK_ERR_BAD_REQUEST = 1402
        HSHK_ERR_INTERNAL = 1403
        HSHK_ERR_UNKNOWN = 1404
        HSHK_ERR_ACCESS_DENIED = 1405
        HSHK_ERR_API_RETIRED = 1406
        HSHK_ERR_SERVICE = 1407
        HSHK_ERR_ACCT_INACTIVE = 1408
        HSHK_ERR_ACCT_SUSPENDED = 1409
        HSHK_ERR_IDEMPOTENCY_KEY = 1410
        HSHK_ERR_API_VERSION = 1411

        HSHK_ERR_MR_REFERENCE_ID = 1501
        HSHK_ERR_MR_DESTINATIONS = 1502
        HSHK_ERR_MR_PARAMETER = 1503
        HSHK_ERR_MR_QUERY_TIME = 1504
        HSHK_ERR_MR_VOICE_FILE = 1505
        HSHK_ERR_MR_VOICE_SIZE = 1506
        HSHK_ERR_MR_STATUS_FILTER = 1507

        HSHK_ERR_SM_PROCESSED = 1801
        HSHK_ERR_SM_CANCELLED = 1802
        HSHK_ERR_SM_NOT_SCHEDULED = 1803
        HSHK_ERR_SM_REFERENCE_ID = 1804
        HSHK_ERR_SM_MESSAGE_ID = 1805
        HSHK_ERR_SM_CATEGORY = 1806
        HSHK_ERR_SM_DATETIME = 1807
        HSHK_ERR_SM_UTC_OFFSET = 1808
    End Enum

End Namespace
