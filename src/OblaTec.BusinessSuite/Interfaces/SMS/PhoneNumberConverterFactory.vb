' Hands out one phone number converter that is created once and cached in a shared field. A
' registry entry may name the type to create; if it is empty, the default converter is used. If
' creating the named type fails, Nothing is returned and the cache stays empty, so the next call
' tries again.
Namespace Interfaces.SMS
    Public Class PhoneNumberConverterFactory
        Private Shared Instance As IPhoneNumberConverter

        Public Shared Function Create() As IPhoneNumberConverter
            Dim classID As String
            Dim type As System.Type

            If (PhoneNumberConverterFactory.Instance IsNot Nothing) Then
                Return PhoneNumberConverterFactory.Instance
            End If

            classID = BW2Browser.Portal.CurrentInstance.RegistryEntry("75985d86-b43a-40da-8d8a-3981ae0f8594")

            If System.String.IsNullOrEmpty(classID) Then
                PhoneNumberConverterFactory.Instance = New DefaultPhoneNumberConverter()
            Else
                Try
                    type = System.Type.GetType(classID)
                    ' The created object is stored unchecked; a type that does not implement
                    ' IPhoneNumberConverter fails on this assignment and ends up in the Catch
                    ' below.
                    PhoneNumberConverterFactory.Instance = System.Activator.CreateInstance(type)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If

            Return PhoneNumberConverterFactory.Instance
        End Function

    End Class
End Namespace
