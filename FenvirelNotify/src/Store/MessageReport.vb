Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Store

Namespace Store

    ''' <summary>
    ''' Describes a submitted message and its destinations. The constructor is private, so instances
    ''' come only from create, which reads a keyed dictionary in which every key is optional.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("222351A3-F2E6-4F98-8C20-F581D1653FE4")>
    <System.Runtime.InteropServices.ProgId("Notify.MessageReport")>
    Public Class MessageReport

        Private _validationTag As Object = Nothing
        Private _validation As MessageValidation = MessageValidation.MV_NONE
        Private _reference As String = Nothing
        Private _sender As String = Nothing
        Private _text As String = Nothing
        ''' <summary>
        ''' Declared as Object so that it stays Nothing unless the category is MC_SMS, in which case
        ''' it holds a boxed TextMessageType.
        ''' </summary>
        Private _type As Object = Nothing
        Private _category As MessageCategory
        Private _personalised As Boolean = False
        Private _deliveryReport As Boolean = False
        ''' <summary>
        ''' Only objects still under construction hold -1, because create always assigns this field
        ''' before returning.
        ''' </summary>
        Private _destsCount As Integer = -1
        ''' <summary>
        ''' Starts as an empty list, so the count fallback in create works when there is no
        ''' "destinations" key.
        ''' </summary>
        Private _destinations As New MessageDestinationsList

        Private Sub New()
        End Sub


        '----------
        'INITIALISATION
        '----------


        <System.Runtime.InteropServices.ComVisible(False)>
        Public Shared Function create(ByVal obj As Object) As MessageReport
            ' Anything other than a Dictionary(Of String, Object), including Nothing, throws
            ' before any field is read.
            If (obj Is Nothing OrElse Not TypeOf obj Is Dictionary(Of String, Object)) Then
                Throw New Exception("Invalid object reference for creating message response.")
            End If
            Dim dict As Dictionary(Of String, Object) = CType(obj, Dictionary(Of String, Object))
            Dim report As New MessageReport
            If dict.ContainsKey("reference") Then
                report._reference = CType(dict("reference"), String)
            End If
            If dict.ContainsKey("sender") Then
                report._sender = CType(dict("sender"), String)
            End If
            If dict.ContainsKey("text") Then
                report._text = CType(dict("text"), String)
            End If
            ' The type is read only when a category is present and equals MC_SMS. For any other
            ' category a supplied "type" is ignored, and _type stays Nothing.
            If dict.ContainsKey("type") AndAlso dict.ContainsKey("category") AndAlso (DirectCast(dict("category"), MessageCategory) = MessageCategory.MC_SMS) Then
                ' The value must be a defined TextMessageType, so an out-of-range code throws
                ' instead of being stored.
                If Not [Enum].IsDefined(GetType(TextMessageType), dict("type")) Then
                    Throw New Exception("Invalid SMS message type identifier.")
                End If
                report._type = DirectCast(dict("type"), TextMessageType)
            End If
            If dict.ContainsKey("category") Then
                report._category = CType(dict("category"), MessageCategory)
            End If
            If dict.ContainsKey("personalised") Then
                report._personalised = CType(dict("personalised"), Boolean)
            End If
            If dict.ContainsKey("delivery") Then
                report._deliveryReport = CType(dict("delivery"), Boolean)
            End If
            If dict.ContainsKey("destinations") Then
                ' The supplied list replaces the empty default instead of being merged with it.
                report._destinations = CType(dict("destinations"), MessageDestinationsList)
            End If
            If dict.ContainsKey("validation") Then
                report._validation = CType(dict("validation"), MessageValidation)
                ' The tag is read only alongside a validation value, so a "validationTag" key on
                ' its own is ignored.
                If dict.ContainsKey("validationTag") Then
                    report._validationTag = dict("validationTag")
                End If
            End If
            ' An explicit count is kept even if it differs from the list size. Without one, the
            ' count comes from the list; for example, three destinations give 3.
            If dict.ContainsKey("destsCount") Then
                report._destsCount = CType(dict("destsCount"), Integer)
            Else
                report._destsCount = report._destinations.getCount()
            End If
            Return report
        End Function


        '----------
        'MEMBER ACCESS
        '----------


        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getValidation() As MessageValidation
            Return _validation
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getDestinations() As MessageDestinationsList
            Return _destinations
        End Function

        ''' <summary>
        ''' Counts the current list, so a "destsCount" value supplied to create does not affect the
        ''' result.
        ''' </summary>
        Public Function getDestinationsCount() As Integer
            Return _destinations.getCount()
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getReference() As String
            Return _reference
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getMessage() As String
            Return _text
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getMessageCategory() As MessageCategory
            Return _category
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getMessageType() As Object
            Return _type
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function getSender() As String
            Return _sender
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function isPersonalised() As Boolean
            Return _personalised
        End Function

        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function isDeliveryReport() As Boolean
            Return _deliveryReport
        End Function

    End Class

End Namespace
