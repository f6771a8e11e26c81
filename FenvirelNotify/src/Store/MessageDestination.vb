Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Utils.MessageUtil

Namespace Store

    ''' <summary>
    ''' Holds the per-destination result of a message. The two Friend create overloads build it from
    ''' a keyed dictionary or from a positional array, and the public getters expose it to .NET and
    ''' COM callers.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("90D98BAF-F933-4E53-9C5D-50C451AFA2F5")>
    <System.Runtime.InteropServices.ProgId("Notify.MessageDestination")>
    Public Class MessageDestination
        Private _phoneNumber As String = String.Empty
        Private _messageId As String = String.Empty
        Private _message As String = String.Empty
        Private _status As DestinationStatus
        Private _validation As DestinationValidation
        Private _costInfo As MessageCostInfo = Nothing
        Private _data As Object = Nothing
        Private _submitDateTime As Nullable(Of Date) = Nothing
        Private _reportDateTime As Nullable(Of Date) = Nothing
        Private _messageCount As Integer = 0
        ''' <summary>
        ''' Keeps the raw status code as received, so getStatusId can return a code such as 42 even
        ''' when getStatus has mapped it to DS_UNKNOWN. The array overload of create never sets it,
        ''' so there it stays 0.
        ''' </summary>
        Private _statusId As Integer
        Private _country As String


        '----------
        'INITIALISATION
        '----------


        Public Sub New()
            ' These defaults survive whenever the dictionary overload gets no "statusId" or
            ' "destValidation" key.
            _status = DestinationStatus.DS_UNKNOWN
            _validation = DestinationValidation.DV_UNKNOWN
        End Sub

        <System.Runtime.InteropServices.ComVisible(False)>
        Friend Shared Function create(ByVal data As Dictionary(Of String, Object)) As MessageDestination
            Dim destInfo As New MessageDestination
            If data.ContainsKey("phoneNumber") Then
                destInfo._phoneNumber = Convert.ToString(data("phoneNumber"))
            End If
            If data.ContainsKey("country") Then
                ' Unlike the other strings, country has no initializer and uses CType. An absent
                ' key or a Nothing value therefore leaves it Nothing rather than empty.
                destInfo._country = CType(data("country"), String)
            End If
            If data.ContainsKey("messageId") Then
                destInfo._messageId = Convert.ToString(data("messageId"))
            End If
            If data.ContainsKey("message") Then
                destInfo._message = Convert.ToString(data("message"))
            End If
            If data.ContainsKey("statusId") Then
                destInfo._statusId = Convert.ToInt32(data("statusId"))
                ' This call must follow the assignment above, because setDestinationStatus derives
                ' _status from _statusId.
                setDestinationStatus(destInfo)
            End If
            If data.ContainsKey("destValidation") Then
                ' Unlike the status, the validation value is cast without an IsDefined check, so
                ' an unnamed number is stored unchanged.
                destInfo._validation = CType(Convert.ToInt32(data("destValidation")), DestinationValidation)
            End If
            If data.ContainsKey("messageCount") Then
                destInfo._messageCount = Convert.ToInt32(data("messageCount"))
            End If
            If data.ContainsKey("psndValues") Then
                destInfo._data = data("psndValues")
            End If
            ' One format string is used for both dates. A value that does not match it makes
            ' ParseExact throw, which aborts the whole create. The Nothing provider means the
            ' current culture.
            Dim dateTimeFormat As String = getDateTimeFormatString()
            If data.ContainsKey("submitDateTime") Then
                destInfo._submitDateTime = Date.ParseExact(Convert.ToString(data("submitDateTime")), dateTimeFormat, Nothing)
            End If
            If data.ContainsKey("reportDateTime") Then
                destInfo._reportDateTime = Date.ParseExact(Convert.ToString(data("reportDateTime")), dateTimeFormat, Nothing)
            End If
            Return destInfo
        End Function

        <System.Runtime.InteropServices.ComVisible(False)>
        Friend Shared Function create(ByVal obj As Object) As Object
            Dim destInfo As New MessageDestination
            Dim arrData As Object() = TryCast(obj, Object())
            destInfo._validation = DirectCast(arrData(0), DestinationValidation)
            destInfo._phoneNumber = TryCast(arrData(1), String)
            destInfo._messageId = TryCast(arrData(2), String)
            Dim arrStatus As Object() = TryCast(arrData(3), Object())
            If arrStatus Is Nothing Then
                destInfo._status = DestinationStatus.DS_UNKNOWN
            ElseIf Not [Enum].IsDefined(GetType(DestinationStatus), Convert.ToInt32(arrStatus(0))) Then
                destInfo._status = DestinationStatus.DS_UNKNOWN
            Else
                destInfo._status = CType(Convert.ToInt32(arrStatus(0)), DestinationStatus)
            End If
            Return destInfo
        End Function

        ''' <summary>
        ''' Maps the raw code to the enum only when it is a named member. A defined value such as 2
        ''' is cast directly, and anything else becomes DS_UNKNOWN.
        ''' </summary>
        Private Shared Sub setDestinationStatus(ByVal destInfo As MessageDestination)
            If [Enum].IsDefined(GetType(DestinationStatus), destInfo._statusId) Then
                destInfo._status = CType(destInfo._statusId, DestinationStatus)
            Else
                destInfo._status = DestinationStatus.DS_UNKNOWN
            End If
        End Sub


        '----------
        'MEMBER ACCESS
        '----------


        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getMessageCostInfo() As MessageCostInfo
            Return _costInfo
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getMessageCount() As Integer
            Return _messageCount
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getPhoneNumber() As String
            Return _phoneNumber
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getMessageId() As String
            Return _messageId
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getMessage() As String
            Return _message
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getStatus() As DestinationStatus
            Return _status
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getStatusId() As Integer
            Return _statusId
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getValidation() As DestinationValidation
            Return _validation
        End Function

        <System.Runtime.InteropServices.ComVisible(False)>
        Public Function getSubmitDateTime() As Nullable(Of Date)
            Return _submitDateTime
        End Function

        ''' <summary>
        ''' COM callers get this Object version instead of the Nullable getter above, which is
        ''' hidden from COM. It returns Nothing when no date was parsed, otherwise the boxed Date.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getSubmitDateTimeEx() As Object
            If Not _submitDateTime.HasValue Then
                Return Nothing
            End If
            Return _submitDateTime.Value
        End Function

        <System.Runtime.InteropServices.ComVisible(False)>
        Public Function getDeliveryReportDateTime() As Nullable(Of Date)
            Return _reportDateTime
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getDeliveryReportDateTimeEx() As Object
            If Not _reportDateTime.HasValue Then
                Return Nothing
            End If
            Return _reportDateTime.Value
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getCountry() As String
            Return _country
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getData() As Object
            Return _data
        End Function

    End Class

End Namespace
