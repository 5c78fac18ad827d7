Imports System.Xml

Friend Class ExpressMailClient

    '=====================================================================================================
    'PUBLIC DECLARTIONS
    '=====================================================================================================

    ''------------------------------------------------------------------------
    '' URL for Production and Testing USPS Shipping Request
    ''------------------------------------------------------------------------
    Private Const STR_ProductionURL As String = "http://production.shippingapis.com/ShippingAPI.dll?API=ExpressMailCommitment&XML="
    Private Const STR_TestingURL As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=ExpressMailCommitment&XML="

    '=====================================================================================================
    'FRIEND DECLARATIONS
    '=====================================================================================================

    Friend Sub New()
        ' No Private Initialization (Default)

    End Sub

    ''------------------------------------------------------------------------
    '' PROCEDURE:      HandleTransactionError
    '' DESCRIPTION:    Responsible for creating an error response from the transaction details
    '' 
    '' INPUT:          TransactionDetails as RequestContext
    '' RETURNS:        ExpressMailResponse as USPSTNTExpressResponse
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Private Sub HandleTransactionError(ByVal TransactionDetails As RequestContext, _
                                            ByRef ExpressMailResponse As USPSTNTExpressResponse)


        ' Create a new Response
        ExpressMailResponse = New USPSTNTExpressResponse

        ' Get the Error Message
        ExpressMailResponse.ErrorMessageValue = TransactionDetails.TransactionErrorMessage

    End Sub

    ''------------------------------------------------------------------------
    '' PROCEDURE:      ValidateZipCode
    '' DESCRIPTION:    Responsible for validating and scrubbing a zip code
    '' 
    '' INPUT:          ZipCode as String
    '' RETURNS:        Boolean
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Private Function ValidateZipCode(ByRef ZipCode As String) As Boolean

        ' Evalulate and Scrub out Dashes
        ' Note: String is Nothing, fail
        If IsNothing(ZipCode) Then Return False

        If HasPlusIn4Format(ZipCode) Then

            ZipCode = StripIn4Format(ZipCode)

        ElseIf HasDashIn4Format(ZipCode) Then

            ZipCode = StripIn4Format(ZipCode)

        ElseIf HasDotIn4Format(ZipCode) Then

            ZipCode = StripIn4Format(ZipCode)

        Else

            ' Test to see if Value is Numeric
            Return IsNumeric(ZipCode)

        End If

        ' Return True
        Return True

    End Function


    ''------------------------------------------------------------------------
    '' PROCEDURE:      CreateXMLPost
    '' DESCRIPTION:    Responsible for building the request sent to the USPS
    '' 
    '' INPUT:          TransactionDetails as RequestContext
    '' RETURNS:        N/A
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Private Sub CreateXMLPost(ByVal TransactionDetails As RequestContext, _
            ByRef OriginZip As String, _
            ByRef DestinationZip As String, _
            ByVal UserInfo As LicenseInfo, _
            ByVal IsTest As Boolean, _
            ByVal ShipDate As String)


        ' Determine Which URL To Post To
        If IsTest Then
            ' Add the Header to the XML Post
            TransactionDetails.SB.Append(STR_TestingURL)

        Else

            ' Add the Header to the XML Post
            TransactionDetails.SB.Append(STR_ProductionURL)

        End If


        ' Create the Root Node for Registration
        TransactionDetails.SB.Append("<ExpressMailCommitmentRequest USERID=""" & UserInfo.USPSUserID & """>" & ControlChars.CrLf)

        ' Add Origin Zip
        TransactionDetails.SB.Append("<OriginZIP>" & OriginZip & "</OriginZIP>")

        ' Add Destination Zip
        TransactionDetails.SB.Append("<DestinationZIP>" & DestinationZip & "</DestinationZIP>")

        ' Add Ship Date
        TransactionDetails.SB.Append("<Date>" & ShipDate & "</Date>")

        ' Push the End Node into the Quote Request
        TransactionDetails.SB.Append("</ExpressMailCommitmentRequest>")

    End Sub

    Private Function ValidateDateTime(ByRef strDate As String) As Boolean

        ' If Date is Nothing, set "" as default
        If IsNothing(strDate) Then strDate = ""


        ' Validate the Date if one was given
        If strDate <> "" Then

            Try

                ' Convert the given Date
                Dim CleanDate As Date = CDate(strDate)

                ' Format it Properly
                strDate = Format(CleanDate, "MM/dd/yyyy")

            Catch ex As Exception

                ' Return False
                Return False

            End Try

        End If

        Return True

    End Function

    ''------------------------------------------------------------------------
    '' PROCEDURE:      GetExpressCommitments
    '' DESCRIPTION:    Responsible for processing an Express Mail Commitment request
    '' 
    '' INPUT:          OriginZip, DestinationZip, ShipDate as String
    '' RETURNS:        ExpressMailResponse as USPSTNTExpressResponse
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Friend Function GetExpressCommitments(ByRef OriginZip As String, _
                                            ByRef DestinationZip As String, _
                                            ByVal ShipDate As String, _
                                            ByVal UserInfo As LicenseInfo, _
                                            ByVal IsLockedHash As LicenseValidator, _
                                            ByVal IsTest As Boolean) As USPSTNTExpressResponse

        ' Sets the Transaction Details
        Dim TransactionDetails As New RequestContext
        Dim ExpressMailResponse As USPSTNTExpressResponse

        ' Validate the Lock
        IsLockedHash.RefreshUnlockStatus()

        ' Check and Set Error
        If Not ValidateZipCode(OriginZip) Then

            ' Set the Error Code and the Error Description
            TransactionDetails.IsError = True
            TransactionDetails.TransactionErrorMessage = "INVALID ORIGIN ZIP CODE"

        ElseIf Not ValidateDateTime(ShipDate) Then

            ' Set the Error Code and the Error Description
            TransactionDetails.IsError = True
            TransactionDetails.TransactionErrorMessage = "INVALID SHIP DATE"

        ElseIf Not ValidateZipCode(DestinationZip) Then

            ' Set the Error Code and the Error Description
            TransactionDetails.IsError = True
            TransactionDetails.TransactionErrorMessage = "INVALID DESTINATION ZIP CODE"

        ElseIf Not UserInfo.ValidateUserId(TransactionDetails.TransactionErrorMessage) Then

            ' Set it to Error
            TransactionDetails.IsError = True

        ElseIf Not (IsLockedHash.IsDLLUnlocked) Then

            ' Set it to Error
            TransactionDetails.IsError = True

            ' Set the TransactionErrorMessage
            TransactionDetails.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"

        Else

            ' Build the XML Origin and Destination Information
            Call CreateXMLPost(TransactionDetails, _
                               OriginZip, _
                               DestinationZip, _
                               UserInfo, _
                               IsTest, _
                               ShipDate)


            ' Send the Request
            SendRequest(TransactionDetails)

            ' Parse the Error Response 
            ParseErrorResponse(TransactionDetails)

            ' Process the Commitment Response
            ProcessExpressCommitmentResponse(TransactionDetails, ExpressMailResponse)


        End If

        ' If there was an Error...
        If TransactionDetails.IsError Then

            ' Handle the Transaction Error
            HandleTransactionError(TransactionDetails, ExpressMailResponse)

            ' otherwise...
        Else

            ' Process Was Completed Successfully
            ExpressMailResponse.SuccessFlag = True

        End If

        ' Store the Request Document
        ExpressMailResponse.RequestDocValue = TransactionDetails.SB.ToString()
        ExpressMailResponse.ResponseDocValue = TransactionDetails.XMLResponse.OuterXml()

        Return ExpressMailResponse

    End Function

    ''------------------------------------------------------------------------
    '' PROCEDURE:      ProcessExpressCommitmentResponse
    '' DESCRIPTION:    Responsible for creating a response object from the USPS response
    '' 
    '' INPUT:          TransactionDetails as RequestContext
    '' RETURNS:        ExpressMailResponse as USPSTNTExpressResponse
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Private Sub ProcessExpressCommitmentResponse(ByVal TransactionDetails As RequestContext, _
                                                 ByRef ExpressMailResponse As USPSTNTExpressResponse)

        '' If there was no Error, we know we can process the request
        If Not (TransactionDetails.IsError) Then

            ' Generate a New Successful Response Object 
            ' Specific to the Type of transaction
            ExpressMailResponse = New USPSTNTExpressResponse()

            Try

                '' Get the Origin City, State and Zip
                If TransactionDetails.XMLResponse.SelectNodes("//ExpressMailCommitmentResponse/OriginCity").Count Then ExpressMailResponse.OriginCityValue = _
                    scrubText(TransactionDetails.XMLResponse.SelectSingleNode("//ExpressMailCommitmentResponse/OriginCity").InnerText())

                If TransactionDetails.XMLResponse.SelectNodes("//ExpressMailCommitmentResponse/OriginState").Count Then ExpressMailResponse.OriginStateValue = _
                    scrubText(TransactionDetails.XMLResponse.SelectSingleNode("//ExpressMailCommitmentResponse/OriginState").InnerText())

                If TransactionDetails.XMLResponse.SelectNodes("//ExpressMailCommitmentResponse/OriginZIP").Count Then ExpressMailResponse.OriginZipValue = _
                    scrubText(TransactionDetails.XMLResponse.SelectSingleNode("//ExpressMailCommitmentResponse/OriginZIP").InnerText())


                '' Get the Destination City, State and Zip
                If TransactionDetails.XMLResponse.SelectNodes("//ExpressMailCommitmentResponse/DestinationCity").Count Then ExpressMailResponse.DestinationCityValue = _
                    scrubText(TransactionDetails.XMLResponse.SelectSingleNode("//ExpressMailCommitmentResponse/DestinationCity").InnerText())

                If TransactionDetails.XMLResponse.SelectNodes("//ExpressMailCommitmentResponse/DestinationState").Count Then ExpressMailResponse.DestinationStateValue = _
                    scrubText(TransactionDetails.XMLResponse.SelectSingleNode("//ExpressMailCommitmentResponse/DestinationState").InnerText())

                If TransactionDetails.XMLResponse.SelectNodes("//ExpressMailCommitmentResponse/DestinationZIP").Count Then ExpressMailResponse.DestinationZipValue = _
                    scrubText(TransactionDetails.XMLResponse.SelectSingleNode("//ExpressMailCommitmentResponse/DestinationZIP").InnerText())


                ' Extract Date and Time
                If TransactionDetails.XMLResponse.SelectNodes("//ExpressMailCommitmentResponse/Date").Count Then ExpressMailResponse.ShipDateValue = _
                    TransactionDetails.XMLResponse.SelectSingleNode("//ExpressMailCommitmentResponse/Date").InnerText()

                If TransactionDetails.XMLResponse.SelectNodes("//ExpressMailCommitmentResponse/Time").Count Then ExpressMailResponse.TimeValue = _
                    TransactionDetails.XMLResponse.SelectSingleNode("//ExpressMailCommitmentResponse/Time").InnerText()


                ' Set a collection of commitment times
                Dim CommitNodes As XmlNodeList = TransactionDetails.XMLResponse.SelectNodes("//ExpressMailCommitmentResponse/Commitment")

                ' Define a new Commitment Node
                Dim CommitNode As XmlNode

                ' Define a new Commitment Time
                Dim CommitmentSequence As String

                ' Loop through the Collection 
                For Each CommitNode In CommitNodes

                    ' If Item Exists
                    If CommitNode.SelectNodes("./CommitmentSequence").Count() Then

                        ' Get the Commitment Time Sequence
                        CommitmentSequence = CommitNode.SelectSingleNode("./CommitmentSequence").InnerText().Trim().ToUpper()

                        Select Case CommitmentSequence

                            Case "A0110"
                                ' Next Day Delivery 10:00am
                                ExpressMailResponse.CommitmentTable.Add(USPSTNTExpressResponse.ExpressServices.NextDayBy10AM, ExtractCommitmentDetails(CommitNode))

                            Case "A0112"
                                ' Next Day Delivery 12:00pm
                                ExpressMailResponse.CommitmentTable.Add(USPSTNTExpressResponse.ExpressServices.NextDayBy12PM, ExtractCommitmentDetails(CommitNode))

                            Case "A0115"
                                ' Next Day Delivery 15:00pm
                                ExpressMailResponse.CommitmentTable.Add(USPSTNTExpressResponse.ExpressServices.NextDayBy3PM, ExtractCommitmentDetails(CommitNode))

                            Case "A0201"
                                ' Two Day Delivery
                                ExpressMailResponse.CommitmentTable.Add(USPSTNTExpressResponse.ExpressServices.TwoDays, ExtractCommitmentDetails(CommitNode))

                            Case "A0202"
                                ' Two Delivery Day Delivery
                                ExpressMailResponse.CommitmentTable.Add(USPSTNTExpressResponse.ExpressServices.TwoDeliveryDays, ExtractCommitmentDetails(CommitNode))


                        End Select

                    End If

                Next

            Catch ex As Exception

                ' Error Extracting Response
                TransactionDetails.IsError = True
                TransactionDetails.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"

            End Try
        End If


    End Sub

    ''------------------------------------------------------------------------
    '' PROCEDURE:      ExtractCommitmentDetails
    '' DESCRIPTION:    Responsible for creating a Commitment object from a Commitment node
    '' 
    '' INPUT:          ParentNode as XmlNode
    '' RETURNS:        Commitment
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Private Function ExtractCommitmentDetails(ByVal ParentNode As XmlNode) As Commitment


        ' Create a new Commitment Object
        Dim NewCommitment As New Commitment

        ' Get Commitment Time
        If ParentNode.SelectNodes("./CommitmentTime").Count() Then

            NewCommitment.CommitmentTime = ParentNode.SelectSingleNode("./CommitmentTime").InnerText().Trim().ToUpper()

        End If

        ' Get Commitment Sequence
        NewCommitment.CommitmentNumericValue = ParentNode.SelectSingleNode("./CommitmentSequence").InnerText().Trim().ToUpper()

        ' Get Commitment Name
        If ParentNode.SelectNodes("./CommitmentName").Count() Then

            NewCommitment.CommitmentText = ParentNode.SelectSingleNode("./CommitmentName").InnerText().Trim().ToUpper()

        End If


        ' Extract the address components and build new DropOffLocation Object from Attributes
        Dim Locations As XmlNodeList = ParentNode.SelectNodes("./Location")

        ' Resize the Locations
        If Locations.Count Then ReDim NewCommitment.DropOffLocations(Locations.Count - 1)

        ' Define a new Location (Reuseable throughout)
        Dim Location As XmlNode

        ' Loop Counter
        Dim LoopCounter As Integer


        ' Define a new DropOffLocation
        Dim NewLocation As DropOffLocation

        ' Add each Location to the List
        For LoopCounter = 0 To Locations.Count - 1

            ' Build New Object
            NewLocation = New DropOffLocation

            ' Set the Node
            Location = Locations.Item(LoopCounter)

            ' If Item Exists
            If Location.SelectNodes("./CutOff").Count() Then

                ' Set the Time
                NewLocation.CutOffTime = Location.SelectSingleNode("./CutOff").InnerText().Trim().ToUpper()

            End If

            ' If Item Exists
            If Location.SelectNodes("./Facility").Count() Then

                ' Get the Facility Name
                NewLocation.LocationFacilityName = scrubText(Location.SelectSingleNode("./Facility").InnerText().Trim().ToUpper())

            End If

            'If Item Exists
            If Location.SelectNodes("./Street").Count() Then

                ' Get the Street
                NewLocation.LocationFacilityStreetName = scrubText(Location.SelectSingleNode("./Street").InnerText().Trim().ToUpper())

            End If

            'If Item Exists
            If Location.SelectNodes("./City").Count() Then

                ' Get the City
                NewLocation.LocationFacilityCity = scrubText(Location.SelectSingleNode("./City").InnerText().Trim().ToUpper())

            End If

            'If Item Exists
            If Location.SelectNodes("./State").Count() Then

                ' Get the State
                NewLocation.LocationFacilityState = Location.SelectSingleNode("./State").InnerText().Trim().ToUpper()

            End If

            'If Item Exists
            If Location.SelectNodes("./Zip").Count() Then

                ' Get the Zip
                NewLocation.LocationFacilityZip = Location.SelectSingleNode("./Zip").InnerText().Trim().ToUpper()

            End If

            NewCommitment.DropOffLocations(LoopCounter) = NewLocation

        Next

        ' Mark the Commitment as Populated
        NewCommitment.IsPopulated = True

        Return NewCommitment

    End Function


    ''------------------------------------------------------------------------
    '' PROCEDURE:      ParseErrorResponse
    '' DESCRIPTION:    Responsible for extracting an error from the USPS response
    '' 
    '' INPUT:          TransactionDetails as RequestContext
    '' RETURNS:        N/A
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Private Sub ParseErrorResponse(ByVal TransactionDetails As RequestContext)

        '' if we have an ERROR node
        If (Not TransactionDetails.IsError) AndAlso (TransactionDetails.XMLResponse.SelectNodes("./Error").Count) Then

            '' Set IsError to True
            TransactionDetails.IsError = True

            '' if there is no description to add
            If TransactionDetails.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then

                TransactionDetails.TransactionErrorMessage() = "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE FOUND"

                ' otherwise...
            Else

                TransactionDetails.TransactionErrorMessage() = TransactionDetails.XMLResponse.SelectSingleNode("./Error/Description").InnerText()
                '' end if

            End If

            '' end if there is an error element
        End If
    End Sub
    '' END PROCEDURE: ParseErrorResponse


End Class
