' Wraps the reply to a message submission. create copies the status code and handshake from the
' raw reply and checks the data fragment's shape with a regular expression, throwing on a
' mismatch. It then fills the report list by reading MessageReport items until the reader returns
' Nothing. getReports hands out that list.
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Build
Imports Fenvirel.Notify.Build.Reader
Imports System.Text.RegularExpressions

Namespace Response

    ''' <summary>
    ''' Class for holding data output from SMS API calls.
    ''' Any message types supported Message API submission 
    ''' are all handled by this class.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True), _
         System.Runtime.InteropServices.ProgId("Notify.MessageResponse"), _
         System.Runtime.InteropServices.Guid("5EB05AF3-338B-4120-8EDC-8AC0FA660571")> _
    Public Class MessageResponse
        Inherits APIResponse

        Protected Friend _reports As MessageReportList

        ''' <summary>
        ''' Starts with an empty list, so getReports on an instance not filled by create returns an
        ''' empty list rather than Nothing.
        ''' </summary>
        Protected Friend Sub New()
            _reports = New MessageReportList()
        End Sub

        ''' <summary>
        ''' Shadows hides any base member of the same name, so the base version does not run when
        ''' called through this type.
        ''' </summary>
        Friend Shared Shadows Function isValidDataFragment(ByVal fragment As String) As Boolean
            ' The messages block is optional, so "<data></data>" passes and gives an empty list;
            ' the match is not anchored and Singleline lets .* span line breaks.
            Dim pattern As String = "<data>(<messages>(<message>(.*)<\/message>)+<\/messages>)?<\/data>"
            Return Regex.Match(fragment, pattern, RegexOptions.Singleline).Success()
        End Function

        Friend Shared Shadows Function create(ByVal apiResp As APIResponse) As MessageResponse
            Dim dataFragment As String = apiResp.getDataFragment()
            Dim msgResp As New MessageResponse()
            msgResp._httpStatusCode = apiResp.getHTTPStatusCode()
            msgResp._requestHandShake = apiResp.getRequestHandShake()
            If Not isValidDataFragment(dataFragment) Then
                Throw New Exception("Invalid message response format.")
            End If
            msgResp._reports = extractMessages(dataFragment)
            Return msgResp
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Shared Function extractMessages(ByVal dataFragment As String) As MessageReportList
            Dim reader As New MessageReportReader()
            reader.setData(dataFragment)
            Dim msgs As New MessageReportList()
            Dim done As Boolean = False
            ' The loop ends only through Exit While when the reader has no more reports; each
            ' report is added in reading order.
            While (Not done)
                Dim msg As MessageReport = reader.read()
                If msg Is Nothing Then
                    Exit While
                End If
                msgs.addItem(msg)
            End While
            Return msgs
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Private Shared Function createMessageReport( _
                                                        ByVal validation As MessageValidation, _
                                                        ByVal templateId As String, _
                                                        ByVal destinations As List(Of Object())) As MessageReport
            Return MessageReport.create(New Object() {validation, templateId, destinations})
        End Function

        ''' <summary>
        ''' This method returns a collection (i.e., list) of MessageReport instances.
        ''' </summary>
        ''' <returns>
        ''' A MessageReportList collection
        ''' </returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getReports() As MessageReportList
            ' Returns the held list itself, so changes made through it are seen by this response.
            Return _reports
        End Function

    End Class

End Namespace
