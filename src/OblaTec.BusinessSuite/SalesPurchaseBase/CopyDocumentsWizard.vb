' A dialog that asks for a target account, an optional project and whether prices should be
' recalculated, apparently before documents are copied. OnCreate adds the three runtime input
' properties. OnControlEvent checks them when ButtonOK is clicked and copies them into the public
' properties. The caller should read AccountId, ProjectId and RecalculatePrices only after
' DialogResult is OK, because those properties are assigned only on that path.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace SalesPurchaseBase
    Public Class CopyDocumentsWizard
        Inherits BusinessSuiteBase

        Public Property AccountId As Int64


        Public Property ProjectId As Int64

        Public Property RecalculatePrices As Boolean

        ''' <summary>
        ''' The account property requires a value and browses the accounts group. The project
        ''' property browses projects and may stay empty. OnControlEvent reads all three later by
        ''' the same "Runtime_" names, so a rename must be made in both places.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            With Properties.Add("Runtime_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
                .BrowseGUID = Nortavex.Business.Constants.Accounts.Groups.Accounts.Guid
                .RequiresValue = True
            End With
            With Properties.Add("Runtime_Project_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
                .BrowseGUID = Nortavex.Business.Constants.Projects.Groups.Projects.Guid
                .RequiresValue = False
            End With
            Properties.Add("Runtime_RecalculatePrices", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If e.Name = "Click" Then
                ' Only a click on ButtonOK is validated. A click on any other control takes the
                ' Else branch and closes the dialog as cancelled.
                If sender.Name = "ButtonOK" Then
                    ' When no account is entered, the data-missing exception is reported and the
                    ' dialog stays open with nothing assigned, so the user can fill in the field
                    ' and click OK again.
                    If Properties("Runtime_Account_ID").IsDataMissing Then
                        Dim accountProperty As BusinessProperty = Properties("Runtime_Account_ID")
                        OnDataException(New BW2Browser.BusinessObjects.BW2DataMissingException(accountProperty, accountProperty.FindControl(), Nothing), False)
                    Else
                        ' The values are copied out before the dialog closes so that the caller
                        ' can read them after Close from plain properties.
                        AccountId = Properties("Runtime_Account_ID").ValueAsInt64
                        ProjectId = Properties("Runtime_Project_ID").ValueAsInt64
                        RecalculatePrices = Properties("Runtime_RecalculatePrices").ValueAsBoolean
                        DialogResult = BW2DialogResult.OK
                        Hide()
                        Close()
                    End If
                Else
                    'Antwort wenn Abbrechen
                    DialogResult = BW2DialogResult.Cancel
                    Hide()
                    Close()
                End If
            End If
        End Sub

    End Class
End Namespace
