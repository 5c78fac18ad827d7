Imports System.Xml

Friend Class PriorityStandardClient

    '=====================================================================================================
    'PUBLIC DECLARTIONS
    '=====================================================================================================

    Private Const STR_ServiceName As String = "USPS TIME-IN-TRANSIT SERVICE"

    ''------------------------------------------------------------------------
    '' URL for Testing and Production USPS Shipping Request
    ''------------------------------------------------------------------------
    Private Const STR_TestingURL As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=PriorityMail&XML="
    Private Const STR_ProductionURL As String = "http://production.shippingapis.com/ShippingAPI.dll?API=PriorityMail&XML="

    Private Const STR_StandardMailTestURL As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=StandardB&XML="
    Private Const STR_StandardMailProductionURL As String = "http://production.shippingapis.com/ShippingAPI.dll?API=StandardB&XML="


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
    '' RETURNS:        DeliveryResponse as USPSTNTResponse
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Private Sub HandleTransactionError(ByVal TransactionDetails As RequestContext, _
                                        ByRef DeliveryResponse As USPSTNTResponse)


        ' Create a new Response
        DeliveryResponse = New USPSTNTResponse

        ' Get the Error Message
        DeliveryResponse.ErrorMessageValue = TransactionDetails.TransactionErrorMessage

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

        StripSpecialChars(ZipCode)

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
            ByRef MailClass As String, _
            ByRef OriginZip As String, _
            ByRef DestinationZip As String, _
            ByRef RequestType As String, _
            ByVal UserInfo As LicenseInfo, _
            ByVal IsTest As Boolean)

        Select Case MailClass

            Case "PRIORITY"

                ' Determine Which URL To Post To
                If IsTest Then
                    ' Add the Header to the XML Post
                    TransactionDetails.SB.Append(STR_TestingURL)

                Else

                    ' Add the Header to the XML Post
                    TransactionDetails.SB.Append(STR_ProductionURL)

                End If

                ' Create the Root Node for Registration
                TransactionDetails.SB.Append("<PriorityMailRequest USERID=""" & UserInfo.USPSUserID & """>" & ControlChars.CrLf)

                ' Add Origin Zip
                TransactionDetails.SB.Append("<OriginZIP>" & OriginZip & "</OriginZIP>")

                ' Add Destination Zip
                TransactionDetails.SB.Append("<DestinationZIP>" & DestinationZip & "</DestinationZIP>")

                ' Push the End Node into the Quote Request
                TransactionDetails.SB.Append("</PriorityMailRequest>")

                ' Define the Expected Response Type
                RequestType = "PriorityMailResponse"

            Case Else

                ' Determine Which URL To Post To
                If IsTest Then
                    ' Add the Header to the XML Post
                    TransactionDetails.SB.Append(STR_StandardMailTestURL)

                Else

                    ' Add the Header to the XML Post
                    TransactionDetails.SB.Append(STR_StandardMailProductionURL)

                End If

                ' Create the Root Node for Registration
                TransactionDetails.SB.Append("<StandardBRequest USERID=""" & UserInfo.USPSUserID & """>" & ControlChars.CrLf)

                ' Add Origin Zip
                TransactionDetails.SB.Append("<OriginZIP>" & OriginZip & "</OriginZIP>")

                ' Add Destination Zip
                TransactionDetails.SB.Append("<DestinationZIP>" & DestinationZip & "</DestinationZIP>")

                ' Push the End Node into the Quote Request
                TransactionDetails.SB.Append("</StandardBRequest>")

                ' Define the Expected Response Type
                RequestType = "StandardBResponse"

        End Select

    End Sub

    ''------------------------------------------------------------------------
    '' PROCEDURE:      GetTimeInTransit
    '' DESCRIPTION:    Responsible for processing a Priority or Standard Mail request
    '' 
    '' INPUT:          MailType, OriginZip, DestinationZip as String
    '' RETURNS:        DeliveryResponse as USPSTNTResponse
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Friend Function GetTimeInTransit(ByVal MailType As String, _
                                    ByRef OriginZip As String, _
                                    ByRef DestinationZip As String, _
                                    ByVal UserInfo As LicenseInfo, _
                                    ByVal IsLockedHash As LicenseValidator, _
                                    ByVal IsTest As Boolean) As USPSTNTResponse

        ' Sets the Transaction Details
        Dim TransactionDetails As New RequestContext
        Dim DeliveryResponse As USPSTNTResponse
        Dim DeliveryType As String = ""

        ' Validate the Lock
        IsLockedHash.RefreshUnlockStatus()

        ' Check and Set Error
        If Not ValidateZipCode(OriginZip) Then

            ' Set the Error Code and the Error Description
            TransactionDetails.IsError = True
            TransactionDetails.TransactionErrorMessage = "INVALID ORIGIN ZIP CODE"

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
                               MailType, _
                               OriginZip, _
                               DestinationZip, _
                               DeliveryType, _
                               UserInfo, _
                               IsTest)

            ' Send the Request
            SendRequest(TransactionDetails)

            ' Parse the Error Response 
            ParseErrorResponse(TransactionDetails)

            ' Process the Delivery Response
            ProcessDeliveryMailResponse(TransactionDetails, _
                             DeliveryType, _
                             DeliveryResponse)


        End If

        ' If there was an Error...
        If TransactionDetails.IsError Then

            ' Handle the Transaction Error
            HandleTransactionError(TransactionDetails, _
                                    DeliveryResponse)

            ' otherwise...
        Else

            ' Process Was Completed Successfully
            DeliveryResponse.OriginZipValue = OriginZip
            DeliveryResponse.DestinationZipValue = DestinationZip
            DeliveryResponse.SuccessFlag = True

        End If

        ' Add the Request Document
        DeliveryResponse.RequestDocValue = TransactionDetails.SB.ToString()
        DeliveryResponse.ResponseDocValue = TransactionDetails.XMLResponse.OuterXml()

        Return DeliveryResponse

    End Function

    ''------------------------------------------------------------------------
    '' PROCEDURE:      ProcessDeliveryMailResponse
    '' DESCRIPTION:    Responsible for creating a response object from the USPS response
    '' 
    '' INPUT:          TransactionDetails as RequestContext
    '' RETURNS:        DeliveryResponse as USPSTNTResponse
    '' 
    '' ASSUMPTIONS:    none
    '' EFFECTS:        none
    ''------------------------------------------------------------------------
    Private Sub ProcessDeliveryMailResponse(ByVal TransactionDetails As RequestContext, _
                                            ByRef DeliveryType As String, _
                                               ByRef DeliveryResponse As USPSTNTResponse)

        ' If there was no Error, we know we can process the request
        If Not (TransactionDetails.IsError) Then

            ' Generate a New Successful Response Object
            DeliveryResponse = New USPSTNTResponse()

            Try

                ' returns the Average Time for the Mail Class
                If TransactionDetails.XMLResponse.SelectNodes("//" & _
                                                              DeliveryType & _
                                                              "/Days").Count() = 0 Then
                    TransactionDetails.IsError = True
                    TransactionDetails.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"
                    Return

                End If

                DeliveryResponse.AverageDaysValue = CInt(TransactionDetails.XMLResponse.SelectSingleNode("//" & DeliveryType & "/Days").InnerText)

            Catch ex As Exception

                ' Set Error Information
                TransactionDetails.IsError = True
                TransactionDetails.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"

            End Try

        End If
    End Sub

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
