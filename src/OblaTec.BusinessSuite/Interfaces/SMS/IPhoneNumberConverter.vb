' Converts phone numbers, with a flag that selects whether errors throw, and tests whether a
' number is already canonical.
Namespace Interfaces.SMS
    Public Interface IPhoneNumberConverter
        Function Convert(ByVal number As String, ByVal thrownOnError As Boolean) As String
        Function IsInCanonicalForm(ByVal number As String) As Boolean
    End Interface
End Namespace
