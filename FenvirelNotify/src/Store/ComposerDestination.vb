Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Utils.MessageUtil
Imports Fenvirel.Notify.Collections

Namespace Store

    ''' <summary>
    ''' Holds one destination entry for a composer; create fills it from a dictionary, and the
    ''' getters only read it back. The public default constructor leaves the mode at DM_NONE and
    ''' every other field empty.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("405AEA19-5CA8-4C10-9A71-9EAB15739FA4")>
    <System.Runtime.InteropServices.ProgId("Notify.ComposerDestination")>
    Public Class ComposerDestination
        ''' <summary>
        ''' Only objects made with the default constructor keep DM_NONE, because create always
        ''' overwrites it with the validated dictionary value.
        ''' </summary>
        Private _destMode As DestinationMode = DestinationMode.DM_NONE
        Private _phoneNumber As String
        Private _messageId As String
        ''' <summary>
        ''' Stored exactly as supplied and never inspected. The "data" key must exist, but its value
        ''' may be Nothing.
        ''' </summary>
        Private _data As Object
        Private _scheduled As Boolean


        '----------
        'INITIALISATION
        '----------


        Public Shared Function create(ByVal data As Object) As ComposerDestination
            ' Any argument other than a Dictionary(Of String, Object), including Nothing, is
            ' rejected here, before validation runs.
            If data Is Nothing OrElse Not TypeOf data Is Dictionary(Of String, Object) Then
                Throw New Exception("Invalid object reference for initialising composer destination.")
            End If
            Dim dict As Dictionary(Of String, Object) = CType(data, Dictionary(Of String, Object))
            If dict Is Nothing Then
                Throw New Exception("Invalid object reference for initialising composer destination.")
            End If
            ' Every check runs before the new object is built, so invalid input throws and no
            ' partly filled destination is returned.
            validateInitData(dict)
            Dim cd As New ComposerDestination
            cd._destMode = DirectCast(dict("destMode"), DestinationMode)
            cd._phoneNumber = DirectCast(dict("phoneNumber"), String)
            cd._messageId = DirectCast(dict("messageId"), String)
            cd._data = dict("data")
            ' Convert.ToBoolean also accepts numbers and the strings "True" or "False". For
            ' example, 1 gives True, 0 gives False, and any other string throws.
            cd._scheduled = Convert.ToBoolean(dict("scheduled"))
            Return cd
        End Function

        ''' <summary>
        ''' All five keys are checked for presence first, in a fixed order, so the first missing key
        ''' decides which message is thrown. Only then are the values checked.
        ''' </summary>
        Private Shared Sub validateInitData(ByVal dict As Dictionary(Of String, Object))

            If Not dict.ContainsKey("destMode") Then
                Throw New Exception("Destination mode specifier not set.")
            End If
            If Not dict.ContainsKey("phoneNumber") Then
                Throw New Exception("Phone number not specified for composer destination.")
            End If
            If Not dict.ContainsKey("messageId") Then
                Throw New Exception("Message identifier not specified for composer destination.")
            End If
            If Not dict.ContainsKey("data") Then
                Throw New Exception("Data not specified for composer destination.")
            End If
            If Not dict.ContainsKey("scheduled") Then
                Throw New Exception("Destination schedule specifier has not been set.")
            End If

            Dim destMode As DestinationMode = DirectCast(dict("destMode"), DestinationMode)
            Dim phoneNumber As String = DirectCast(dict("phoneNumber"), String)
            Dim messageId As String = DirectCast(dict("messageId"), String)
            ' The mode must be a named DestinationMode member. DM_NONE passes this check, but an
            ' out-of-range number such as 99 does not.
            If Not [Enum].IsDefined(GetType(DestinationMode), destMode) Then
                Throw New Exception("Invalid destination mode specifier for composer destination.")
            End If
            If (String.IsNullOrEmpty(phoneNumber)) Then
                Throw New Exception("Invalid phone number for composer destination.")
            End If
            ' A Nothing message id is allowed, but an empty string is rejected. For example,
            ' Nothing passes and "" throws.
            If (messageId IsNot Nothing AndAlso messageId = String.Empty) Then
                Throw New Exception("Invalid message identifier for composer destination.")
            End If
        End Sub


        '----------
        'MEMBER ACCESS
        '----------


        Public Function getPhoneNumber() As String
            Return _phoneNumber
        End Function

        Public Function getMessageId() As String
            Return _messageId
        End Function

        Public Function getWriteMode() As DestinationMode
            Return _destMode
        End Function

        Public Function getData() As Object
            Return _data
        End Function

        Public Function isScheduled() As Boolean
            Return _scheduled
        End Function

    End Class

End Namespace
