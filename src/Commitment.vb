''=======================================================================
''BEGIN CLASS: Commitment
''=======================================================================
''PURPOSE: to store one Express Mail delivery commitment and the
''locations where the mail can be dropped off for it
''=======================================================================
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class Commitment

    Public CommitmentTime As String = ""
    Public CommitmentNumericValue As String = ""
    Public CommitmentText As String = ""
    Public DropOffLocations() As DropOffLocation = {}

    ' False when USPS gave no such commitment (default values)
    Public IsPopulated As Boolean = False

    ''=======================================================================
    ''END CLASS: Commitment
    ''=======================================================================
End Class


''=======================================================================
''BEGIN CLASS: DropOffLocation
''=======================================================================
''PURPOSE: to store a location and its cut-off time for a Commitment
''=======================================================================
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class DropOffLocation

    Public CutOffTime As String = ""
    Public LocationFacilityName As String = ""
    Public LocationFacilityStreetName As String = ""
    Public LocationFacilityCity As String = ""
    Public LocationFacilityState As String = ""
    Public LocationFacilityZip As String = ""

    ''=======================================================================
    ''END CLASS: DropOffLocation
    ''=======================================================================
End Class
