Namespace Activities
    Partial Public Class TelephoneHandler
        ''' <summary>
        ''' The telephony registry entries PhoneNumberToCallableNumber reads. Their GUIDs are not in
        ''' the tree; an empty GUID names no entry, so the portal answers the registry's default
        ''' (empty text, False): numbers are converted with empty prefixes.
        ''' </summary>
        Private NotInheritable Class Registry
            Friend NotInheritable Class Presentation
                Friend NotInheritable Class Telephony
                    Friend Const DetectNumbers As String = ""
                    Friend Const CountryCode As String = ""
                    Friend Const TelephonePrefix As String = ""
                End Class
            End Class
        End Class
    End Class
End Namespace
