' Backs the dialog that shows the bank's authentication and encryption public-key hashes: it
' registers two string properties for the caller to fill and reports OK on the OK click.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Administration
    Public Class EbicsAcceptBankKeysDialog
        Inherits BusinessSuiteBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Properties.Add("Runtime_BankAuthenticationPubKeyHash", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Runtime_BankEncryptionPubKeyHash", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            ' Only a click on the control named btnOK, matched case-insensitively, sets OK;
            ' GetBankKeys treats any other result as declining the keys.
            If e.Name = "Click" AndAlso "btnOK".Equals(sender.Name, StringComparison.InvariantCultureIgnoreCase) Then
                DialogResult = BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK
            End If
        End Sub

    End Class
End Namespace
