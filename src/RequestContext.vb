Imports System.Xml
Imports System.Text

''=======================================================================
''BEGIN CLASS: RequestContext
''=======================================================================
''PURPOSE: to carry one request to USPS: its URL and XML, the answer
''received and any error found on the way
''=======================================================================
Friend Class RequestContext

    ' The Request URL and its XML
    Friend SB As New StringBuilder

    ' Error Indicator
    Friend IsError As Boolean = False

    ' The Response Received from USPS
    Friend XMLResponse As New XmlDocument

    Private ErrorMessageValue As String = ""

    Friend Property TransactionErrorMessage() As String
        Get
            Return Me.ErrorMessageValue
        End Get
        Set(ByVal Value As String)
            Me.ErrorMessageValue = Value
        End Set
    End Property

    ''=======================================================================
    ''END CLASS: RequestContext
    ''=======================================================================
End Class
