' Turns a destinations list into MessageDestination objects one at a time, reading either an XML
' fragment string or a reader already positioned inside a larger document. setData must be called
' first to fix the source. Each getNextItem call then scans forward to the next item element,
' lifts it out as its own XML text and parses it with XPath into a key/value dictionary for
' MessageDestination.create. The XmlReader and the _done flag are the only state, and since _done
' is never reset, an instance serves a single destinations list.
Imports Fenvirel.Notify.Collections
Imports Fenvirel.Notify.Store
Imports Fenvirel.Notify.Enums.DestinationStatus
Imports Fenvirel.Notify.Enums.DestinationValidation
Imports System.Xml
Imports System.IO

Namespace Build.Reader

''' <summary>
''' Reads message destinations element content XML fragment.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class MessageDestinationsReader
    ''' <summary>
    ''' Set once the input runs out or the destinations end tag has been passed; from then on
    ''' getNextItem returns Nothing at once.
    ''' </summary>
    Private _done As Boolean = False

    ''' <summary>
    ''' When the XmlReader overload of setData is used, this is the caller's own reader, so every
    ''' read here also moves the caller's position.
    ''' </summary>
    Private _xmlReader As XmlReader = Nothing

    ''' <summary>
    ''' Sets the next element to read.
    ''' </summary>
    ''' <param name="data">The element content XML fragment.</param>
    Public Sub setData(ByVal data As Object)

        If (data Is Nothing OrElse Not TypeOf data Is String) Then
            Throw New Exception("Invalid object reference for reading message destinations.")
        End If

        Dim dataString As String = CStr(data)
        validateDataFragment(dataString)

        ' XML element content reader
        Dim settings As XmlReaderSettings = New XmlReaderSettings()
        ' Fragment conformance accepts several top-level item elements with no single root, and
        ' dropping whitespace nodes keeps the name checks in getNextItem from stopping on blank
        ' text.
        settings.ConformanceLevel = ConformanceLevel.Fragment
        settings.IgnoreWhitespace = True
        _xmlReader = Xml.XmlReader.Create(New StringReader(dataString), settings)
    End Sub

    ''' <summary>
    ''' Initializes the destination reader to read from an XmlReader instance.
    ''' </summary>
    ''' <param name="reader">XmlReader instance</param>
    Public Sub setData(ByVal reader As XmlReader)

        If (reader Is Nothing) Then
            Throw New Exception("Invalid object reference for reading message destinations.")
        End If 
        _xmlReader = reader
    End Sub

    ''' <summary>
    ''' Gets the next item in the list of destinations.
    ''' </summary>
    ''' <returns>MessageDestination object or Nothing.</returns>
    Friend Function getNextItem() As MessageDestination
        If (_xmlReader Is Nothing) Then
            Throw New Exception("Invalid reference to data reader for next destination item.")
        End If

        ' Trace for two item elements from a string: the new reader starts with an empty name, so
        ' it reads once to the first item start, which is returned; ReadOuterXml leaves the reader
        ' on the second item, returned by the next call without moving; the third call reaches end
        ' of input and returns Nothing.
        While (Not _done)
            'Nothing to do
            If (_xmlReader.NodeType = XmlNodeType.EndElement AndAlso _
                _xmlReader.Name.ToLower() = "destinations") Then
                _xmlReader.Read()
                Exit While
            End If

            If (_xmlReader.Name.ToLower() <> "item") Then
                _done = Not _xmlReader.Read()
            End If

            If (_xmlReader.IsStartElement AndAlso _xmlReader.Name.ToLower() = "item") Then
                ' ReadOuterXml consumes the whole item, children included, and leaves the reader
                ' on the node after its end tag.
                Dim itemXml As String = _xmlReader.ReadOuterXml()
                Return readDestinationItem(itemXml)
            End If
        End While

        _done = True
        Return Nothing
    End Function

    ''' <summary>
    ''' Absent children simply leave their keys out of the dictionary, so an item with no recognised
    ''' children is still passed to MessageDestination.create, with an empty dictionary.
    ''' </summary>
    Private Function readDestinationItem(ByVal itemXml As String) As MessageDestination
        Dim data As New Dictionary(Of String, Object)

        ' Obtains the destination item values
        Dim xmlDocument As New XmlDocument()
        xmlDocument.LoadXml(itemXml)

        Dim item As XmlNode = Nothing
        item = xmlDocument.SelectSingleNode("item/to") : If (item IsNot Nothing) Then data.Add("phoneNumber", item.InnerText)
        item = xmlDocument.SelectSingleNode("item/country") : If (item IsNot Nothing) Then data.Add("country", item.InnerText)
        item = xmlDocument.SelectSingleNode("item/messageId") : If (item IsNot Nothing) Then data.Add("messageId", item.InnerText)
        item = xmlDocument.SelectSingleNode("item/message") : If (item IsNot Nothing) Then data.Add("message", item.InnerText)
        Dim itemList As XmlNodeList = Nothing

        item = xmlDocument.SelectSingleNode("item/status")
        If (item IsNot Nothing) Then
            ' The status element must hold an id child with integer text; for example id 7 is
            ' accepted only when 7 is a defined DestinationStatus value, and it is stored as a
            ' plain integer, whereas validation is stored as the enum.
            Dim statusId As Integer = Convert.ToInt32(item.SelectSingleNode("id").InnerText)
            If (Not [Enum].IsDefined(GetType(Enums.DestinationStatus), statusId)) Then
                Throw New Exception(String.Format("Unknown status identifier '{0}' for destination.", statusId))
            End If
            data.Add("statusId", statusId)
        End If

        item = xmlDocument.SelectSingleNode("item/validation")
        If (item IsNot Nothing) Then
            Dim validationId As Integer = Convert.ToInt32(item.SelectSingleNode("id").InnerText)
            If (Not [Enum].IsDefined(GetType(Enums.DestinationValidation), validationId)) Then
                Throw New Exception(String.Format("Unknown validation identifier '{0}' for destination.", validationId))
            End If
            Dim validation As Enums.DestinationValidation = CType(validationId, Enums.DestinationValidation)
            data.Add("destValidation", validation)
        End If

        item = xmlDocument.SelectSingleNode("item/messageCount")
        If (item IsNot Nothing) Then
            data.Add("messageCount", Convert.ToInt32(item.InnerText))
        End If

        item = xmlDocument.SelectSingleNode("item/submitDateTime")
        If (item IsNot Nothing) Then
            data.Add("submitDateTime", item.InnerText)
        End If

        item = xmlDocument.SelectSingleNode("item/reportDateTime")
        If (item IsNot Nothing) Then
            data.Add("reportDateTime", item.InnerText)
        End If

        itemList = xmlDocument.SelectNodes("item/values/value")
        If (itemList IsNot Nothing And itemList.Count > 0) Then
            ' For three value children the array has length 3 and holds their texts in document
            ' order.
            Dim values(itemList.Count - 1) As String
            Dim ndx As Integer = 0

            For ndx = 0 To itemList.Count - 1
                values(ndx) = itemList.Item(ndx).InnerText
            Next

            data.Add("psndValues", New PersonalisedValues(values))
        End If

        If (data IsNot Nothing) Then
            Return MessageDestination.create(data)
        End If

        Return Nothing
    End Function

    Private Sub validateDataFragment(ByVal data As String)
    End Sub

End Class
End Namespace
