Imports System.Xml
Imports System.Threading

''=======================================================================
''BEGIN CLASS: USPSTimeInTransitService
''=======================================================================
''PURPOSE: to provide the USPS Time in Transit functionality to developers
''=======================================================================
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class USPSTimeInTransitService


    '-----------------------------------------------------------------------
    '
    'PRIVATE DECLARATIONS
    '
    '-----------------------------------------------------------------------

    Dim UserData As New LicenseInfo

    ' Define Components
    Dim HashComponent As LicenseValidator
    Dim PriorityRequestProcessor As PriorityStandardClient
    Dim ExpressRequestProcessor As ExpressMailClient

    ' Define Version String
    Private VersionString As String

    Private Const TIT_SETTINGS_REG_LOC As String = "SOFTWARE\USPSTimeInTransitTool\Settings"

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' LICENSING RELATED CONSTANTS
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Const HASH_ADDITION_TEXT As String = "UExBQ0VIT0xERVI="
    Private Const PRIORITY As String = "PRIORITY"


    '-----------------------------------------------------------------------
    '
    'PUBLIC MEMBERS
    '
    '-----------------------------------------------------------------------

    ''BEGIN CONSTRUCTOR: USPSTimeInTransitService
    Public Sub New()

        ' Initialize Hash Component
        Me.HashComponent = New LicenseValidator(USPSTimeInTransitService.HASH_ADDITION_TEXT, _
                                         USPSTimeInTransitService.TIT_SETTINGS_REG_LOC)

        ' Initialize the Standard Processor
        Me.PriorityRequestProcessor = New PriorityStandardClient()

        ' Create a new Processor for Express Requests
        Me.ExpressRequestProcessor = New ExpressMailClient()

        ' Retrieve The Version Information
        Me.VersionString = GetAssemblyVersion()

    End Sub


    Public Function TimeInTransitPriorityMailRequest(ByVal OriginZip As String, _
                                        ByVal DestinationZip As String) As USPSTNTResponse

        ' Set it to Priority for Passing
        Return Me.PriorityRequestProcessor.GetTimeInTransit(USPSTimeInTransitService.PRIORITY, _
                                                         OriginZip, _
                                                         DestinationZip, _
                                                         Me.UserData, _
                                                         Me.HashComponent, _
                                                         False)
    End Function

    Public Function TimeInTransitStandardMailRequest(ByVal OriginZip As String, _
                                        ByVal DestinationZip As String) As USPSTNTResponse

        ' Do a Standard Time in Transit Request
        Return Me.PriorityRequestProcessor.GetTimeInTransit("", _
                                                         OriginZip, _
                                                         DestinationZip, _
                                                         Me.UserData, _
                                                         Me.HashComponent, _
                                                         False)
    End Function

    Public Function TimeInTransitExpressMailRequest(ByVal OriginZip As String, _
                                        ByVal DestinationZip As String, _
                                        Optional ByVal ShipDate As String = "") As USPSTNTExpressResponse

        ' Do an Express Time in Transit Request
        Return Me.ExpressRequestProcessor.GetExpressCommitments(OriginZip, _
                                                         DestinationZip, _
                                                         ShipDate, _
                                                         Me.UserData, _
                                                         Me.HashComponent, _
                                                         False)
    End Function

    Public ReadOnly Property [Version]() As String
        Get
            Return Me.VersionString
        End Get
    End Property


    ' Unlocks the Component
    Public Function UnlockComponent(ByVal Key As String) As Boolean
        Return Me.HashComponent.Unlock(Key)
    End Function

    ' Property to Get the Lock Status
    Public ReadOnly Property IsUnlocked() As Boolean
        Get
            Return Me.HashComponent.IsDLLUnlocked
        End Get
    End Property

    ' Retrieve and Assign Connection Timeout Values
    Public Property ConnectionTimeout() As Integer
        Get
            Return CInt(TimeOutValue / 1000)

        End Get
        Set(ByVal Value As Integer)

            ' If the Value is Nothing, Exit Property
            If IsNothing(Value) Then Exit Property

            If Value < 5 OrElse Value > 100 Then Exit Property

            TimeOutValue = (Value * 1000)
        End Set
    End Property

    Public Function PreDefinedTestRequestExpressMail1() As USPSTNTExpressResponse

        Return Me.ExpressRequestProcessor.GetExpressCommitments("207", _
                                                            "11210", _
                                                            "", _
                                                            Me.UserData, _
                                                            Me.HashComponent, _
                                                            True)

    End Function


    Public Function PreDefinedTestRequestExpressMail2() As USPSTNTExpressResponse

        Return Me.ExpressRequestProcessor.GetExpressCommitments("207", _
                                                        "11210", _
                                                        "5-aug-2004", _
                                                        Me.UserData, _
                                                        Me.HashComponent, _
                                                        True)

    End Function

    Public Function PreDefinedTestRequestStandardMail1() As USPSTNTResponse

        Return Me.PriorityRequestProcessor.GetTimeInTransit("", _
                                                          "4", _
                                                          "4", _
                                                          Me.UserData, _
                                                          Me.HashComponent, _
                                                          True)

    End Function


    Public Function PreDefinedTestRequestStandardMail2() As USPSTNTResponse

        Return Me.PriorityRequestProcessor.GetTimeInTransit("", _
                                                          "4", _
                                                          "600", _
                                                          Me.UserData, _
                                                          Me.HashComponent, _
                                                          True)

    End Function

    Public Function PreDefinedTestRequestPriorityMail1() As USPSTNTResponse

        Return Me.PriorityRequestProcessor.GetTimeInTransit(USPSTimeInTransitService.PRIORITY, _
                                                          "4", _
                                                          "4", _
                                                          Me.UserData, _
                                                          Me.HashComponent, _
                                                          True)

    End Function


    Public Function PreDefinedTestRequestPriorityMail2() As USPSTNTResponse

        Return Me.PriorityRequestProcessor.GetTimeInTransit(USPSTimeInTransitService.PRIORITY, _
                                                          "4", _
                                                          "5", _
                                                          Me.UserData, _
                                                          Me.HashComponent, _
                                                          True)

    End Function


    ''BEGIN PROPERTY: ProxyPort
    ''---------------------------------------------------------------------
    '' PURPOSE: to store the value of the proxy server port.  Leaving this
    ''blank means that no proxy port will  be set.
    ''---------------------------------------------------------------------
    ''END PROPERTY: ProxyPort
    Public Property ProxyPort() As Integer
        Get
            Return ProxyValues.ProxyPort
        End Get
        Set(ByVal Value As Integer)
            ProxyValues.ProxyPort = Value
        End Set
    End Property
    Public Property ProxyPassword() As String
        Get
            Return ProxyValues.ProxyPassword
        End Get
        Set(ByVal Value As String)
            ProxyValues.ProxyPassword = Value
        End Set
    End Property
    Public Property ProxyID() As String
        Get
            Return ProxyValues.ProxyID
        End Get
        Set(ByVal Value As String)
            ProxyValues.ProxyID = Value
        End Set
    End Property
    Public Property ProxyEnabled() As Boolean
        Get
            Return ProxyValues.ProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            ProxyValues.ProxyEnabled = Value
        End Set
    End Property
    Public Property ProxyDomain() As String
        Get
            Return ProxyValues.ProxyDomain
        End Get
        Set(ByVal Value As String)
            ProxyValues.ProxyDomain = Value
        End Set
    End Property
    ''BEGIN PROPERTY: ProxyAddress
    ''---------------------------------------------------------------------
    '' PURPOSE: to store the address of the proxy server
    ''---------------------------------------------------------------------
    ''END PROPERTY: ProxyAddress
    Public Property ProxyAddress() As String
        Get
            Return ProxyValues.ProxyAddress
        End Get
        Set(ByVal Value As String)
            ProxyValues.ProxyAddress = Value
        End Set
    End Property

    ''BEGIN PROPERTY: USPSUserID
    ''---------------------------------------------------------------------
    '' PURPOSE: to store the value of the USPS User ID that was given to the
    ''consumer by USPS upon registering.
    ''---------------------------------------------------------------------
    ''END PROPERTY: USPSUserID
    Public Property USPSUserID() As String
        Get
            Return UserData.USPSUserID
        End Get
        Set(ByVal Value As String)
            UserData.USPSUserID = Value
        End Set
    End Property

    ''=======================================================================
    ''END CLASS: USPSTimeInTransitService
    ''=======================================================================
End Class


''=======================================================================
''BEGIN CLASS: USPSTNTResponse
''=======================================================================
''PURPOSE: to store the parameters of the Time in Transit Response
''=======================================================================
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class USPSTNTResponse


    '-----------------------------------------------------------------------
    '
    'FRIEND DECLARATIONS
    '
    '-----------------------------------------------------------------------

    Friend OriginZipValue As String = ""
    Friend DestinationZipValue As String = ""
    Friend ErrorMessageValue As String = ""
    Friend AverageDaysValue As Integer = 0
    Friend SuccessFlag As Boolean = False
    Friend RequestDocValue As String = ""
    Friend ResponseDocValue As String = ""

    Public Sub New()
    End Sub

    ''=======================================================================
    ''BEGIN PROPERTY: ResponseXMLDoc
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the XML document received from USPS
    ''=======================================================================
    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            ' Return a String
            Return Me.ResponseDocValue
        End Get
    End Property

    ''=======================================================================
    ''BEGIN PROPERTY: RequestXMLDoc
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the request sent to USPS
    ''=======================================================================
    Public ReadOnly Property RequestXMLDoc() As String
        Get
            ' Return the String 
            Return Me.RequestDocValue
        End Get
    End Property

    ''=======================================================================
    ''BEGIN PROPERTY: TransactionSuccessful
    ''---------------------------------------------------------------------
    '' PURPOSE: to return whether the transaction succeeded
    ''=======================================================================
    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            'return the value of the setting
            Return Me.SuccessFlag
        End Get
    End Property

    '=======================================================================
    ''BEGIN PROPERTY: OriginZip
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the origin zip code
    ''=======================================================================
    Public ReadOnly Property OriginZip() As String
        Get
            'return the value of the setting
            Return Me.OriginZipValue
        End Get
    End Property

    '=======================================================================
    ''BEGIN PROPERTY: DestinationZip
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the destination zip code
    ''=======================================================================
    Public ReadOnly Property DestinationZip() As String
        Get
            'return the value of the setting
            Return Me.DestinationZipValue
        End Get
    End Property

    '=======================================================================
    ''BEGIN PROPERTY: AverageTimeInTransitDays
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the average number of days in transit
    ''=======================================================================
    Public ReadOnly Property AverageTimeInTransitDays() As Integer
        Get
            'return the value of the setting
            Return Me.AverageDaysValue
        End Get
    End Property

    '=======================================================================
    ''BEGIN PROPERTY: TransactionErrorMessage
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the error message of the transaction
    ''=======================================================================
    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            'return the value of the setting
            Return Me.ErrorMessageValue
        End Get
    End Property

    ''=======================================================================
    ''END CLASS: USPSTNTResponse
    ''=======================================================================
End Class


''=======================================================================
''BEGIN CLASS: USPSTNTExpressResponse
''=======================================================================
''PURPOSE: to store the parameters of the Express Time in Transit Response
''=======================================================================
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class USPSTNTExpressResponse

    Public Enum ExpressServices
        NextDayBy10AM = 0
        NextDayBy12PM = 1
        NextDayBy3PM = 2
        TwoDays = 3
        TwoDeliveryDays = 4
    End Enum


    '-----------------------------------------------------------------------
    '
    'FRIEND DECLARATIONS
    '
    '-----------------------------------------------------------------------

    Friend OriginZipValue As String = ""
    Friend DestinationZipValue As String = ""
    Friend ErrorMessageValue As String = ""
    Friend SuccessFlag As Boolean = False
    Friend OriginCityValue As String = ""
    Friend OriginStateValue As String = ""
    Friend DestinationCityValue As String = ""
    Friend DestinationStateValue As String = ""
    Friend CommitmentTable As New Collections.Hashtable

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Specific to Express Mail Requests
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend ShipDateValue As String = ""
    Friend TimeValue As String = ""

    ' Store the Requested XML document 
    Friend RequestDocValue As String = ""

    ' Store the Response XML Document
    Friend ResponseDocValue As String = ""

    Public Sub New()
        ' All done by initialization
    End Sub

    ''=======================================================================
    ''BEGIN PROPERTY: ResponseXMLDoc
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the XML document received from USPS
    ''=======================================================================
    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            ' Return a String
            Return Me.ResponseDocValue
        End Get
    End Property

    ''=======================================================================
    ''BEGIN PROPERTY: RequestXMLDoc
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the request sent to USPS
    ''=======================================================================
    Public ReadOnly Property RequestXMLDoc() As String
        Get
            ' Return the String 
            Return Me.RequestDocValue
        End Get
    End Property

    ''------------------------------------------------------------------------
    '' Specific for Express Mail
    ''------------------------------------------------------------------------
    Public ReadOnly Property Time() As String
        Get
            Return Me.TimeValue
        End Get
    End Property


    Public ReadOnly Property ShipDate() As String
        Get
            Return Me.ShipDateValue
        End Get
    End Property

    Public ReadOnly Property OriginState() As String
        Get
            Return Me.OriginStateValue
        End Get
    End Property

    Public ReadOnly Property DestinationState() As String
        Get
            Return Me.DestinationStateValue
        End Get
    End Property

    ' Predefined Services for easy access ************************************
    Public ReadOnly Property TimeInTransitServiceEnumerator() As IDictionaryEnumerator
        Get
            Return Me.CommitmentTable.GetEnumerator()

        End Get
    End Property

    ' Predefined Services for easy access ************************************
    Default Public ReadOnly Property TimeInTransitServiceDetails(ByVal Service As ExpressServices) As Commitment

        Get
            Try
                ' If it is in the Collection, Return it
                If Me.CommitmentTable.ContainsKey(Service) Then
                    Return CType(Me.CommitmentTable(Service), Commitment)

                Else
                    ' Create a new Object to Return Back, Setting Default Values
                    Return New Commitment

                End If

            Catch ex As Exception
                Return New Commitment

            End Try

        End Get

    End Property

    Public ReadOnly Property DestinationCity() As String
        Get
            Return Me.DestinationCityValue
        End Get
    End Property

    Public ReadOnly Property OriginCity() As String
        Get
            Return Me.OriginCityValue
        End Get
    End Property

    ''=======================================================================
    ''BEGIN PROPERTY: TransactionSuccessful
    ''---------------------------------------------------------------------
    '' PURPOSE: to return whether the transaction succeeded
    ''=======================================================================
    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            'return the value of the setting
            Return Me.SuccessFlag
        End Get
    End Property

    '=======================================================================
    ''BEGIN PROPERTY: OriginZip
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the origin zip code
    ''=======================================================================
    Public ReadOnly Property OriginZip() As String
        Get
            'return the value of the setting
            Return Me.OriginZipValue
        End Get
    End Property

    '=======================================================================
    ''BEGIN PROPERTY: DestinationZip
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the destination zip code
    ''=======================================================================
    Public ReadOnly Property DestinationZip() As String
        Get
            'return the value of the setting
            Return Me.DestinationZipValue
        End Get
    End Property


    '=======================================================================
    ''BEGIN PROPERTY: TransactionErrorMessage
    ''---------------------------------------------------------------------
    '' PURPOSE: 	to return the error message of the transaction
    ''=======================================================================
    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            'return the value of the setting
            Return Me.ErrorMessageValue
        End Get
    End Property

    ''=======================================================================
    ''END CLASS: USPSTNTExpressResponse
    ''=======================================================================
End Class
