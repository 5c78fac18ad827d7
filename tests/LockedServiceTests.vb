Imports USPSTimeInTransitTool
Imports Xunit

' The service as a caller gets it: no key, so no request goes out.
Public Class LockedServiceTests

    <Fact>
    Public Sub RequestsWithoutKeyAreRefused()
        Dim Service As New USPSTimeInTransitService With {.USPSUserID = "TESTUSER"}

        ' A made-up key is refused: UnlockComponent returns False and IsUnlocked stays False.
        Assert.False(Service.UnlockComponent("MADEUP_KEY"))
        Assert.False(Service.IsUnlocked)
        ' All three request kinds refuse with the same message while locked, and an Express
        ' refusal also reports TransactionSuccessful as False.
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", Service.TimeInTransitPriorityMailRequest("10001", "94105").TransactionErrorMessage)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", Service.TimeInTransitStandardMailRequest("10001", "94105").TransactionErrorMessage)
        Dim Express As USPSTNTExpressResponse = Service.TimeInTransitExpressMailRequest("10001", "94105")
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", Express.TransactionErrorMessage)
        Assert.False(Express.TransactionSuccessful)
    End Sub

    <Fact>
    Public Sub InputIsCheckedBeforeTheLicence()
        Dim Service As New USPSTimeInTransitService

        ' These messages come from a locked service, so the user ID, ZIP codes and ship date are
        ' checked before the licence, and a missing user ID is reported first.
        Assert.Equal("INVALID USPS USER ID IN LICENSE OBJECT", Service.TimeInTransitPriorityMailRequest("10001", "94105").TransactionErrorMessage)
        Service.USPSUserID = "TESTUSER"
        Assert.Equal("INVALID ORIGIN ZIP CODE", Service.TimeInTransitStandardMailRequest("ABCDE", "94105").TransactionErrorMessage)
        Assert.Equal("INVALID ORIGIN ZIP CODE", Service.TimeInTransitExpressMailRequest("", "94105").TransactionErrorMessage)
        Assert.Equal("INVALID DESTINATION ZIP CODE", Service.TimeInTransitPriorityMailRequest("10001", "94I05").TransactionErrorMessage)
        ' 31 February does not exist, so the date is refused even though its form is readable.
        Assert.Equal("INVALID SHIP DATE", Service.TimeInTransitExpressMailRequest("10001", "94105", "31-feb-2024").TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub ConnectionTimeoutKeepsItsValueOutsideFiveToHundred()
        Dim Service As New USPSTimeInTransitService With {.ConnectionTimeout = 20}

        ' 4 and 101 each fall outside 5 to 100 and are ignored, so the 20 set first is kept.
        Service.ConnectionTimeout = 4
        Service.ConnectionTimeout = 101
        Assert.Equal(20, Service.ConnectionTimeout)
    End Sub

End Class
