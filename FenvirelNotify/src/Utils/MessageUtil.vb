Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.IO.Compression
Imports System.Globalization

Namespace Utils
    ''' <summary>
    ''' Shared helpers for encoding, XML extraction, message types, time zones and validation. The
    ''' message-type and time-zone lookups return Nothing until extractGeneralData has run.
    ''' </summary>
    Public Class MessageUtil
        Public Shared PHONE_NUMBER_PATTERN As String = Nothing
        Private Shared __TZ_OFFSET_PATTERN__ As String
        Private Shared _messageTypes As List(Of Dictionary(Of String, String)) = Nothing
        Private Shared _timeZones As Dictionary(Of String, List(Of String())) = Nothing

#Region "Instantiation Operations"

        Shared Sub New()
            ' The pattern is kept encoded. extractPhoneNumbers decodes it before use, so it must
            ' stay in step with decodeString.
            PHONE_NUMBER_PATTERN = encodeString("\+?[0-9]{8,15}")
            ' Accepted offsets are a sign followed by 00:00 to 12:59, or exactly 13:00. For
            ' example, "+05:30" passes, while "+5:30" and "-13:30" fail.
            __TZ_OFFSET_PATTERN__ = "^(\+|-)(([0][0-9]:[0-5][0-9])|([1][0-2]:[0-5][0-9])|(13:00))$"
        End Sub

#End Region

#Region "Encryption/Decryption Utility Operations"

        Friend Shared Function encodeString(ByVal str As String) As String
            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(str)

            ' Generate hash key
            Dim hasher As New MD5CryptoServiceProvider()
            ' The key is the 16-byte MD5 hash of the key text, used as a two-key TripleDES key.
            ' decodeString must derive it the same way.
            Dim keyData() As Byte = hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(getEncryptKey()))
            hasher.Clear()

            ' Create TripleDES encryption provider
            Dim csprovider As New TripleDESCryptoServiceProvider()
            csprovider.Key = keyData
            ' ECB with a fixed key gives the same output for the same input every time. Mode and
            ' padding must match decodeString.
            csprovider.Mode = CipherMode.ECB
            csprovider.Padding = PaddingMode.PKCS7

            ' Create the encryptor object and encrypt the data
            Dim encryptor As ICryptoTransform = csprovider.CreateEncryptor
            Dim encryptedData As Byte() = encryptor.TransformFinalBlock(buffer, 0, buffer.Length)
            csprovider.Clear()

            ' Convert cipher data to a BASE64 string
            Return System.Convert.ToBase64String(encryptedData, 0, encryptedData.Length)
        End Function

        Friend Shared Function dateTimeStrToObject(ByVal dateTimeStr As String) As Date
            If (String.IsNullOrEmpty(dateTimeStr) = True) Then
                Throw New System.Exception("Invalid reference to text for converting to date time object.")
            End If

            ' Only the exact format "yyyy-MM-dd HH:mm:ss" is accepted, with a 24-hour clock and
            ' invariant culture.
            Return Date.ParseExact(dateTimeStr, getDateTimeFormatString, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function decodeString(ByVal str As String) As String
            ' Text that is not valid Base64 raises FormatException. Data that was not produced by
            ' encodeString raises CryptographicException during the final transform.
            Dim buffer As Byte() = System.Convert.FromBase64String(str)

            ' Generate hash key
            Dim hasher As New MD5CryptoServiceProvider()
            Dim keyData() As Byte = hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(getEncryptKey()))
            hasher.Clear()

            ' Create TripleDES decryption provider
            Dim csprovider As New TripleDESCryptoServiceProvider()
            csprovider.Key = keyData
            csprovider.Mode = CipherMode.ECB
            csprovider.Padding = PaddingMode.PKCS7

            ' Create the decryptor object and decrypt the data
            Dim decryptor As ICryptoTransform = csprovider.CreateDecryptor
            Dim decryptedData As Byte() = decryptor.TransformFinalBlock(buffer, 0, buffer.Length)
            csprovider.Clear()

            ' Return decrypted data
            Return System.Text.Encoding.UTF8.GetString(decryptedData)

        End Function

        ''' <summary>
        ''' Both encodeString and decodeString hash this text, so changing it makes previously
        ''' encoded strings undecodable.
        ''' </summary>
        Friend Shared Function getEncryptKey() As String
            Return "ENCRYPTION_KEY_PLACEHOLDER"
        End Function

#End Region

#Region "Data Retrieval Utility Methods"

        ''' <summary>
        ''' Make sure the node exists in the source node or the data file.
        ''' Raises an exception if the node was not found.
        ''' Pass true as the value for the [isList] parameter if multiple data nodes are to be returned
        ''' for the specified key.
        ''' Returns a data node or a list of data nodes.
        ''' </summary>
        ''' <param name="node"></param>
        ''' <param name="key"></param>
        ''' <param name="isList"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function assertGetNode(ByVal node As XmlNode, ByVal key As String, ByVal isList As Boolean) As Object
            Dim data As Object = Nothing
            If (isList = True) Then
                data = node.SelectNodes(key)
            Else
                data = node.SelectSingleNode(key)
            End If

            ' The exception is raised when the selection returns Nothing.
            If (data Is Nothing) Then
                Throw New System.Exception("Missing or invalid data node.")
            End If

            Return data
        End Function

        Private Shared Function extractMessageTypes(ByVal dataNode As XmlNode) As List(Of Dictionary(Of String, String))
            Dim messageTypes As New List(Of Dictionary(Of String, String))
            Dim nodes As XmlNodeList = CType(assertGetNode(dataNode, "messageTypes/type", True), XmlNodeList)
            Dim properties As Dictionary(Of String, String)

            For Each node As XmlNode In nodes
                properties = New Dictionary(Of String, String)
                properties.Add("singleLen", node.SelectSingleNode("singleLen").InnerText)
                properties.Add("concatLen", node.SelectSingleNode("concatLen").InnerText)
                properties.Add("id", node.SelectSingleNode("id").InnerText)
                properties.Add("label", node.SelectSingleNode("label").InnerText)

                messageTypes.Add(properties)
            Next

            Return messageTypes
        End Function

        Private Shared Function extractTimeZones(ByVal dataNode As XmlNode) As Dictionary(Of String, List(Of String()))
            Dim nodes As XmlNodeList = CType(assertGetNode(dataNode, "timeZones/region", True), XmlNodeList)
            Dim zones As New Dictionary(Of String, List(Of String()))
            Dim regionName As String
            Dim citiesInfo As List(Of String())

            For Each regionNode As XmlNode In nodes
                ' Regions are keyed by their name attribute, and a repeated name throws. Each city
                ' becomes {name, offset}, and the offset is not checked here.
                regionName = regionNode.Attributes("name").Value
                citiesInfo = New List(Of String())
                For Each cityNode As XmlNode In CType(assertGetNode(regionNode, "city", True), XmlNodeList)
                    Dim cityInfoArr(1) As String
                    cityInfoArr(0) = cityNode.InnerText
                    cityInfoArr(1) = cityNode.Attributes("offset").Value

                    citiesInfo.Add(cityInfoArr)
                Next

                zones.Add(regionName, citiesInfo)
            Next

            Return zones
        End Function

#End Region

#Region "Data Validation"

        <System.Runtime.InteropServices.ComVisible(False)> _
        Friend Shared Function isValidTimeZoneUTCOffset(ByVal offset As String) As Boolean
            If (String.IsNullOrEmpty(offset) = True) Then
                Throw New System.Exception("Invalid value for validating time zone UTC offset.")
            End If

            Return Regex.Match(offset, __TZ_OFFSET_PATTERN__).Success
        End Function

#End Region

#Region "Data Conversion"

        ''' <summary>
        ''' Return message type enumerator value from the corresponding label.
        ''' Raises an exception if the label is invalid.
        ''' </summary>
        ''' <param name="type"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function messageTypeToEnum(ByVal type As String) As Enums.TextMessageType
            If (String.IsNullOrEmpty(type) = True) Then
                Throw New System.Exception("Invalid reference to message type label.")
            End If

            Dim types As List(Of Dictionary(Of String, String)) = MessageUtil.getMessageTypes()
            For Each td As Dictionary(Of String, String) In types
                ' Labels are compared without regard to letter case. This depends on
                ' extractGeneralData having loaded the types.
                If (td("label").ToLower() = type.ToLower) Then
                    Return Convert.ToInt32(td("id"))
                End If
            Next

            Throw New System.Exception(String.Format("Message type label '{0}' was not found.", type))
        End Function

        ''' <summary>
        ''' Return message type label from the corresponding enumerator value.
        ''' Raises an exception if the value is invalid.
        ''' </summary>
        ''' <param name="type"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function messageTypeToStr(ByVal type As Enums.TextMessageType) As String
            Dim typeId As Integer = Convert.ToInt32(type)
            Dim types As List(Of Dictionary(Of String, String)) = MessageUtil.getMessageTypes()
            For Each td As Dictionary(Of String, String) In types
                If (Convert.ToInt32(td("id")) = typeId) Then

                    Return td("label").ToString()
                End If
            Next

            Throw New System.Exception("Message type enumerator was not found.")
        End Function

        Friend Shared Function getMessageTypeInfo(ByVal type As Enums.TextMessageType) As Dictionary(Of String, String)
            ' This returns Nothing before the types are loaded, but throws once they are loaded
            ' and no type matches.
            If (_messageTypes Is Nothing) Then
                Return Nothing
            End If

            For Each item In _messageTypes
                If (type = CInt(item("id"))) Then
                    Return item
                End If
            Next

            Throw New System.Exception("Text message type specifier was not found.")
        End Function

#End Region

#Region "Package Initialization"

        ''' <summary>
        ''' This must run before any message-type or time-zone lookup. It expects settings/general
        ''' with both child lists present.
        ''' </summary>
        Friend Shared Sub extractGeneralData(ByVal dataNode As XmlNode)
            Dim node As XmlNode = dataNode.SelectSingleNode("settings/general")
            _messageTypes = extractMessageTypes(node)
            _timeZones = extractTimeZones(node)
        End Sub

#End Region

#Region "Account Resources Decompression"

        Friend Shared Function gzDecompress(ByVal data As Byte()) As String
            Dim memStream As New MemoryStream(data)
            Dim cmpStream As New GZipStream(memStream, CompressionMode.Decompress)

            Dim buffer(4096 - 1) As Byte
            Dim buffLen As Integer = 0
            Dim stringBuilder As New StringBuilder
            ' One decoder keeps the bytes of a character that a chunk splits for the next chunk.
            Dim decoder As Decoder = Encoding.UTF8.GetDecoder()
            Dim chars(Encoding.UTF8.GetMaxCharCount(buffer.Length) - 1) As Char
            ' The stream is read in 4096-byte chunks until Read returns 0.
            Do
                buffLen = cmpStream.Read(buffer, 0, buffer.Length)
                If (buffLen > 0) Then
                    ' Append the uncompressed bytes read to the string.
                    stringBuilder.Append(chars, 0, decoder.GetChars(buffer, 0, buffLen, chars, 0))
                End If
            Loop While (buffLen > 0)
            cmpStream.Close()

            Return stringBuilder.ToString
        End Function

        ''' <summary>
        ''' The inverse of gzDecompress: the gzip of the UTF-8 bytes of the text. Bodies sent under a
        ''' gzbin label carry these bytes as base64.
        ''' </summary>
        Friend Shared Function gzCompress(ByVal data As String) As Byte()
            Dim memStream As New MemoryStream()
            Dim cmpStream As New GZipStream(memStream, CompressionMode.Compress)
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(data)
            cmpStream.Write(bytes, 0, bytes.Length)
            ' Closing the gzip stream writes its trailer; ToArray still works on the closed stream.
            cmpStream.Close()
            Return memStream.ToArray
        End Function

#End Region

#Region "DateTime Format"

        Friend Shared Function getDateTimeFormatString() As String
            Return "yyyy-MM-dd HH:mm:ss"
        End Function

#End Region

#Region "Routing Information"

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function getTimeZones() As Dictionary(Of String, List(Of String()))
            Return _timeZones
        End Function

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getTimeZonesEx() As Object
            Return MessageUtil.getTimeZones()
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function getMessageTypes() As List(Of Dictionary(Of String, String))
            Return _messageTypes
        End Function

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function getMessageTypesEx() As Object
            Return MessageUtil.getMessageTypes()
        End Function

#End Region

#Region "Sender Validation"

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function isNumericSenderEx(ByVal str As String) As Boolean
            Return MessageUtil.isNumericSender(str)
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function isNumericSender(ByVal str As String) As Boolean
            ' The text must be digits only, with an optional leading "+". An empty string fails.
            Return System.Text.RegularExpressions.Regex.Match(str, "^(\+)?\d+$").Success
        End Function

#End Region

#Region "Other"

        ''' <summary>
        ''' Retrieves the message category name for working with messages from different 
        ''' categories. Do not confuse with message type.
        ''' </summary>
        ''' <param name="category"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function getMessageCategoryLabel(ByVal category As Enums.MessageCategory) As Object
            ' These labels are also the XML element names and dictionary keys that UserData uses
            ' for senders.
            Select Case category
                Case Enums.MessageCategory.MC_SMS
                    Return "sms"

                Case Enums.MessageCategory.MC_VOICE
                    Return "voice"

                Case Enums.MessageCategory.MC_USSD
                    Return "ussd"

                Case Else
                    Throw New System.Exception("Unknown composer category identifier.")
            End Select
        End Function

        ''' <summary>
        ''' Returns the message category for its label, the inverse of getMessageCategoryLabel.
        ''' Raises an exception if the label is unknown.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function messageCategoryToEnum(ByVal label As String) As Enums.MessageCategory
            Select Case label
                Case "sms"
                    Return Enums.MessageCategory.MC_SMS

                Case "voice"
                    Return Enums.MessageCategory.MC_VOICE

                Case "ussd"
                    Return Enums.MessageCategory.MC_USSD

                Case Else
                    Throw New System.Exception(String.Format("Unknown message category label '{0}'.", label))
            End Select
        End Function

        ''' <summary>
        ''' Builds a message report from the keys the report reader collects. The reader keeps the
        ''' message reference under its element name, "batch"; the report reads it as "reference".
        ''' </summary>
        Friend Shared Function createReport(ByVal data As Dictionary(Of String, Object)) As Store.MessageReport
            If data.ContainsKey("batch") Then data("reference") = data("batch")
            Return Store.MessageReport.create(data)
        End Function

#End Region

    End Class
End Namespace
