Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''=======================================================================
''BEGIN MODULE: Utility
''=======================================================================
''PURPOSE: the settings and helpers shared by the request clients
''=======================================================================
Friend Module Utility

    ' Connection Timeout in Milliseconds (ConnectionTimeout takes 5 to 100 seconds)
    Friend TimeOutValue As Integer = 30000

    ' Proxy Server Settings
    Friend Class ProxySettings
        Friend ProxyPort As Integer = 0
        Friend ProxyPassword As String = ""
        Friend ProxyID As String = ""
        Friend ProxyEnabled As Boolean = False
        Friend ProxyDomain As String = ""
        Friend ProxyAddress As String = ""
    End Class

    Friend ProxyValues As New ProxySettings

    ''------------------------------------------------------------------------
    '' PROCEDURE:      StripSpecialChars
    '' DESCRIPTION:    Removes, in place, the characters that would break the XML request
    ''------------------------------------------------------------------------
    Friend Sub StripSpecialChars(ByRef Text As String)

        If IsNothing(Text) Then Exit Sub

        For Each SpecialChar As String In New String() {"<", ">", "&", """", "'"}
            Text = Text.Replace(SpecialChar, "")
        Next

    End Sub

    ' Returns the scrubbed, trimmed text of a field of the USPS response
    Friend Function scrubText(ByVal Text As String) As String

        StripSpecialChars(Text)

        Return Text.Trim()

    End Function

    ' ZIP+4 written as 12345+6789, 12345-6789 or 12345.6789
    Friend Function HasPlusIn4Format(ByVal ZipCode As String) As Boolean
        Return Regex.IsMatch(ZipCode, "^\d{5}\+\d{4}$")
    End Function

    Friend Function HasDashIn4Format(ByVal ZipCode As String) As Boolean
        Return Regex.IsMatch(ZipCode, "^\d{5}-\d{4}$")
    End Function

    Friend Function HasDotIn4Format(ByVal ZipCode As String) As Boolean
        Return Regex.IsMatch(ZipCode, "^\d{5}\.\d{4}$")
    End Function

    ' Cuts a ZIP+4 to its five digit ZIP
    Friend Function StripIn4Format(ByVal ZipCode As String) As String
        Return ZipCode.Substring(0, 5)
    End Function

    Friend Function GetAssemblyVersion() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    ''------------------------------------------------------------------------
    '' PROCEDURE:      SendRequest
    '' DESCRIPTION:    Sends the request in SB to USPS and loads its answer into XMLResponse
    '' 
    '' INPUT:          TransactionDetails as RequestContext
    '' RETURNS:        N/A
    '' 
    '' ASSUMPTIONS:    SB holds the URL, ending in XML= and the request XML
    '' EFFECTS:        sets IsError and TransactionErrorMessage on failure
    ''------------------------------------------------------------------------
    Friend Sub SendRequest(ByVal TransactionDetails As RequestContext)

        Dim Request As String = TransactionDetails.SB.ToString()
        Dim XMLStart As Integer = Request.IndexOf("XML=") + 4
        Dim Answer As String

        Try

            Dim Handler As New HttpClientHandler

            ' Go through the Proxy Server if one is Enabled
            If ProxyValues.ProxyEnabled Then

                ' Its port when one is set
                Dim Proxy As WebProxy = If(ProxyValues.ProxyPort > 0, _
                                           New WebProxy(ProxyValues.ProxyAddress, ProxyValues.ProxyPort), _
                                           New WebProxy(ProxyValues.ProxyAddress))

                If ProxyValues.ProxyID <> "" Then Proxy.Credentials = New NetworkCredential(ProxyValues.ProxyID, ProxyValues.ProxyPassword, ProxyValues.ProxyDomain)

                Handler.Proxy = Proxy
                Handler.UseProxy = True

            End If

            Using Client As New HttpClient(Handler)

                Client.Timeout = TimeSpan.FromMilliseconds(TimeOutValue)

                ' Escape the XML so that it reaches USPS intact
                Answer = Client.GetStringAsync(Request.Substring(0, XMLStart) & _
                                               Uri.EscapeDataString(Request.Substring(XMLStart))).GetAwaiter().GetResult()

            End Using

        Catch ex As Exception

            TransactionDetails.IsError = True
            TransactionDetails.TransactionErrorMessage = "ERROR CONNECTING TO USPS"
            Return

        End Try

        Try

            TransactionDetails.XMLResponse.LoadXml(Answer)

        Catch ex As Exception

            TransactionDetails.IsError = True
            TransactionDetails.TransactionErrorMessage = "INVALID RESPONSE FROM USPS"

        End Try

    End Sub

    ''=======================================================================
    ''END MODULE: Utility
    ''=======================================================================
End Module
