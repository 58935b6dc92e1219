' Makes a copy-to entry name exactly one target, either an email account or a typed email address.
' Setting either field clears the other, and a typed address is checked for a valid format. Before
' saving, the entry is rejected if both fields or neither field are filled.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects

Public Class EmailAccountCopyToItem
    Inherits BusinessSuiteBase

    Private Const RequiredValidationMessageCode As String = "EmailAccountCopyToItemRequiredValidationMessageCode"
    Private Const FieldNameEmailAccount_ID As String = "EmailAccountBCC_CopyTo_EmailAccount_ID"
    Private Const FieldNameEmail As String = "EmailAccountBCC_CopyTo_Email"


    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        If Not Cancel Then
            ' Xor is true only when exactly one field is empty, which is the accepted case; both
            ' empty or both filled cancel the save.
            If Properties(FieldNameEmailAccount_ID).IsEmpty Xor Properties(FieldNameEmail).IsEmpty Then

            Else
                Throw New BW2CancelledException(RequiredValidationMessageCode, Nothing)
            End If
        End If
    End Sub

    Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        If sender.Name = FieldNameEmail Then
            Dim sEmailAddress As String = CType(NewValue, String)
            ' An empty address passes here; the save check catches an entry with no target.
            If Not String.IsNullOrEmpty(sEmailAddress) Then
                If TextConverter.ValidateEmailAddress(sEmailAddress) = False Then
                    Throw New BW2InvalidDataException(sender, sender.FindControl(), New ArgumentException("InvalidEmailAddress"), "")
                End If
            End If
        End If
        MyBase.OnPropertyValidate(sender, NewValue, cancel)
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        ' The clearing assignments below raise OnPropertyChanged again, and the flag stops that
        ' nested call from acting.
        If Not SuppressPropertyChanged Then
            SuppressPropertyChanged = True
            Try
                Select Case sender.Name
                    Case FieldNameEmailAccount_ID
                        ' Clearing a field leaves the other one as it is; only setting a value
                        ' pushes the other field to empty.
                        If sender.Value Is Nothing Then
                            'Nothing has changed
                        Else
                            Properties(FieldNameEmail).ManagedValue = Nothing
                        End If
                    Case FieldNameEmail
                        If String.IsNullOrEmpty(CType(sender.Value, String)) Then
                            'Nothing has changed
                        Else
                            Properties(FieldNameEmailAccount_ID).ManagedValue = Nothing
                        End If
                End Select
            Finally
                SuppressPropertyChanged = False
            End Try
        End If
    End Sub
End Class
