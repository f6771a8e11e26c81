' Declares two status code sets. DestinationStatus, numbered from 2101, says where a destination's
' delivery stands. DestinationValidation, numbered from 2401, holds destination validation
' results. The gap keeps codes from the two enums distinct when they are stored as plain integers.
Namespace Enums

    ''' <summary>
    ''' Represents the various delivery status options available for a 
    ''' notification destination.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("8E3F6F15-7112-4975-B512-C40B578651C6")>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Enum DestinationStatus

        ' *** UNKNOWN ***
        DS_UNKNOWN = 2101

        ' *** SCHEDULED DESTINATION STATUS OPTIONS ***
        DS_SCHEDULE_CANCELLED = 2102
        DS_SCHEDULE_DELETED = 2103

        ' *** SUBMIT PENDING STATUS OPTIONS ***
        DS_SUBMIT_SCHEDULED = 2104
        ''' <summary>
        ''' Enroute, processing and queued follow scheduled as pending states before submission.
        ''' </summary>
        DS_SUBMIT_ENROUTE = 2105
        DS_SUBMIT_PROCESSING = 2106
        DS_SUBMIT_QUEUED = 2107

        ' *** SUBMIT SUCCESSFUL STATUS OPTIONS ***
        DS_PENDING_DELIV_REPT = 2108
        DS_SUBMITTED = 2109

        ' *** DELIVERY RESULT STATUS OPTIONS ***
        DS_DELIVERED = 2110
        DS_EXPIRED = 2111
        DS_UNDELIVERED = 2112

        ' *** SUBMIT REJECTION STATUS OPTIONS ***
        DS_REJECTED = 2113

        ' *** SPECIFIC REJECTION STATUS OPTIONS ***
        DS_REJECTED_SYSTEM = 2114
        ''' <summary>
        ''' The specific rejection codes refine DS_REJECTED; the VALUES group lines up with the
        ''' NAI_REJTD_VALUES codes of NumberAddInfo.
        ''' </summary>
        DS_REJECTED_VALUES_EMPTY = 2115
        DS_REJECTED_VALUES_MISVAL = 2116
        DS_REJECTED_VALUES_EXISTS = 2117
        DS_REJECTED_VALUES_COUNT = 2118
        DS_REJECTED_DESTINATION = 2119
        DS_REJECTED_DESTINATION_DUPLICATE = 2120
        DS_REJECTED_INSUFF_CREDIT = 2121
        DS_REJECTED_NETWORK = 2122
        DS_REJECTED_NETWORK_IGNORED = 2123
        DS_REJECTED_MESSAGE = 2124
        DS_REJECTED_MESSAGE_TYPE = 2125
        DS_REJECTED_SENDER = 2126
        DS_REJECTED_SENDER_NUMERIC = 2127
        DS_REJECTED_SENDER_UNREGISTERED = 2128
        DS_REJECTED_OPERATOR = 2129
        DS_REJECTED_OPERATOR_SPAM = 2130
        DS_REJECTED_MSGID_DUPLICATE = 2131
        DS_REJECTED_MSGID_LENGTH = 2132
        DS_REJECTED_MSGID_INVALID = 2133
        DS_REJECTED_UNAV_CONN = 2134
        DS_REJECTED_SCHEDULE = 2135
        DS_REJECTED_WAP_TITLE = 2136
        DS_REJECTED_WAP_URL = 2137
        ''' <summary>
        ''' The last three members sit after 2137, outside the commented groups: an ignored state, a
        ''' pending acknowledgement and a credit hold.
        ''' </summary>
        DS_IGNORED_LOAD_MAX = 2138
        DS_SUBMIT_PENDING_ACK = 2139
        DS_REJECTED_CREDIT_HOLD = 2140
    End Enum

    <System.Runtime.InteropServices.Guid("7E353D69-6016-4D87-AAE7-143F46C5994A")> _
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Enum DestinationValidation

        ''' <summary>
        ''' DV_OK is the success value; DV_UNKNOWN comes last at 2404, rather than first as
        ''' DS_UNKNOWN does.
        ''' </summary>
        DV_OK = 2401
        DV_ERR_QUERY_TIME = 2402
        DV_ERR_DESTINATION_ID = 2403
        DV_UNKNOWN = 2404

    End Enum

End Namespace
