' An exception that carries, besides its message, the request handshake value that raised it,
' which callers read back through getRequestHandshake.
Imports System.Runtime.InteropServices

Namespace Request
<ComVisible(True)> _
<Guid("AB9A1190-44D6-4c2b-93C9-43B9D5BF097D")> _
<ProgId("Notify.RequestException")> _
Public Class RequestException
    Inherits System.Exception


#Region "Class Attributes"

    ''' <summary>
    ''' This initializer runs before the constructor body, so the only constructor always replaces
    ''' this default with its handShake argument.
    ''' </summary>
    Private _requestHandShake As Enums.RequestHandshake = Enums.RequestHandshake.HSHK_ERR_UNKNOWN

#End Region


#Region "Constructor"

    Public Sub New(ByVal message As String, _
                   ByVal handShake As Enums.RequestHandshake)
        MyBase.New(message)
        _requestHandShake = handShake
    End Sub

#End Region


#Region "Class Methods"

    ''' <summary>
    ''' Get request handshake which raised this exception
    ''' </summary>
    ''' <returns>Request handshake value</returns>
    Public Function getRequestHandshake() As Enums.RequestHandshake
        Return _requestHandShake
    End Function

#End Region

End Class
End Namespace
