Namespace Compose

    ''' <summary>
    ''' COM clients bind by this Guid and by member order, so keep both stable.
    ''' validateDestinationSenderName is hidden from COM and returns nothing, so COM callers cannot
    ''' invoke it.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("D4584A00-6ED6-4F9B-A6C3-B880E90D437A")> _
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Interface IMessageComposer

        ''' <summary>
        ''' Gets the sender id property value.
        ''' </summary>
        ''' <returns>String.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getSender() As String

        ''' <summary>
        ''' Sets the sender id property value. In case of voice or USSD message,
        ''' the sender is the receiver phone number.
        ''' </summary>
        ''' <param name="sender">Message sender id string. For voice or USSD,
        ''' the sender value is the client's phone number.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setSender(ByVal sender As String)

        ''' <summary>
        ''' Validates whether the sender name is valid for the given destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Sub validateDestinationSenderName(ByVal phoneNumber As String)

    End Interface

End Namespace
