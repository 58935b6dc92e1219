' Adds a required account choice to the base wizard's properties. It restores the last account
' from user settings, writes the choice back, and gives the caller the selection as a Long after
' the dialog closes.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Financials.Reports
    Public Class AccountBalanceStatementReportWizard
        Inherits WizardBase

        Protected Overrides Sub AddProperties()
            MyBase.AddProperties()

            Dim prop As BusinessProperty = Me.Properties.Add("Runtime_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            prop.BrowseGUID = "995837f1-b13f-4010-aef1-85d6b56b8797"
            prop.RequiresValue = True
        End Sub

        Protected Overrides Sub LoadUserSettings()
            MyBase.LoadUserSettings()

            ' The key check makes a first run leave the property untouched instead of reading a
            ' setting that does not exist.
            If UserSettings.KeyExists("Runtime_Account_ID") Then
                Me.Properties("Runtime_Account_ID").Value = UserSettings.GetLong("Runtime_Account_ID")
            End If
        End Sub

        Protected Overrides Sub SaveUserSettings()
            MyBase.SaveUserSettings()

            ' An empty selection is not saved, so an account ID stored on an earlier run survives
            ' a run where the field was cleared.
            If Not Me.Properties("Runtime_Account_ID").IsEmpty Then
                UserSettings.SetValue("Runtime_Account_ID", CLng(Me.Properties("Runtime_Account_ID").Value))
            End If
        End Sub


        Public ReadOnly Property AccountId As Long
            Get
                Return CLng(Properties("Runtime_Account_ID").Value)
            End Get
        End Property
    End Class
End Namespace
