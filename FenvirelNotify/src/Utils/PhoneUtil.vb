' Validates, extracts and normalizes phone numbers with regular expressions. Each method ending in
' Ex forwards to a shared method for COM callers, which cannot call shared members.
' isValidPhoneNumber anchors the pattern to the whole string, while extractPhoneNumbers finds
' matches anywhere in text. stripPhoneNumberPrefixes is what UserData.formatPhoneNumber calls
' before matching a number against its routes.
Imports System.Text.RegularExpressions

Namespace Utils

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public NotInheritable Class PhoneUtil

        Public Shared ReadOnly PHONE_NUMBER_PATTERN As String = Nothing

        Shared Sub New()
            PHONE_NUMBER_PATTERN = "\+?[0-9]{8,15}"
        End Sub

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function isValidPhoneNumberEx(ByVal str As String) As Boolean
            Return PhoneUtil.isValidPhoneNumber(str)
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function isValidPhoneNumber(ByVal str As String) As Boolean
            If (String.IsNullOrEmpty(str) = True) Then
                Return False
            End If

            ' Anchored, so "+26876123456" passes but a 16-digit string fails.
            Dim pattern As String = String.Format("^{0}$", PhoneUtil.PHONE_NUMBER_PATTERN)
            Return Regex.Match(str, pattern).Success
        End Function

        <System.Runtime.InteropServices.ComVisible(True)> _
        Public Function extractPhoneNumbersEx(ByVal str As String) As List(Of String)
            Return extractPhoneNumbers(str)
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function extractPhoneNumbers(ByVal str As String) As List(Of String)
            If (String.IsNullOrEmpty(str) = True) Then
                Throw New System.Exception("Invalid reference to text stream for extracting phone numbers.")
            End If

            Dim nums As List(Of String) = Nothing
            ' Unanchored and greedy: a run of 20 digits yields one 15-digit match, and the last 5
            ' digits are too few to match again.
            Dim matches As MatchCollection = Regex.Matches(str, MessageUtil.decodeString(MessageUtil.PHONE_NUMBER_PATTERN))

            ' No match gives Nothing rather than an empty list, so callers must check for Nothing.
            If (matches.Count = 0) Then
                Return Nothing
            End If

            For i As Integer = 0 To matches.Count - 1
                If (nums Is Nothing) Then
                    nums = New List(Of String)
                End If

                nums.Add(matches(i).Value)
            Next

            Return nums
        End Function

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Shared Function stripPhoneNumberPrefixes(ByVal phonenum As String) As Object
            ' Keeps digits only, then drops "00" or a single "0": "+268 7612-3456" becomes
            ' "26876123456" and "00268..." becomes "268...".
            phonenum = Regex.Replace(phonenum, "[^\d]", String.Empty)
            If (phonenum.StartsWith("00")) Then
                phonenum = phonenum.Substring(2)
            ElseIf (phonenum.StartsWith("0")) Then
                phonenum = phonenum.Substring(1)
            End If

            Return phonenum
        End Function

    End Class
End Namespace
