Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Response

    ''' <summary>
    ''' Delivery reply built from a base APIResponse. It holds the message reports plus the
    ''' destination ids listed under invalidDests.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True), _
         System.Runtime.InteropServices.Guid("65A1E92A-92B5-40E7-92F6-2023D3CD4569"), _
         System.Runtime.InteropServices.ProgId("Notify.DeliveryResponse")> _
    Public NotInheritable Class DeliveryResponse
        Inherits MessageResponse

        Private Shared _fragmentPattern As String
        Private _invalidDests As List(Of String) = New List(Of String)

        Private Sub New()
            _invalidDests = New List(Of String)
        End Sub

        Shared Sub New()
            _fragmentPattern = String.Empty
            _fragmentPattern = "<messages>(<message>.+</message>)+</messages>"
        End Sub

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Shared Function extractInvalidDestinations(ByVal dataFragment As String) As List(Of String)
            Dim xmlDoc As New XmlDocument()
            xmlDoc.LoadXml(dataFragment)
            Dim list As New List(Of String)()
            Dim nodeList As XmlNodeList = xmlDoc.SelectNodes("data/invalidDests/id")
            If Not nodeList Is Nothing Then
                For Each node As XmlNode In nodeList
                    list.Add(node.InnerText)
                Next
            End If
            Return list
        End Function

        ''' <summary>
        ''' The .+ needs at least one character, so an empty
        ''' "&lt;invalidDests&gt;&lt;/invalidDests&gt;" counts as none and the empty list is kept.
        ''' </summary>
        Private Function hasInvalidDestinations(ByVal dataFragment As String) As Boolean
            ' Singleline lets the invalidDests content span line breaks.
            Return Regex.Match(dataFragment, "<invalidDests>.+</invalidDests>", RegexOptions.Singleline).Success()
        End Function

        ''' <summary>
        ''' Shadows MessageResponse.create, so DeliveryResponse.create gives this version. A Nothing
        ''' apiResp throws NullReferenceException on the first line. An empty fragment is not
        ''' rejected first: hasInvalidDestinations returns False for it, and extractMessages
        ''' receives it as given.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Shared Shadows Function create(ByVal apiResp As APIResponse) As DeliveryResponse
            Dim dataFragment As String = apiResp.getDataFragment()
            Dim delResp As New DeliveryResponse()
            delResp._httpStatusCode = apiResp.getHTTPStatusCode()
            delResp._requestHandShake = apiResp.getRequestHandShake()
            ' The constructor already set an empty list, so getInvalidDestinations never returns
            ' Nothing.
            If delResp.hasInvalidDestinations(dataFragment) Then
                delResp._invalidDests = extractInvalidDestinations(dataFragment)
            End If
            ' Reports are read without the isValidDataFragment check that MessageResponse.create
            ' applies.
            delResp._reports = MessageResponse.extractMessages(dataFragment)
            Return delResp
        End Function

        ''' <summary>
        ''' Returns the stored list itself, so changes made by the caller show up in later calls.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getInvalidDestinations() As List(Of String)
            Return _invalidDests
        End Function

    End Class

End Namespace
