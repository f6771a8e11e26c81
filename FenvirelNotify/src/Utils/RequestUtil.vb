Imports Fenvirel.Notify.Enums

Namespace Utils

    ''' <summary>
    ''' Provides utility functionalities that are related to HTTP request
    ''' functionalities.
    ''' 
    ''' @since v1.0
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Friend Class RequestUtil

#Region " data types "
        ''' <summary>
        ''' The Select Case blocks below match these labels by exact string equality. A header value
        ''' with parameters such as '; charset=utf-8' is therefore not recognised.
        ''' </summary>
        Private Shared ReadOnly __DCTL_APPLICATION_XML__ As String = _
            "application/xml"
        Private Shared ReadOnly __DCTL_APPLICATION_GZBIN_XML__ As String = _
            "application/vnd.fenvirel.zbm.gzbin+xml"
        Private Shared ReadOnly __DCTL_APPLICATION_JSON__ As String = _
            "application/json"
        Private Shared ReadOnly __DCTL_APPLICATION_GZBIN_JSON As String = _
            "application/vnd.fenvirel.zbm.gzbin+json"
        Private Shared ReadOnly __DCTL_APPLICATION_URL_ENCODED As String = _
            "application/x-www-form-urlencoded"
        Private Shared ReadOnly __DCTL_APPLICATION_GZBIN_URL_ENCODED As String = _
            "application/vnd.fenvirel.zbm.gzbin+urlencoded"
        Private Shared ReadOnly __DCTL_MULTIPART_FORM_DATA__ As String = _
            "multipart/form-data"
#End Region

        ''' <summary>
        ''' Verifies the legality of the given Content-Type header
        ''' label.
        ''' </summary>
        ''' <param name="label">Content-Type label.</param>
        ''' <returns>Boolean.</returns>
        ''' <exception cref="Exception">For empty method 
        ''' parameters.</exception>
        <System.Runtime.InteropServices.ComVisible(False)>
        Public Shared Function isValidContentTypeLabel(ByVal label As String) _
            As Boolean

            ' Null or empty throws instead of returning False, so a caller checking an incoming
            ' header must guard against a missing one first.
            If String.IsNullOrEmpty(label) Then
                Throw New Exception("Invalid content type label for " & _
                                    "verification.")
            End If

            Select Case label
                ' These seven labels must match the ones handled in getDataContentTypeLabel and
                ' getDataContentTypeFromLabel. A label added to one list but not the others would
                ' pass validation and then fail to convert.
                Case __DCTL_APPLICATION_XML__, __DCTL_APPLICATION_JSON__, _
                    __DCTL_MULTIPART_FORM_DATA__, _
                    __DCTL_APPLICATION_URL_ENCODED, _
                    __DCTL_APPLICATION_GZBIN_XML__, __DCTL_APPLICATION_GZBIN_JSON, _
                    __DCTL_APPLICATION_GZBIN_URL_ENCODED

                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Provides the Content-Type label equivalent for the given
        ''' data content type.
        ''' </summary>
        ''' <param name="contentType">Message properties namespace's
        ''' data content type instance. E.g. DataContentType.DCT_XML</param>
        ''' <returns>Content-Type label equivalent for the corresponding
        ''' 'contentType'.</returns>
        ''' <exception cref="Exception">For empty method parameters or 
        ''' invalid data content type.</exception>
        <System.Runtime.InteropServices.ComVisible(False)>
        Public Shared Function getDataContentTypeLabel(ByVal contentType As _
                                                       DataContentType) As _
                                                       String

            ' An enum parameter can hold any Integer, for example 7 passed from COM, so Case Else
            ' is reachable.
            Select Case contentType
                Case DataContentType.DCT_XML
                    Return __DCTL_APPLICATION_XML__
                Case DataContentType.DCT_GZBIN_XML
                    Return __DCTL_APPLICATION_GZBIN_XML__
                Case DataContentType.DCT_JSON
                    Return __DCTL_APPLICATION_JSON__
                Case DataContentType.DCT_GZBIN_JSON
                    Return __DCTL_APPLICATION_GZBIN_JSON
                Case DataContentType.DCT_WWW_URL_ENCODED
                    Return __DCTL_APPLICATION_URL_ENCODED
                Case DataContentType.DCT_GZBIN_WWW_URL_ENCODED
                    Return __DCTL_APPLICATION_GZBIN_URL_ENCODED
                Case DataContentType.DCT_MULTIPART_FORM_DATA
                    Return __DCTL_MULTIPART_FORM_DATA__
                Case Else
                    Throw New Exception("Unknown data content type " & _
                                        "for label.")
            End Select
        End Function

        ''' <summary>
        ''' Gets the data content type properties namespace instance of
        ''' a given data content type label.
        ''' </summary>
        ''' <param name="typeLabel">Content-Type header label value for
        ''' a data content type.</param>
        ''' <returns>Data content type enumeration value from the 
        ''' 'DataContentType' type. Thrown exception if the given label
        ''' is unknown.</returns>
        ''' <exception cref="Exception">For unknown data content type
        ''' label.</exception>
        Friend Shared Function getDataContentTypeFromLabel(ByVal typeLabel As String) As _
            DataContentType

            ' A Nothing label compares as an empty string here, so it matches no case and ends in
            ' the exception below.
            Select Case typeLabel
                ' Each label maps back to the type that getDataContentTypeLabel maps it from, so
                ' label and type round-trip for all seven values.
                Case __DCTL_APPLICATION_XML__
                    Return DataContentType.DCT_XML
                Case __DCTL_APPLICATION_GZBIN_XML__
                    Return DataContentType.DCT_GZBIN_XML
                Case __DCTL_APPLICATION_JSON__
                    Return DataContentType.DCT_JSON
                Case __DCTL_APPLICATION_GZBIN_JSON
                    Return DataContentType.DCT_GZBIN_JSON
                Case __DCTL_APPLICATION_URL_ENCODED
                    Return DataContentType.DCT_WWW_URL_ENCODED
                Case __DCTL_APPLICATION_GZBIN_URL_ENCODED
                    Return DataContentType.DCT_GZBIN_WWW_URL_ENCODED
                Case __DCTL_MULTIPART_FORM_DATA__
                    Return DataContentType.DCT_MULTIPART_FORM_DATA
                Case Else

                    Throw New Exception("Unknown label for data " & _
                                        "content type.")
            End Select
        End Function

    End Class

End Namespace
