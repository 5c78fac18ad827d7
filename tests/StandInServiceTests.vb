Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports USPSTimeInTransitTool
Imports Xunit

' The proxy settings and timeout are shared by every service object, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Requests that reach the stand-in in stubs/ through the library's proxy settings.
Public Class StandInServiceTests

    Private Shared ReadOnly StandInPort As Integer = StartStandIn()

    Private Shared Function StartStandIn() As Integer
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint once the
        ' listener has started.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        ' Serve never returns, so the thread is made a background one that does not keep the test
        ' process alive.
        Dim Server As New Thread(Sub() USPSWebToolsStub.USPSWebToolsStub.Serve(Listener)) With {.IsBackground = True}
        Server.Start()
        Return CType(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    ' Begins behind the licence check: leaves the LicenseValidator as a successful Unlock does.
    Private Shared Function UnlockedService() As USPSTimeInTransitService
        Dim Service As New USPSTimeInTransitService With {.USPSUserID = "TESTUSER", .ProxyEnabled = True, .ProxyAddress = "127.0.0.1", .ProxyPort = StandInPort}
        Dim Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' These private field names are looked up as strings; if one is renamed, GetField returns
        ' Nothing and the test fails with a NullReferenceException rather than a clear message.
        Dim Validator As Object = GetType(USPSTimeInTransitService).GetField("HashComponent", Hidden).GetValue(Service)
        Validator.GetType().GetField("IsHashValid", Hidden).SetValue(Validator, False)
        Validator.GetType().GetField("IsHashCryptoInitialized", Hidden).SetValue(Validator, True)
        Return Service
    End Function

    Private Shared Function Days(ByVal Response As USPSTNTResponse) As Integer
        Dim Answer As New XmlDocument
        Answer.LoadXml(Response.ResponseXMLDoc)
        Return CInt(Answer.SelectSingleNode("//Days").InnerText)
    End Function

    <Fact>
    Public Sub PriorityAndStandardMailDays()
        Dim Service As USPSTimeInTransitService = UnlockedService()

        For Each Response As USPSTNTResponse In {Service.TimeInTransitPriorityMailRequest("10001", "94105"), Service.TimeInTransitStandardMailRequest("10001", "94105")}
            Assert.True(Response.TransactionSuccessful, Response.TransactionErrorMessage)
            Assert.Equal(Days(Response), Response.AverageTimeInTransitDays)
            Assert.Equal("10001", Response.OriginZip)
            Assert.Equal("94105", Response.DestinationZip)
            Assert.Contains("<OriginZIP>10001</OriginZIP><DestinationZIP>94105</DestinationZIP>", Response.RequestXMLDoc)
        Next
        Assert.StartsWith("http://production.shippingapis.com/ShippingAPI.dll?API=StandardB&XML=<StandardBRequest USERID=""TESTUSER"">", Service.TimeInTransitStandardMailRequest("10001", "94105").RequestXMLDoc)
    End Sub

    <Theory>
    <InlineData("10001+1234")>
    <InlineData("10001-1234")>
    <InlineData("10001.1234")>
    Public Sub ZipPlusFourGoesOutAsFiveDigits(ByVal Zip As String)
        Dim Response As USPSTNTResponse = UnlockedService().TimeInTransitPriorityMailRequest(Zip, "94105")

        Assert.True(Response.TransactionSuccessful, Response.TransactionErrorMessage)
        Assert.Equal("10001", Response.OriginZip)
        Assert.Contains("<OriginZIP>10001</OriginZIP>", Response.RequestXMLDoc)
    End Sub

    <Fact>
    Public Sub ExpressMailCommitmentsAndDropOffLocations()
        Dim Response As USPSTNTExpressResponse = UnlockedService().TimeInTransitExpressMailRequest("10001", "10002", "12/20/2026")

        Assert.True(Response.TransactionSuccessful, Response.TransactionErrorMessage)
        Assert.Equal("NEW YORK", Response.OriginCity)
        Assert.Equal("NY", Response.DestinationState)
        Assert.Equal("12/20/2026", Response.ShipDate)
        Dim NextDay As Commitment = Response(USPSTNTExpressResponse.ExpressServices.NextDayBy10AM)
        Assert.True(NextDay.IsPopulated)
        Assert.Equal("A0110", NextDay.CommitmentNumericValue)
        Assert.Equal("10:00 AM", NextDay.CommitmentTime)
        Assert.Equal("3:00 PM", NextDay.DropOffLocations(0).CutOffTime)
        Assert.Equal("NEW YORK MAIN POST OFFICE", NextDay.DropOffLocations(0).LocationFacilityName)
        Assert.Equal("10001", NextDay.DropOffLocations(0).LocationFacilityZip)
        ' None of those three commitments fills TwoDays, so it stays unpopulated.
        Assert.False(Response(USPSTNTExpressResponse.ExpressServices.TwoDays).IsPopulated)
    End Sub

    <Fact>
    Public Sub PredefinedTestRequestsGoToTheTestAddress()
        Dim Service As USPSTimeInTransitService = UnlockedService()

        For Each Response As USPSTNTResponse In {Service.PreDefinedTestRequestPriorityMail1(), Service.PreDefinedTestRequestPriorityMail2(),
                                                  Service.PreDefinedTestRequestStandardMail1(), Service.PreDefinedTestRequestStandardMail2()}
            Assert.True(Response.TransactionSuccessful, Response.TransactionErrorMessage)
            Assert.StartsWith("http://testing.shippingapis.com/ShippingAPITest.dll", Response.RequestXMLDoc)
        Next
        For Each Response As USPSTNTExpressResponse In {Service.PreDefinedTestRequestExpressMail1(), Service.PreDefinedTestRequestExpressMail2()}
            Assert.True(Response.TransactionSuccessful, Response.TransactionErrorMessage)
            Assert.StartsWith("http://testing.shippingapis.com/ShippingAPITest.dll", Response.RequestXMLDoc)
            Assert.True(Response(USPSTNTExpressResponse.ExpressServices.TwoDays).IsPopulated)
        Next
        Assert.Equal("08/05/2004", Service.PreDefinedTestRequestExpressMail2().ShipDate)
    End Sub

    <Fact>
    Public Sub ServerErrorsAndConnectionFailuresBecomeErrorResponses()
        Dim Service As USPSTimeInTransitService = UnlockedService()

        Dim Refused As USPSTNTResponse = Service.TimeInTransitStandardMailRequest("123456", "94105")
        Assert.False(Refused.TransactionSuccessful)
        Assert.Equal("Invalid ZIP Code: 123456", Refused.TransactionErrorMessage)
        Assert.Contains("<Error>", Refused.ResponseXMLDoc)

        ' Starting and then stopping a listener yields a port that nothing listens on, so the
        ' connection is refused and the library reports ERROR CONNECTING TO USPS.
        Dim Closed As New TcpListener(IPAddress.Loopback, 0)
        Closed.Start()
        ' The proxy settings are shared, but each UnlockedService call sets ProxyPort again, so
        ' later tests are not sent to this closed port.
        Service.ProxyPort = CType(Closed.LocalEndpoint, IPEndPoint).Port
        Closed.Stop()
        Dim Unreached As USPSTNTExpressResponse = Service.TimeInTransitExpressMailRequest("10001", "10002")
        Assert.False(Unreached.TransactionSuccessful)
        Assert.Equal("ERROR CONNECTING TO USPS", Unreached.TransactionErrorMessage)
    End Sub

End Class
