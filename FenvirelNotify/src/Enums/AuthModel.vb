Namespace Enums

    ''' <summary>
    ''' Provides an enumeration of the various authentication
    ''' options available on the API Service side.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("42CFB577-92CF-4EAF-A418-90132919023B")> _
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Enum AuthModel

        ''' <summary>
        ''' Returns the portal password as the authentication model.
        ''' </summary>
        PORTAL_PASS
        ''' <summary>
        ''' Returns the API key as the authentication model.
        ''' </summary>
        API_KEY

    End Enum

End Namespace
