' Checks that a phone number is in international form starting with "+" and, in Convert, removes
' the separators "-", space and "/" to give the compact form.
Imports System
Namespace Interfaces.SMS
    Public Class DefaultPhoneNumberConverter
        Implements IPhoneNumberConverter

        Public Function Convert(number As String, thrownOnError As Boolean) As String Implements IPhoneNumberConverter.Convert
            If (Me.IsInCanonicalForm(number) = False) Then
                If (thrownOnError = True) Then
                    Throw New Exception("Phone number is invalid")
                Else
                    ' An invalid number returns Nothing when throwing is not requested, so callers
                    ' must check for it.
                    Return Nothing
                End If
            End If

            Return number.Replace("-", System.String.Empty).Replace(" ", System.String.Empty).Replace("/", System.String.Empty)
        End Function

        Public Function IsInCanonicalForm(number As String) As Boolean Implements IPhoneNumberConverter.IsInCanonicalForm
            ' Allows "+" followed by digits, with at most one separator between two digits and
            ' none directly after the plus sign.
            Dim regex As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("^\+[0-9](?:[-|\s/]?[0-9])+$")
            Dim isValid As boolean = false

            If number IsNot Nothing AndAlso regex.IsMatch(number) Then
                Dim numberLen As Integer = number.Replace("-", System.String.Empty).Replace(" ", System.String.Empty).
                    Replace("/", System.String.Empty).Length
                ' The length is counted after the separators are removed and includes the plus
                ' sign, e.g. "+49 170 1234567" becomes "+491701234567", 13 characters, which is
                ' accepted.
                isValid = (numberLen >= 11) AndAlso (numberLen <= 16)
            End If

            Return isValid
        End Function
    End Class
End Namespace
