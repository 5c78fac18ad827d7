' Example caller: asks for the Priority, Standard and Express Mail times between two ZIP codes.
' Arguments: USERID ORIGINZIP DESTINATIONZIP [SHIPDATE] [UNLOCKKEY] [PROXYADDRESS:PORT]
Imports USPSTimeInTransitTool

Module Program

    Sub Main(ByVal Args() As String)
        ' The user ID and the two ZIP codes are required, and the later arguments are read by
        ' position, so a key at Args(4) needs some value, even an empty one, at Args(3).
        If Args.Length < 3 Then
            Console.WriteLine("Arguments: USERID ORIGINZIP DESTINATIONZIP [SHIPDATE] [UNLOCKKEY] [PROXYADDRESS:PORT]")
            Return
        End If

        Dim Service As New USPSTimeInTransitService With {.USPSUserID = Args(0)}
        ' The result of UnlockComponent is not checked: a rejected key leaves the service locked,
        ' and each request below then comes back unsuccessful with the message DLL HAS NOT BEEN
        ' UNLOCKED.
        If Args.Length > 4 Then Service.UnlockComponent(Args(4))
        If Args.Length > 5 Then
            Service.ProxyEnabled = True
            Service.ProxyAddress = Args(5).Split(":"c)(0)
            Service.ProxyPort = CInt(Args(5).Split(":"c)(1))
        End If

        ' Both requests run while the array is built, so both answers arrive before anything is
        ' printed; each pair keeps the label that is shown with its answer.
        For Each Request As KeyValuePair(Of String, USPSTNTResponse) In {
                New KeyValuePair(Of String, USPSTNTResponse)("Priority Mail", Service.TimeInTransitPriorityMailRequest(Args(1), Args(2))),
                New KeyValuePair(Of String, USPSTNTResponse)("Standard Mail", Service.TimeInTransitStandardMailRequest(Args(1), Args(2)))}
            If Request.Value.TransactionSuccessful Then
                Console.WriteLine(Request.Key & ": " & Request.Value.AverageTimeInTransitDays & " days")
            Else
                Console.WriteLine(Request.Key & ": failed, " & Request.Value.TransactionErrorMessage)
            End If
        Next

        ' When no ship date is given, an empty string is passed in its place.
        Dim Express As USPSTNTExpressResponse = Service.TimeInTransitExpressMailRequest(Args(1), Args(2), If(Args.Length > 3, Args(3), ""))
        If Not Express.TransactionSuccessful Then
            Console.WriteLine("Express Mail: failed, " & Express.TransactionErrorMessage)
            Return
        End If
        Console.WriteLine("Express Mail from " & Express.OriginCity & ", " & Express.OriginState & " to " & Express.DestinationCity & ", " & Express.DestinationState & " on " & Express.ShipDate)
        ' Every member of ExpressServices is tried in turn and the indexer gives a Commitment for
        ' each, so only the services present in the answer get printed.
        For Each ServiceName As USPSTNTExpressResponse.ExpressServices In [Enum].GetValues(GetType(USPSTNTExpressResponse.ExpressServices))
            Dim Promise As Commitment = Express(ServiceName)
            If Not Promise.IsPopulated Then Continue For
            Console.WriteLine("  " & ServiceName.ToString() & ": " & Promise.CommitmentText & " by " & Promise.CommitmentTime)
            For Each Location As DropOffLocation In Promise.DropOffLocations
                Console.WriteLine("    drop off by " & Location.CutOffTime & " at " & Location.LocationFacilityName & ", " & Location.LocationFacilityStreetName & ", " &
                                  Location.LocationFacilityCity & ", " & Location.LocationFacilityState & " " & Location.LocationFacilityZip)
            Next
        Next
    End Sub

End Module
