' STAND-IN for the postal service's web API (its production and testing
' ShippingAPI addresses), which can't be reached from here. Not the real
' server: it answers the three APIs the library sends (PriorityMail,
' StandardB, ExpressMailCommitment), working each answer out from the
' request, on 127.0.0.1 at the port given on the command line. The library
' reaches it through its proxy settings, so the request line carries the
' whole URL.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Public Module USPSWebToolsStub

    ' Per first digit of a ZIP: a city and state of that region
    Private ReadOnly Cities() As String = {"BOSTON", "NEW YORK", "WASHINGTON", "ATLANTA", "COLUMBUS", "MINNEAPOLIS", "CHICAGO", "DALLAS", "DENVER", "SAN FRANCISCO"}
    Private ReadOnly States() As String = {"MA", "NY", "DC", "GA", "OH", "MN", "IL", "TX", "CO", "CA"}

    Sub Main(ByVal Args() As String)
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Console.WriteLine("USPS web API stand-in listening on 127.0.0.1:" & Args(0))
        Serve(Listener)
    End Sub

    ' Answers one connection at a time, for as long as the process runs
    Public Sub Serve(ByVal Listener As TcpListener)
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                Try
                    Dim Reader As New StreamReader(Stream, Encoding.ASCII)
                    Dim RequestLine As String = Reader.ReadLine()
                    Do While Reader.ReadLine() <> ""
                    Loop

                    Dim Body() As Byte = Encoding.UTF8.GetBytes(Reply(RequestLine.Split(" "c)(1)))
                    Dim Head As String = "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf & _
                                         "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
                    Stream.Write(Encoding.ASCII.GetBytes(Head))
                    Stream.Write(Body)
                Catch ex As Exception
                    Console.WriteLine("Bad request: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    ' Works out the answer to the URL of a request
    Private Function Reply(ByVal Url As String) As String
        Dim Query As New Dictionary(Of String, String)
        For Each Pair As String In Url.Substring(Url.IndexOf("?"c) + 1).Split("&"c)
            Dim Parts() As String = Pair.Split("="c, 2)
            Query(Parts(0)) = If(Parts.Length = 2, Uri.UnescapeDataString(Parts(1)), "")
        Next

        Dim Api As String = If(Query.ContainsKey("API"), Query("API"), "")
        If Array.IndexOf({"PriorityMail", "StandardB", "ExpressMailCommitment"}, Api) < 0 Then Return ErrorXml(1, "API Authorization failure. " & Api & " is not a valid API name for this protocol.")

        Dim Request As New XmlDocument
        Try
            Request.LoadXml(Query("XML"))
        Catch ex As Exception
            Return ErrorXml(2, "Invalid XML Element Request.")
        End Try
        If Request.DocumentElement.Name <> Api & "Request" Then Return ErrorXml(2, "Invalid XML Element Request.")
        ' Any non-empty USERID is accepted here, whereas the real USPS Web Tools service refuses
        ' user IDs it has not registered.
        If Request.DocumentElement.GetAttribute("USERID") = "" Then Return ErrorXml(3, "Authorization failure.  Please check your USERID.")

        Dim Origin As String = Field(Request, "OriginZIP")
        Dim Destination As String = Field(Request, "DestinationZIP")
        For Each Zip As String In {Origin, Destination}
            If Not Regex.IsMatch(Zip, "^\d{1,5}$") Then Return ErrorXml(4, "Invalid ZIP Code: " & Zip)
        Next

        ' Distance between the two ZIPs' sectional centers
        Dim Gap As Integer = Math.Abs(Prefix(Origin, 3) - Prefix(Destination, 3))
        ' The day counts come from the gap between the three-digit ZIP prefixes, not from postal
        ' delivery data as on the real service; for 10001 to 94105 the gap is 941 - 100 = 841,
        ' which gives 3 days for Priority Mail and 5 for Standard Mail.
        Dim PriorityDays As Integer = If(Gap = 0, 1, If(Gap < 100, 2, 3))

        Select Case Api
            Case "PriorityMail"
                Return (<PriorityMailResponse><OriginZip><%= Origin %></OriginZip><DestinationZip><%= Destination %></DestinationZip><Days><%= PriorityDays %></Days></PriorityMailResponse>).ToString()
            Case "StandardB"
                Return (<StandardBResponse><OriginZip><%= Origin %></OriginZip><DestinationZip><%= Destination %></DestinationZip><Days><%= PriorityDays + 2 %></Days></StandardBResponse>).ToString()
        End Select

        Dim ShipDate As Date = Date.Today
        If Field(Request, "Date") <> "" AndAlso Not Date.TryParse(Field(Request, "Date"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ShipDate) Then
            Return ErrorXml(5, "Invalid Date: " & Field(Request, "Date"))
        End If

        ' The services that the distance allows: sequence, name, time, cut-off
        Dim Services As String()()
        If Gap < 100 Then
            Services = {New String() {"A0110", "Next Day", "10:00 AM", "3:00 PM"}, New String() {"A0112", "Next Day", "12:00 PM", "4:00 PM"}, New String() {"A0115", "Next Day", "3:00 PM", "5:00 PM"}}
        ElseIf Gap < 400 Then
            Services = {New String() {"A0115", "Next Day", "3:00 PM", "2:00 PM"}, New String() {"A0201", "Second Day", "12:00 PM", "5:00 PM"}}
        Else
            Services = {New String() {"A0201", "Second Day", "3:00 PM", "5:00 PM"}, New String() {"A0202", "Second Delivery Day", "3:00 PM", "5:00 PM"}}
        End If

        Dim Region As Integer = Prefix(Origin, 1)
        ' Each commitment gets one made-up drop-off location built from the origin ZIP (a main
        ' post office in the region's city, with a street number derived from the ZIP), where the
        ' real service reports actual facilities.
        Return (<ExpressMailCommitmentResponse>
                    <OriginCity><%= Cities(Region) %></OriginCity>
                    <OriginState><%= States(Region) %></OriginState>
                    <OriginZIP><%= Origin %></OriginZIP>
                    <DestinationCity><%= Cities(Prefix(Destination, 1)) %></DestinationCity>
                    <DestinationState><%= States(Prefix(Destination, 1)) %></DestinationState>
                    <DestinationZIP><%= Destination %></DestinationZIP>
                    <Date><%= ShipDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) %></Date>
                    <Time><%= Date.Now.ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) %></Time>
                    <%= From Service In Services Select
                        <Commitment>
                            <CommitmentName><%= Service(1) %></CommitmentName>
                            <CommitmentTime><%= Service(2) %></CommitmentTime>
                            <CommitmentSequence><%= Service(0) %></CommitmentSequence>
                            <Location>
                                <CutOff><%= Service(3) %></CutOff>
                                <Facility><%= Cities(Region) %> MAIN POST OFFICE</Facility>
                                <Street><%= CInt(Origin) Mod 900 + 100 %> MAIN ST</Street>
                                <City><%= Cities(Region) %></City>
                                <State><%= States(Region) %></State>
                                <Zip><%= Origin.PadLeft(5, "0"c) %></Zip>
                            </Location>
                        </Commitment> %>
                </ExpressMailCommitmentResponse>).ToString()
    End Function

    ' The first digits of a ZIP written with five
    Private Function Prefix(ByVal Zip As String, ByVal Digits As Integer) As Integer
        Return CInt(Zip.PadLeft(5, "0"c).Substring(0, Digits))
    End Function

    Private Function Field(ByVal Request As XmlDocument, ByVal Name As String) As String
        Dim Node As XmlNode = Request.DocumentElement.SelectSingleNode(Name)
        Return If(Node Is Nothing, "", Node.InnerText.Trim())
    End Function

    Private Function ErrorXml(ByVal Number As Integer, ByVal Description As String) As String
        Return (<Error><Number><%= Number %></Number><Source>USPSWebToolsStub</Source><Description><%= Description %></Description></Error>).ToString()
    End Function

End Module
