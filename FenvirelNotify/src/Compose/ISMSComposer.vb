Imports Fenvirel.Notify.Enums
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Collections

Namespace Compose

    <System.Runtime.InteropServices.Guid("08DD524B-D2C0-40e1-BC9B-27DDAFEB6B3B")> _
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Interface ISMSComposer

        ''' <summary>
        ''' Sets the message category value of the template.
        ''' </summary>
        ''' <param name="category">MessageCategory.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
         Sub setMessageCategory(ByVal category As MessageCategory)

        ''' <summary>
        ''' Sets the message type value.
        ''' </summary>
        ''' <param name="type">TextMessageType.</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Sub setMessageType(ByVal type As TextMessageType)

        ''' <summary>
        ''' Sets the message type value.
        ''' </summary>
        ''' <param name="type">Message type string.</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Sub setMessageType(ByVal type As String)

        ''' <summary>
        ''' Sets the message type value. 
        ''' </summary>
        ''' <param name="type">Message type value.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setMessageTypeEx(ByVal type As Object)

        ''' <summary>
        ''' Sets the message string value and whether the message is
        ''' personalised or not. In case a template layout message is
        ''' set, all default template layout variable tags are displayed.
        ''' </summary>
        ''' <param name="message">Message string.</param>
        ''' <param name="isPsnd">Flags whether the message should be
        ''' personalised or not.</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Sub setMessage(ByVal message As String, ByVal isPsnd As Boolean)

        ''' <summary>
        ''' Sets the message string value and whether the message is
        ''' personalised or not. In case a template layout message is
        ''' set, all default template layout variable tags are displayed.
        ''' </summary>
        ''' <param name="msg">Message string.</param>
        ''' <param name="psnd">Boolean or null.</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Sub setMessageEx(ByVal msg As String, _
                         Optional ByVal psnd As Object = Nothing)

        ''' <summary>
        ''' Sets the WAP URL of the message.
        ''' </summary>
        ''' <param name="url">WAP URL.</param>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Sub setWapURL(ByVal url As String)

        ''' <summary>
        ''' Gets the WAP URL of the message.
        ''' </summary>
        ''' <returns>String.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getWapURL() As String

        ''' <summary>
        ''' Gets the message type.
        ''' </summary>
        ''' <returns>TextMessageType.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getMessageType() As TextMessageType

        ''' <summary>
        ''' Flags whether the set template layout message is personalised or 
        ''' not.
        ''' 
        ''' The personalised variable tags are denoted in the template layout 
        ''' message using the 'template variable style'.
        ''' </summary>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function isPersonalised() As Boolean

        ''' <summary>
        ''' Gets the list of registered sender id values.
        ''' </summary>
        ''' <returns>String(){Sender ID}.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getRegisteredSenderIds() As String()

        ''' <summary>
        ''' Gets the message count. In case the message does not need to be 
        ''' translated, the composer's message type is used to compute the 
        ''' message count. Otherwise, then the routing country translated 
        ''' message's length is used.
        ''' 
        ''' Note that messages longer than the stated message count are 
        ''' treated as concatenated text messages. They are broken down 
        ''' before sending into their standard message counts that are then 
        ''' concatenated in the intended order.
        ''' </summary>
        ''' <returns>Integer.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getMessageCount() As Integer

        ''' <summary>
        ''' Gets the message count based on the given message and message type.
        ''' </summary>
        ''' <param name="msg">Message string to determine the message count of.</param>
        ''' <param name="type">Text message type to determine the message count.</param>
        ''' <returns>Integer.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getMessageCountEx(ByVal msg As String, ByVal type As TextMessageType) As Integer

        ''' <summary>
        ''' Gets the message id of the given personalised destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination phone number.</param>
        ''' <param name="values">String array of personalised values of
        ''' the destination.</param>
        ''' <returns>String.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function getMessageId(ByVal phoneNumber As String, _
                              ByVal values As String()) As String

        ''' <summary>
        ''' Gets the message id of the given personalised destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination phone number.</param>
        ''' <param name="values">String array of values used to uniquely 
        ''' identify the personalised values entry.</param>
        ''' <returns>String.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getPersonalisedDestinationMessageId(ByVal phoneNumber As String, _
                                                     ByVal values As String()) As String

        ''' <summary>
        ''' Gets the personalised message variables of the default message
        ''' template. The order of the variables is as shown in the 
        ''' '<see cref="Fenvirel.Notify.Compose.SMSComposer.setMessage"/>' method.
        ''' 
        ''' Method returns null for a non-ZBML personalised message.
        ''' </summary>
        ''' <param name="trim">Flags whether whitespace characters should be 
        ''' trimmed around variable tags.</param>
        ''' <param name="msg">Default message template if desired.</param>
        ''' <returns>String(){Variable Name}.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getMessageVariablesEx(Optional ByVal trim As Boolean = True, _
                                       Optional ByVal [msg] As String = Nothing) As String()

        ''' <summary>
        ''' Gets the personalised message variables of the default message
        ''' template. The order of the variables is as shown in the 
        ''' '<see cref="Fenvirel.Notify.Compose.SMSComposer.setMessage"/>' method.
        ''' 
        ''' Method returns empty string array for a non-ZBML personalised 
        ''' message.
        ''' </summary>
        ''' <returns>String(){Variable Name}.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getMessageVariables() As String()

        ''' <summary>
        ''' Gets the personalised message variables of the default message
        ''' template. The order of the variables is as shown in the 
        ''' '<see cref="Fenvirel.Notify.Compose.SMSComposer.setMessage"/>' method.
        ''' </summary>
        ''' <param name="trim">Flags whether whitespace characters should be 
        ''' trimmed around variable tags.</param>
        ''' <returns>String(){Variable Name}.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function getMessageVariables(ByVal trim As Boolean) As String()

        ''' <summary>
        ''' Gets the number of message variables that the personalised
        ''' message currently has.
        ''' </summary>
        ''' <returns>Integer.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getMessageVariablesCount() As Integer

        ''' <summary>
        ''' Gets the number of message variables that the given message string
        ''' has.
        ''' </summary>
        ''' <param name="message">Message to examine.</param>
        ''' <returns>Number of variables present in the given message string.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getMessageVariablesCountEx(ByVal message As String) As Integer

        ''' <summary>
        ''' Gets the message text type. If the text contains this character '®', then
        ''' the text message type is unicode-16 (UNI_16); otherwise, it is 7-bit
        ''' (ASCII).
        ''' </summary>
        ''' <returns>TextMessageType.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getDefaultMessageType() As TextMessageType

        ''' <summary>
        ''' Gets the personalised message preview of all the existent personalised 
        ''' values of the specified destination.
        ''' <para>
        ''' If the message is not personalised, then an empty string
        ''' is returned.
        ''' </para>
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <returns>String().</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function getPersonalisedMessagePreview(ByVal phoneNumber As String) As String()


        ''' <summary>
        ''' Gets the personalised message preview of the given personalised values
        ''' of the specifed destination.
        ''' <para>
        ''' If the message is not personalised, then an empty string
        ''' is returned.
        ''' </para>
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">Personalised values array.</param>
        ''' <returns>String.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function getPersonalisedMessagePreview(ByVal phoneNumber As String, _
                                         ByVal values As String()) As String

        ''' <summary>
        ''' Gets the personalised message preview of a message for the given
        ''' destination phone number and personalised values.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="pv">Destination's personalised values.</param>
        ''' <returns>String representing the personalised message for the given
        ''' destination.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function getPersonalisedMessagePreview(ByVal phoneNumber As String, _
                                               ByVal pv As PersonalisedValues) As String

        ''' <summary>
        ''' Gets the personalised messages preview list of a message for the 
        ''' given destination phone number and personalised values.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">Destination's personalised values.</param>
        ''' <returns>PersonalisedMessagesList.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getPersonalisedMessagePreviewEx(ByVal phoneNumber As String, _
                                                 Optional ByVal values As Object = Nothing) _
            As PersonalisedMessagesList

        ''' <summary>
        ''' Gets the destination write mode of a formatted destination entry.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">String array representing the formatted values of the 
        ''' personalised destination.</param>
        ''' <returns>DestinationMode.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function getDestinationWriteMode(ByVal phoneNumber As String, _
                                         ByVal values As String()) As DestinationMode

        ''' <summary>
        ''' Gets the destination write mode of a formatted destination entry.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">String array representing the formatted values of the 
        ''' personalised destination.</param>
        ''' <returns>DestinationMode.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getPersonalisedDestinationWriteMode(ByVal phoneNumber As String, _
                                                     ByVal values As String()) As DestinationMode

        ''' <summary>
        ''' Gets the list of personalised values of the given destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <returns>PersonalisedValuesList.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getPersonalisedValues(ByVal phoneNumber As String) As PersonalisedValuesList

        ''' <summary>
        ''' Gets the personalised values of the destination with the given
        ''' message id.
        ''' </summary>
        ''' <param name="messageId">Destination's message id.</param>
        ''' <returns>String Array.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function getPersonalisedValuesById(ByVal messageId As String) As String()

        ''' <summary>
        ''' Adds a new destination to the destinations list.
        ''' 
        ''' For unpersonalised message, the 'values' array should be empty. If
        ''' the message is personalised, if the values array is not empty, then
        ''' personalised values are added to the destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">Personalised value array.</param>
        ''' <returns>NumberAddInfo.</returns>
        ''' <exception cref="Exception">If 'values' are missing or inappropriate values are
        ''' in the list for a personalised message.</exception>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestination(ByVal phoneNumber As String, _
                                ByVal values As String()) As NumberAddInfo

        ''' <summary>
        ''' Adds a new destination to the destinations list.
        ''' 
        ''' For unpersonalised message, the 'values' array should be empty. If
        ''' the message is personalised, if the values array is not empty, then
        ''' personalised values are added to the destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">Personalised value array.</param>
        ''' <exception cref="Exception">If 'values' are missing or inappropriate values are
        ''' in the list for a personalised message.</exception>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestination(ByVal phoneNumber As String, ByVal values As String(), _
                                ByVal messageId As String) As NumberAddInfo


        ''' <summary>
        ''' Adds a new destination to the destinations list.
        ''' 
        ''' For unpersonalised message, the 'values' array should be empty. If
        ''' the message is personalised, if the values array is not empty, then
        ''' personalised values are added to the destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="throwEx">Flags whether an exception should be thrown when
        ''' an invalid 'phoneNumber' parameter is passed to the method; otherwise, 
        ''' the method returns an error code based on what went wrong.</param>
        ''' <param name="values">Personalised value array.</param>
        ''' <exception cref="Exception">If 'values' are missing or inappropriate values are
        ''' in the list for a personalised message.</exception>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestination(ByVal phoneNumber As String, ByVal throwEx As Boolean, _
                                ByVal values As String()) As NumberAddInfo

        ''' <summary>
        ''' Adds a new destination to the destinations list.
        ''' 
        ''' For unpersonalised message, the 'values' array should be empty. If
        ''' the message is personalised, if the values array is not empty, then
        ''' personalised values are added to the destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="throwEx">Flags whether an exception should be thrown when
        ''' an invalid 'phoneNumber' parameter is passed to the method; otherwise, 
        ''' the method returns an error code based on what went wrong.</param>
        ''' <param name="values">Personalised value array.</param>
        ''' <param name="messageId">Optional message ID</param>
        ''' <exception cref="Exception">If 'values' are missing or inappropriate values are
        ''' in the list for a personalised message.</exception>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addDestination(ByVal phoneNumber As String, ByVal throwEx As Boolean, _
                                ByVal values As String(), ByVal messageId As String) As NumberAddInfo

        ''' <summary>
        ''' Adds a personalised destination entry to the destinations list if and only if
        ''' the given personalised values exist.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">Destination's personalised values.</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addPersonalisedDestination(ByVal phoneNumber As String, _
                                            ByVal values As String()) _
            As NumberAddInfo

        ''' <summary>
        ''' Adds a personalised destination entry to the destinations list if and only if
        ''' the given personalised values exist.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">Destination's personalised values.</param>
        ''' <param name="messageId">Optional message Id</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addPersonalisedDestination(ByVal phoneNumber As String, _
                                            ByVal values As String(), ByVal messageId As String) _
            As NumberAddInfo

        ''' <summary>
        ''' Adds a personalised destination entry to the destinations list if and only if
        ''' the given personalised values exist.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="throwEx">Flags whether exception should be thrown if destination
        ''' cannot be added.</param>
        ''' <param name="values">Destination's personalised values.</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addPersonalisedDestination(ByVal phoneNumber As String, _
                                            ByVal throwEx As Boolean, ByVal values As String()) _
            As NumberAddInfo

        ''' <summary>
        ''' Adds a personalised destination entry to the destinations list if and only if
        ''' the given personalised values exist.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="throwEx">Flags whether exception should be thrown if destination
        ''' cannot be added.</param>
        ''' <param name="values">Destination's personalised values.</param>
        ''' <param name="messageId">Optional message Id</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function addPersonalisedDestination(ByVal phoneNumber As String, _
                                            ByVal throwEx As Boolean, ByVal values As String(), ByVal messageId As String) _
            As NumberAddInfo

        ''' <summary>
        ''' Adds a personalised destination entry to the destinations list if and only if
        ''' the given personalised values exist.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="throwEx">Flags whether exception should be thrown if destination
        ''' cannot be added.</param>
        ''' <param name="values">String array or null.</param>
        ''' <returns>NumberAddInfo.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function addPersonalisedDestinationEx(ByVal phoneNumber As String, Optional ByVal throwEx As Boolean = True, _
                                              Optional ByVal values As Object = Nothing, Optional ByVal messageId As String = Nothing) As NumberAddInfo

        ''' <summary>
        ''' Checks whether a personalised values entry exists.
        ''' </summary>
        ''' <param name="phoneNumber">Destination phone number.</param>
        ''' <param name="values">String array of personalised values.</param>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function personalisedValuesExists(ByVal phoneNumber As String, _
                                          ByVal values As String()) As Boolean

        ''' <summary>
        ''' Removes the personalised destination entry.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">Personalised values.</param>
        ''' <returns>True if operation succeeded; otherwise, false.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function removePersonalisedValues(ByVal phoneNumber As String, _
                                          ByVal values As String()) As Boolean

        ''' <inheritdoc cref="removePersonalisedValues" />
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function removePersonalisedDestination(ByVal phoneNumber As String,
                                               ByVal values As String()) As Boolean

        ''' <summary>
        ''' Removes the destination entry with the given phone number and
        ''' personalised values.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="values">Personal values array.</param>
        ''' <returns>True if the destination was found and removed;
        ''' otherwise, false.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function removeDestination(ByVal phoneNumber As String, _
                                   ByVal values As String()) As Boolean

        ''' <summary>
        ''' Updates the values of a personalised destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="newValues">New personalised values.</param>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function updatePersonalisedValues(ByVal phoneNumber As String, _
                                          ByVal newValues As String()) As Boolean

        ''' <summary>
        ''' Updates the values of a personalised destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="newValues">New personalised values.</param>
        ''' <param name="prevValues">Previous personalised values to replace
        ''' with the new personalised values.</param>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function updatePersonalisedValues(ByVal phoneNumber As String, _
                                          ByVal newValues As String(), _
                                          ByVal prevValues As String()) As Boolean

        ''' <summary>
        ''' Updates the personalised values of the existing destination having the given
        ''' message ID with new personalised values.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number</param>
        ''' <param name="newValues">New personalised values</param>
        ''' <param name="messageId">Optional message ID for the new personalised values</param>
        ''' <returns>True if the destination is found and updated successfully; False otherwise</returns>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Function updatePersonalisedValues(ByVal phoneNumber As String, _
                                          ByVal newValues As String(), _
                                          ByVal messageId As String) As Boolean

        ''' <summary>
        ''' Updates the personalised values of the destination with the given
        ''' message Id.
        ''' </summary>
        ''' <param name="messageId">Destination's message id.</param>
        ''' <param name="newValues">New personalised values.</param>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function updatePersonalisedValuesById(ByVal messageId As String, _
                                              ByVal newValues As String()) As Boolean

        ''' <summary>
        ''' Ensures compatibility with visual based languages. Updates the personalised values
        ''' of the destination entry with the given personalised values.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="newValues">New personalised values.</param>
        ''' <param name="prevValues">Previous personalised values to replace
        ''' with the new personalised values.</param>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function updatePersonalisedValuesEx(ByVal phoneNumber As String, _
                                            ByVal newValues As String(), _
                                            Optional ByVal prevValues As Object = Nothing) _
            As Boolean

        ''' <summary>
        ''' Ensures compatibility with visual based languages. Updates the values of a personalised 
        ''' destination.
        ''' </summary>
        ''' <param name="phoneNumber">Destination's phone number.</param>
        ''' <param name="newValues">New personalised values.</param>
        ''' <param name="newMessageId">New message id of the destination.</param>
        ''' <returns>Boolean.</returns>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Function updatePersonalisedValuesExWithId(ByVal phoneNumber As String, _
                                            ByVal newValues As String(), _
                                            ByVal newMessageId As String) _
            As Boolean

    End Interface

End Namespace
