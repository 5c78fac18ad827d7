''' <summary>
''' Stores a USPS user ID, trimmed when set, and ValidateUserId reports whether it is non-empty
''' after scrubbing, setting an error message otherwise.
''' </summary>
Friend Class LicenseInfo

    ' The USPS User ID
    Private UserIdValue As String = ""

    ' Validates the USPS User ID
    Friend Function ValidateUserId(ByRef ErrorMessage As String) As Boolean

        ' Scrub the User ID
        StripSpecialChars(UserIdValue)

        If UserIdValue = "" Then
            ErrorMessage = "INVALID USPS USER ID IN LICENSE OBJECT"
        Else
            Return True
        End If

        ' Reached only for an empty ID, after ErrorMessage is set.
        Return False

    End Function

    Public Property USPSUserID() As String
        Get
            Return UserIdValue
        End Get
        Set(ByVal Value As String)
            ' Nothing is ignored and the earlier ID is kept, while an all-space ID trims to "" and
            ' then fails validation.
            If Not IsNothing(Value) Then
                UserIdValue = Value.Trim()
            End If
        End Set
    End Property

End Class
