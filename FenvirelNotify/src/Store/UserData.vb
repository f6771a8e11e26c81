Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports System.Collections.Generic
Imports System.Xml.XPath
Imports Fenvirel.Notify.Utils
Imports Fenvirel.Notify.Enums

Namespace Store
    ''' <summary>
    ''' Holds one user's settings read from XML: default message type, time zone, default route,
    ''' per-country route filters and registered senders. The only constructor is private, so
    ''' instances come from create.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class UserData

        Private _defTextMessageType As Enums.TextMessageType
        '------------------------------------------------------------------------------
        '
        ' [countryCode] -> [networksFilter/areaCodesFilter/usesAreaCodes/countryName/dialCode/cnum_minlen/cnum_maxlen/registerSender/numericSenderAllowed]
        '
        '------------------------------------------------------------------------------
        Private _routeFilters As Dictionary(Of String, Dictionary(Of String, String))
        Private _messageSenders As Dictionary(Of String, Object)
        Private _defRoute As Dictionary(Of String, String)
        Private _timeZone As String
        Private _defDialCode As String = Nothing

#Region "Instantiation Operations"
        Private Sub New()
            ' Do nothing
        End Sub

#End Region

#Region "Destination Management"

        ''' <summary>
        ''' Format phone number for a destination.
        ''' Returns a multi-valued array in the [PhoneNum, CountryCode] format on success. Returns nothing on failure.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Function formatPhoneNumber(ByVal phoneNumber As String) As String()
            Return formatPhoneNumber(phoneNumber, False)
        End Function

        ''' <summary>
        ''' Format phone number for a destination.
        ''' Returns a multi-valued array in the [PhoneNum, CountryCode] format on success. Returns nothing
        ''' or raises an exception on failure, depending on the value for the [throwEx] flag.
        ''' Setting the [throwEx] flags to [True] result in the method raising exceptions on failure. Not setting the
        ''' value (default is [False]) result in no exception being thrown on failure. Nothing is return instead.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Function formatPhoneNumber(ByVal phoneNumber As String, ByVal throwEx As Boolean) As String()
            If (String.IsNullOrEmpty(phoneNumber)) Then
                If (throwEx = True) Then
                    Throw New System.Exception("Invalid phone number for formatting.")
                Else
                    Return Nothing
                End If
            End If

            ' All non-digits are removed, including "+", and then one leading "00" or "0" is
            ' dropped. The Object result is assigned to a String.
            Dim num As String = PhoneUtil.stripPhoneNumberPrefixes(phoneNumber)
            Dim networkFilter As String
            Dim phoneFilter As String

            ' A number whose length falls inside the default route's minNumLen..maxNumLen range is
            ' treated as national, so the default dial code is put in front of it.
            If (Me.isNationalPhoneNumber(num, _defRoute) = True) Then

                ' The dial code falls back to the default route's dial code and is then kept in
                ' _defDialCode for later calls.
                If (String.IsNullOrEmpty(_defDialCode) = True) Then
                    Me.setDefaultDialCodeCopy(_defRoute)
                End If

                ' Parsing through Integer drops any leading zeros before prefixing. For example,
                ' dial code "268" and national number "76123456" give "26876123456".
                num = String.Format("{0}{1}", Integer.Parse(_defDialCode), num)
            End If

            ' The first route whose filters match wins. When filters overlap, the result depends
            ' on the dictionary's enumeration order.
            For Each item As KeyValuePair(Of String, Dictionary(Of String, String)) In _routeFilters
                Dim countryCode As String = item.Key
                ' Convert.ToInt16 overflows for lengths above 32767 and throws for text that is
                ' not numeric.
                Dim minLen As Integer = Convert.ToInt16(item.Value("cnum_minlen").ToString())
                Dim maxLen As Integer = Convert.ToInt16(item.Value("cnum_maxlen").ToString())
                Dim dialCode = item.Value("dialCode")

                ' This pattern is anchored, so it matches the whole number, which gets returned.
                networkFilter = String.Format("^(?:{0}{1})$", dialCode, item.Value("networksFilter"))
                ' Like the network and area filters, this pattern is anchored; it checks total
                ' length. For example, dialCode "268" with lengths 8..8 gives "^268[0-9]{8,8}$".
                phoneFilter = "^" & dialCode & "[0-9]{" & CStr(minLen) & "," & CStr(maxLen) & "}$"

                Dim matches As MatchCollection
                matches = Regex.Matches(num, networkFilter)
                If (matches.Count > 0) Then
                    Return Me.createDestinationCountryMap(matches(0).Value, countryCode)
                End If

                ' The value was stored as the string "True" or "False" and is converted back to
                ' Boolean here.
                Dim usesAreaCodes As Boolean = item.Value("usesAreaCodes")
                If (usesAreaCodes = True) Then
                    networkFilter = String.Format("^(?:{0}{1})$", dialCode, item.Value("areaCodesFilter"))

                    matches = Regex.Matches(num, networkFilter)
                    If (matches.Count > 0) Then
                        Return Me.createDestinationCountryMap(matches(0).Value, countryCode)
                    End If
                End If

                ' This is the last check for the route. On success the whole normalized number is
                ' returned, not just the matched prefix.
                matches = Regex.Matches(num, phoneFilter)
                If (matches.Count > 0) Then
                    Return Me.createDestinationCountryMap(num, countryCode)
                End If
            Next

            ' No route accepted the number. The message shows the caller's original input, not the
            ' normalized form.
            If (throwEx = True) Then
                Throw New System.Exception(String.Format("Phone number '{0}' is not permitted on routes.", phoneNumber))
            Else
                Return Nothing
            End If
        End Function

#End Region

#Region "Route Management"

        ''' <summary>
        ''' Confirms existence of country with the specified dial code in the user route.
        ''' Returns true if a country with the specified dial exists. Returns false otherwise.
        ''' </summary>
        ''' <param name="dialCode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <System.Runtime.InteropServices.ComVisible(True)> _
        Private Function hasCountryDialCode(ByVal dialCode As String) As Boolean
            If (String.IsNullOrEmpty(dialCode) = True) Then
                Throw New System.Exception("Invalid value for country dial code.")
            End If

            For Each item In _routeFilters
                ' This is an exact string comparison, so the caller must pass the dial code
                ' already normalized (no "+", "00" or leading zeros).
                If (item.Value("dialCode").ToString() = dialCode) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Set the default dial code. The code should be in the form XXX (e.g. 268).
        ''' Raises an exception should the value be invalid or undefined in the routes.
        ''' </summary>
        ''' <param name="dialCode"></param>
        ''' <remarks></remarks>
        Friend Sub setDefaultDialCode(ByVal dialCode As String)
            If (String.IsNullOrEmpty(dialCode) = True) Then
                Throw New System.Exception("Invalid value for setting default dial code.")
            End If

            ' Do an operation to strip out a leading "+" or "00" from the value
            Dim numVal As String = Regex.Replace(dialCode, "^(\+|00)", "")
            If (String.IsNullOrEmpty(numVal) = True) Then
                Throw New System.Exception("Invalid value for setting default dial code.")
            End If

            Dim num As Integer = 0
            If (Integer.TryParse(numVal, num) = False) Then
                Throw New System.Exception(String.Format("Invalid value '{0}' for setting default dial code.", dialCode))
            End If

            ' The code goes through Integer and back to a string, so "+268", "00268" and "268" all
            ' become "268" before the route lookup.
            If (Me.hasCountryDialCode(num.ToString()) = False) Then
                Throw New System.Exception(String.Format("Country dial code '{0}' is not applicable to user routes.", dialCode))
            End If

            ' A value is stored only after it has been found among the route dial codes.
            _defDialCode = num.ToString()
        End Sub

        ''' <summary>
        ''' Return a list of all country names.
        ''' Raises an exception should the route not have been loaded.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function getRouteCountries() As List(Of String())
            ' create always sets the filters, so this only fires on an instance whose filters were
            ' never loaded.
            If (_routeFilters Is Nothing) Then
                Throw New System.Exception("Route countries have not been loaded.")
            End If

            Dim countries As New List(Of String())
            For Each route As KeyValuePair(Of String, Dictionary(Of String, String)) In _routeFilters
                Dim countryData As Dictionary(Of String, String) = route.Value
                Dim countryCode As String = route.Key
                Dim countryName As String = countryData("countryName")
                Dim dialCode As String = countryData("dialCode")

                countries.Add(New String() {countryName, countryCode, dialCode})
            Next

            Return countries
        End Function

        ''' <summary>
        ''' Return the default dial code. If it has not been set, the dial code of the default route is used.
        ''' Dial code format is XXX (e.g. 268).
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function getDefaultDialCode() As String
            ' This is the same lazy fallback as in formatPhoneNumber. Until a code is set, the
            ' default route's code is returned.
            If (String.IsNullOrEmpty(_defDialCode) = True) Then
                Me.setDefaultDialCodeCopy(_defRoute)
            End If

            Return _defDialCode
        End Function

#End Region

#Region "Support Methods"

        Friend Shared Function createDestinationCountryMap(ByVal phoneNumber As String, ByVal countryCode As String) As String()
            Return New String() {phoneNumber, countryCode}
        End Function

        Private Function isNationalPhoneNumber(ByVal phoneNumber As String, ByVal defRoute As Dictionary(Of String, String)) As Boolean
            Dim numLen = phoneNumber.Length
            Dim minLen As Integer = Convert.ToInt32(defRoute("minNumLen"))
            Dim maxLen As Integer = Convert.ToInt32(defRoute("maxNumLen"))

            ' Both bounds are inclusive.
            Return (numLen >= minLen And numLen <= maxLen)
        End Function

        Private Sub setDefaultDialCodeCopy(ByVal defRoute As Dictionary(Of String, String))
            ' Save default dial code
            _defDialCode = defRoute("dialCode")
        End Sub

#End Region

#Region "Data Creation"

        Friend Shared Function create(ByVal dataNode As XmlNode) As UserData
            Dim userInfo As UserData = New UserData()
            ' Every child node read below must exist. A missing one causes a
            ' NullReferenceException when InnerText is accessed.
            Dim userNode As XmlNode = dataNode.SelectSingleNode("settings/user")

            userInfo._timeZone = userNode.SelectSingleNode("timeZone").InnerText
            ' The integer is cast to the enum without checking that it names a defined member.
            userInfo._defTextMessageType = Convert.ToInt32(userNode.SelectSingleNode("messageType").InnerText)

            ' Save default route info
            Dim defRoute As New Dictionary(Of String, String)
            defRoute.Add("countryName", userNode.SelectSingleNode("defDestination/countryName").InnerText)
            defRoute.Add("countryCode", userNode.SelectSingleNode("defDestination/countryCode").InnerText)
            defRoute.Add("dialCode", userNode.SelectSingleNode("defDestination/dialCode").InnerText)
            defRoute.Add("minNumLen", userNode.SelectSingleNode("defDestination/minNumLen").InnerText)
            defRoute.Add("maxNumLen", userNode.SelectSingleNode("defDestination/maxNumLen").InnerText)
            userInfo._defRoute = defRoute

            ' Extract route filters
            userInfo._routeFilters = UserData.extractRouteFilters(userNode)

            ' Extract message senders into a dictionary which looks like the following.
            ' Index	Description
            '  1 	Dictionary object with one key for each message type. Each key holds a dictionary
            '		with all senders registered for that message type.
            '
            '		sms
            '		or
            '		voice			-> 1st-level key pointing to a lower level dictionary object
            '			sender1		-> 1st-level key holding sender name in uppercase. Value is dictionary of sender properties
            '				sensitive		-> content-label with boolean value indicating if sender is case-sensitive
            '				countryCodes	-> content-label for array with countries applicable to sender
            '  2 	Dictionary object holding all countries applicable to lone numeric senders.
            '
            '		countries		-> countries: indexed by short name (Eswatini, Malawi, ...)
            '			EW	
            '			MW
            '			etc.
            userInfo._messageSenders = UserData.extractMessageSenders(userNode)

            Return userInfo
        End Function

        ''' <summary>
        ''' Extract lists of message senders registered for different message types.
        ''' The following is an indexing list of the structure of the dictionary returned.
        ''' Index	Description
        '  1 	Dictionary object with one key for each message type. Each key holds a dictionary
        '		with all senders registered for that message type.
        '
        '		sms
        '		or
        '		voice			-> 1st-level key pointing to a lower level dictionary object
        '			sender1		-> 1st-level key holding sender name in uppercase. Value is dictionary of sender properties
        '				sensitive		-> content-label with boolean value indicating if sender is case-sensitive
        '				countryCodes	-> content-label for array with countries applicable to sender
        '  2 	Dictionary object holding all countries applicable to lone numeric senders.
        '
        '		countries		-> countries: indexed by short name (Eswatini, Malawi, ...)
        '			EW	
        '			MW
        '			etc.
        ''' </summary>
        ''' <param name="userNode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function extractMessageSenders(ByVal userNode As XmlNode) As Dictionary(Of String, Object)
            ' With no messageSenders element the result is Nothing, so callers of
            ' getMessageSenders must allow for that.
            Dim nodeSenders As XmlNode = userNode.SelectSingleNode("messageSenders")
            If (nodeSenders Is Nothing) Then
                Return Nothing
            End If

            Dim senders As New Dictionary(Of String, Object)
            ' The category labels serve both as XPath child element names and as keys in the
            ' returned dictionary.
            Dim labelMessageSms As String = Utils.MessageUtil.getMessageCategoryLabel(MessageCategory.MC_SMS)
            Dim labelMessageVoice As String = Utils.MessageUtil.getMessageCategoryLabel(MessageCategory.MC_VOICE)

            ' A category key is added only when its element exists. The "countries" key is always
            ' added.
            If (nodeSenders.SelectSingleNode(String.Format("{0}", labelMessageSms)) IsNot Nothing) Then
                senders.Add(labelMessageSms, pullSenders(nodeSenders, labelMessageSms))
            End If

            If (nodeSenders.SelectSingleNode(String.Format("{0}", labelMessageVoice)) IsNot Nothing) Then
                senders.Add(labelMessageVoice, pullSenders(nodeSenders, labelMessageVoice))
            End If

            senders.Add("countries", pullSenderCountries(nodeSenders))

            Return senders
        End Function

        Private Shared Function pullSenderCountries(ByVal baseNode As XmlNode) As Dictionary(Of String, String)
            Dim nodeCountries As XmlNodeList = baseNode.SelectNodes("countries/country")
            If (nodeCountries Is Nothing) Then
                Return Nothing
            End If

            Dim countries As New Dictionary(Of String, String)
            For Each node As XmlNode In nodeCountries
                Dim countryName As String = node.SelectSingleNode("name").InnerText
                Dim countryCode As String = node.SelectSingleNode("code").InnerText

                ' The dictionary is keyed by code, with the name as value. A repeated code makes
                ' Dictionary.Add throw.
                countries.Add(countryCode, countryName)
            Next

            Return countries
        End Function

        Private Shared Function pullSenders(ByVal baseNode As XmlNode, ByVal categoryLabel As String) As Object
            Dim senderNodes As XmlNodeList = baseNode.SelectNodes(String.Format("{0}/sender", categoryLabel))
            Dim senders As New Dictionary(Of String, Dictionary(Of String, Object))

            If (senderNodes Is Nothing) Then
                Return senders
            End If

            For Each node As XmlNode In senderNodes
                Dim name As String = node.SelectSingleNode("name").InnerText
                ' Only the text "true", in any letter case, gives True. Anything else gives False.
                Dim isCaseSensitive As Boolean = (node.SelectSingleNode("caseSensitive").InnerText.ToLower.Equals("true") = True)

                Dim countryNodes As XmlNodeList = node.SelectNodes("countryCodes/code")
                If (countryNodes Is Nothing) Then
                    Continue For
                End If

                ' When a sender lists no codes, the upper bound is -1 and the array is empty.
                Dim countryCodes(countryNodes.Count - 1) As String
                Dim num As Integer = 0
                For num = 0 To countryNodes.Count - 1
                    countryCodes(num) = countryNodes(num).InnerText()
                Next

                Dim senderProps As New Dictionary(Of String, Object)
                senderProps.Add("sensitive", isCaseSensitive)
                senderProps.Add("countryCodes", countryCodes)

                ' Keys are the sender name exactly as read. A repeated name within one category
                ' makes Dictionary.Add throw.
                senders.Add(name, senderProps)
            Next

            Return senders
        End Function

        Private Shared Function extractRouteFilters(ByVal userNode As XmlNode) As Dictionary(Of String, Dictionary(Of String, String))
            Dim rfilters As New Dictionary(Of String, Dictionary(Of String, String))
            Dim filterNodes As XmlNodeList = userNode.SelectNodes("routeFilters/filter")

            For Each filterNode As XmlNode In filterNodes
                ' Country codes are lower-cased, so lookups in the route filters must use
                ' lower-case keys. Duplicate codes throw.
                Dim countryCode As String = filterNode.SelectSingleNode("countryCode").InnerText().ToLower()
                Dim filterProps As New Dictionary(Of String, String)
                Dim networkFilter As String = filterNode.SelectSingleNode("networksFilter").InnerText
                Dim areaFilter As String = filterNode.SelectSingleNode("areaCodesFilter").InnerText

                ' Save "null" filter as string in content
                If (networkFilter Is Nothing OrElse String.IsNullOrEmpty(networkFilter) = True OrElse networkFilter.ToLower = "null") Then
                    ' Empty text and the literal "null", in any case, are both stored as Nothing.
                    networkFilter = Nothing
                End If
                If (areaFilter Is Nothing OrElse String.IsNullOrEmpty(areaFilter) = True OrElse areaFilter.ToLower = "null") Then
                    areaFilter = Nothing
                End If

                ' Save filtering options
                filterProps.Add("networksFilter", networkFilter)
                filterProps.Add("areaCodesFilter", areaFilter)
                ' Boolean values are stored in this String dictionary as "True" or "False".
                filterProps.Add("usesAreaCodes", (filterNode.SelectSingleNode("usesAreaCodes").InnerText.ToLower() = "true"))

                ' Save route country info
                filterProps.Add("countryName", filterNode.SelectSingleNode("countryName").InnerText)
                filterProps.Add("dialCode", filterNode.SelectSingleNode("dialCode").InnerText)
                ' These lengths count the digits after the dial code, as used in
                ' formatPhoneNumber's full-number pattern.
                filterProps.Add("cnum_minlen", filterNode.SelectSingleNode("cnum_minlen").InnerText)
                filterProps.Add("cnum_maxlen", filterNode.SelectSingleNode("cnum_maxlen").InnerText)
                filterProps.Add("registerSender", (filterNode.SelectSingleNode("registerSender").InnerText.ToLower() = "true"))
                filterProps.Add("numericSenderAllowed", (filterNode.SelectSingleNode("numericSenderAllowed").InnerText.ToLower() = "true"))

                rfilters.Add(countryCode, filterProps)
            Next

            Return rfilters
        End Function

#End Region

#Region "Data Retrieval"

        Friend Function getTextMessageType() As Enums.TextMessageType
            Return _defTextMessageType
        End Function

        Friend Function getRouteFilters() As Dictionary(Of String, Dictionary(Of String, String))
            Return _routeFilters
        End Function

        Friend Function getMessageSenders() As Dictionary(Of String, Object)
            Return _messageSenders
        End Function

        Friend Function getDefaultTimeZone() As String()
            If (_timeZone IsNot Nothing) Then
                ' For example, "Region/City" gives {"Region", "City"}. A value without "/" gives
                ' one element.
                Return _timeZone.Split("/"c)
            Else
                Return Nothing
            End If
        End Function

        Friend Function getDefaultTextMessageType() As Enums.TextMessageType
            Return _defTextMessageType
        End Function

        Friend Function getDefaultRouteInfo() As Dictionary(Of String, String)
            Return _defRoute
        End Function

#End Region

    End Class
End Namespace
