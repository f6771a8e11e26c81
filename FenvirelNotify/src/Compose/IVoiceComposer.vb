Namespace Compose

    ''' <summary>
    ''' Provides additional functionalities for sending voice messages on
    ''' top of composing.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("7A95BAAC-9D67-47f0-B877-4C06B97B9249")> _
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Interface IVoiceComposer

        ''' <summary>
        ''' Sets the value of the offline voice template. In this case, the API
        ''' treats the message file as a attachment and returns a reference. Thus
        ''' this value is assigned to the global template reference. The returned
        ''' reference is used as the voice message and reschedule reference.
        ''' 
        ''' This method should be called before creating a schedule and
        ''' subsequent calls to this method are ignored.
        ''' </summary>
        ''' <param name="fileName">Offline voice template file.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setOfflineVoice(ByVal fileName As String)

        ''' <summary>
        ''' Sets the value of the offline voice template. In this case, the API
        ''' treats the message file as a attachment and returns a reference. Thus
        ''' this value is assigned to the global template reference. The returned
        ''' reference is used as the voice message and reschedule reference.
        ''' 
        ''' This method should be called before creating a schedule and
        ''' subsequent calls to this method are ignored.
        ''' </summary>
        ''' <param name="fileName">Offline voice template file.</param>
        ''' <param name="saveRef">New template reference to save the uploaded
        ''' content as.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setOfflineVoice(ByVal fileName As String, ByVal saveRef As String)

        ''' <summary>
        ''' Sets the value of the offline voice template. In this case, the API
        ''' treats the message file as a attachment and returns a reference. Thus
        ''' this value is assigned to the global template reference. The returned
        ''' reference is used as the voice message and reschedule reference.
        ''' 
        ''' This method should be called before creating a schedule and
        ''' subsequent calls to this method are ignored.
        ''' </summary>
        ''' <param name="fileName">Offline voice template file.</param>
        ''' <param name="saveRef">New template reference to save the uploaded
        ''' content as.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setOfflineVoiceEx(ByVal fileName As String, Optional ByVal saveRef As String = Nothing)

        ''' <summary>
        ''' Sets a reference to a pre-uploaded voice message.
        ''' </summary>
        ''' <param name="ref">Voice message template reference.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setTemplateReference(ByVal ref As String)

        ''' <summary>
        ''' Allows you to get the provided voice template reference before generating
        ''' the request data.
        ''' </summary>
        ''' <returns>Template reference.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getTemplateReference() As String

        ''' <summary>
        ''' Gets the offline voice template.
        ''' </summary>
        ''' <returns>String.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getOfflineVoice() As String

        ''' <summary>
        ''' Checks whether a voice has been set using a template file.
        ''' </summary>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function isLocalAudio() As Boolean

    End Interface

End Namespace
