' Builds MessageReport objects from an XML fragment, one per message element; each read call
' returns the next report, or Nothing once the data end tag or the end of input is reached.
' readMessageReport walks the children of one message, converting each recognised element into a
' typed dictionary entry for MessageUtil.createReport. The destinations element goes to a
' MessageDestinationsReader that shares the same forward-only reader, so the order of reads
' decides what each method sees.
Imports Fenvirel.Notify.Enums.DestinationStatus
Imports Fenvirel.Notify.Collections
Imports System.Xml
Imports System.IO
Imports Fenvirel.Notify.Store

Namespace Build.Reader

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class MessageReportReader
    ''' <summary>
    ''' Once true, read returns Nothing on every later call.
    ''' </summary>
    Private _done As Boolean = False

    Private _xmlReader As XmlReader = Nothing

    Public Sub setData(ByVal data As Object)
        If (data Is Nothing OrElse Not TypeOf data Is String) Then
            Throw New Exception("Invalid data for reading message report.")
        End If

        Dim dataString As String = CStr(data)
        validateDataFragment(dataString)

        ' XML element content reader
        Dim settings As XmlReaderSettings = New XmlReaderSettings()
        settings.ConformanceLevel = ConformanceLevel.Fragment
        settings.IgnoreWhitespace = True
        _xmlReader = Xml.XmlReader.Create(New StringReader(dataString), settings)
    End Sub

    Public Function read() As MessageReport
        If _xmlReader Is Nothing Then
            Throw New Exception("Invalid object reference for creating message report item.")
        End If

        While (Not _done)
            'Nothing to do
            If (_xmlReader.NodeType = XmlNodeType.EndElement AndAlso _
                _xmlReader.Name.ToLower() = "data") Then
                ' setData does not clear _done, so after the data end tag a further fragment needs
                ' a new instance.
                _xmlReader.Read()
                _done = True
                Exit While
            End If

            If (_xmlReader.Name.ToLower() <> "message") Then
                ' Nodes are skipped until a message start element appears. End of input stops the
                ' scan.
                _done = Not _xmlReader.Read()
            End If

            ' Each message element gives one report; the caller asks for the next one.
            If (_xmlReader.IsStartElement AndAlso _xmlReader.Name.ToLower = "message") Then
                Return readMessageReport(_xmlReader)
            End If
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the nodes inside one message until its end tag, then reads past that tag so the next
    ''' read call starts after it.
    ''' </summary>
    Private Function readMessageReport(ByVal reader As XmlReader) As MessageReport
        Dim done As Boolean = False
        Dim report As MessageReport = Nothing
        Dim data As Dictionary(Of String, Object)

        If (reader.Name.ToLower() = "message") Then
            data = New Dictionary(Of String, Object)

            While (Not done)
                If (reader.NodeType = XmlNodeType.EndElement AndAlso _
                    reader.Name.ToLower() = "message") Then
                    reader.Read()
                    done = True
                    Exit While
                End If

                ' Names are matched with exact case here; an element such as Batch falls to Case
                ' Else and is skipped. ReadElementContentAsString moves past each element's end
                ' tag, so no extra Read is needed, and a repeated element such as batch makes
                ' Dictionary.Add throw.
                Select Case reader.Name
                    Case "batch" : data.Add("batch", _
                        reader.ReadElementContentAsString())
                    Case "category" : data.Add("category", _
                        Utils.MessageUtil.messageCategoryToEnum(reader.ReadElementContentAsString()))
                    Case "text" : data.Add("text", _
                        reader.ReadElementContentAsString())
                    Case "type" : data.Add("type", _
                        Convert.ToInt32(reader.ReadElementContentAsString()))
                    Case "sender" : data.Add("sender", _
                        reader.ReadElementContentAsString())
                    ' True only for the text true in any letter case; any other text gives False.
                    Case "personalised" : data.Add("personalised", _
                        reader.ReadElementContentAsString().ToLower() = "true")
                    Case "delivery" : data.Add("delivery", _
                        reader.ReadElementContentAsString() = "true")
                    Case "destinationsCount" : data.Add("destsCount", _
                        Convert.ToInt32(reader.ReadElementContentAsString()))
                    ' The destinations reader leaves the shared reader just past the destinations
                    ' end tag, so this loop carries on with the message's next child.
                    Case "destinations" : data.Add("destinations", readMessageDestinations(reader))
                    ' Unrecognised nodes, including the message start tag itself, are stepped over
                    ' one at a time.
                    Case Else : done = Not reader.Read()
                End Select
            End While

            ' A message element with no recognised children yields Nothing rather than a report.
            If (data.Count > 0) Then
                report = Utils.MessageUtil.createReport(data)
            End If
        End If

        Return report
    End Function

    Private Function readMessageDestinations(ByVal reader As XmlReader) As MessageDestinationsList
        If (_xmlReader.NodeType = XmlNodeType.Element And _
            _xmlReader.Name.ToLower = "destinations") Then
            ' A fresh MessageDestinationsReader is needed for each list because its finished flag
            ' is never reset.
            Dim destinations As New MessageDestinationsList() : Dim destLoader As New Build.Reader.MessageDestinationsReader()
            ' Passing the reader rather than a string makes the destinations reader advance this
            ' same stream.
            destLoader.setData(reader)
            While (True)
                Dim dest As Store.MessageDestination = destLoader.getNextItem()
                If (dest Is Nothing) Then
                    Exit While
                End If
                destinations.addItem(dest)
            End While

            Return destinations
        End If
        Return Nothing
    End Function

    Private Sub validateDataFragment(ByVal data As String)
    End Sub
End Class
End Namespace
