Namespace Enums

    ''' <summary>
    ''' Enumerates the data content types used for requests and notifications.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    <System.Runtime.InteropServices.Guid("30834BD5-81FF-4D3F-A6F2-D25A7E221346")> _
    Public Enum DataContentType

        DCT_XML = 0
        DCT_JSON = 1
        DCT_WWW_URL_ENCODED = 2
        DCT_MULTIPART_FORM_DATA = 3
        ''' <summary>
        ''' Each GZBIN value is its plain form plus 4, e.g. DCT_JSON 1 and DCT_GZBIN_JSON 5.
        ''' Multipart has no GZBIN form.
        ''' </summary>
        DCT_GZBIN_XML = 4
        DCT_GZBIN_JSON = 5
        DCT_GZBIN_WWW_URL_ENCODED = 6

    End Enum

End Namespace
