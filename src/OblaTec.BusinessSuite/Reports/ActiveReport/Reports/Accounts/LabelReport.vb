' Produces address labels. DataLabelReport shows a company-site wizard once and then writes the
' chosen site ID into a CompanySite_ID column on every detail row. While the Detail section is
' formatted, LabelReport builds each label's address from that row. An account address (with
' contact and site) wins when Account_ID is set; otherwise an employee's address is used, looked
' up from Personnel_ID. AccountsLabelsWizard defines a Runtime_CompanySite_ID property browsing
' company sites, the same property name the binder reads from its wizard.
Namespace Reports.ActiveReport.Reports.Accounts

Public Class LabelReport
    Inherits ReportBase

    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)
    End Sub

    Protected Overrides Sub OnFormat(Section As ARSections.ARSection)
        MyBase.OnFormat(Section)

        ' The row index is used one-based, so 0 skips formatting and index 1 reads detail row 0.
        If TableDetailRowIndex > 0 Then
            Select Case Section.Name
                Case "Detail"
                    ' Templates without a DETAIL_Address control get no address text.
                    Dim MailingAddress As ARControls.ARControl = Section.Controls("DETAIL_Address")

                    If MailingAddress IsNot Nothing Then
                        Dim AccountID As Long = CType(TableDetail.GetValue(TableDetailRowIndex - 1, "Account_ID"), Long)

                        Dim AccountContactID As Long = 0
                        Dim CompanySiteID As Long = 0
                        Dim PersonnelID As Long = 0


                        ' These columns are optional. A missing column leaves its ID at 0, and
                        ' that 0 is passed on to GetMailingAddress.
                        If TableDetail.Columns.Exists("AccountContact_ID") Then
                            AccountContactID = CType(TableDetail.GetValue(TableDetailRowIndex - 1, "AccountContact_ID"), Long)
                        End If

                        If TableDetail.Columns.Exists("CompanySite_ID") Then
                            CompanySiteID = CType(TableDetail.GetValue(TableDetailRowIndex - 1, "CompanySite_ID"), Long)
                        End If

                        If TableDetail.Columns.Exists("Personnel_ID") Then
                            PersonnelID = CType(TableDetail.GetValue(TableDetailRowIndex - 1, "Personnel_ID"), Long)
                        End If

                        ' An account ID takes priority over a personnel ID. When both are 0, the
                        ' control's text is left as it is.
                        If AccountID <> 0 Then
                            MailingAddress.Text = BusinessSuiteBase.GetMailingAddress(ReportEngine.Portal, AccountID, AccountContactID, CompanySiteID)
                        ElseIf PersonnelID <> 0 Then
                            Dim Pers As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
                            Try
                                ' The personnel item is opened read-only. Only an Employee
                                ' supplies an address; any other item type leaves the text
                                ' unchanged.
                                Pers = BW2Browser.Portal.CurrentInstance.OpenItem(PersonnelID, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing)
                                If TypeOf Pers Is BusinessSuite.Personnels.Employee Then
                                    MailingAddress.Text = CType(Pers, OblaTec.BusinessSuite.Personnels.Employee).GetMailingAddress()
                                End If

                            Finally
                                ' The Finally closes the item even when reading the address
                                ' throws, and skips items that are already closed.
                                If Pers IsNot Nothing AndAlso Not Pers.IsClosed Then
                                    Pers.Close()
                                End If
                            End Try

                        End If

                    End If

            End Select

        End If

    End Sub

End Class

Public Class DataLabelReport
    Inherits DataBinder

    ''' <summary>
    ''' This holds the site picked in the wizard and survives later inits. It stays 0 in design
    ''' mode, so every row then gets 0.
    ''' </summary>
    Private CompanySiteID As Long = 0
    ''' <summary>
    ''' The flag is set before the dialog opens, so a cancelled wizard is not shown again on later
    ''' inits either.
    ''' </summary>
    Private WizardShown As Boolean = False

    Protected Overrides Sub OnInit()
        MyBase.OnInit()

        ' The engine inits its binder again for a preview and on each refresh; the wizard is shown
        ' only at the first, and not in the designer, and later inits keep the chosen site.
        If ReportEngine.InDesignMode OrElse WizardShown Then Exit Sub
        WizardShown = True

        Dim wizard As BW2Browser.BusinessObjects.BusinessItem = ReportEngine.BusinessItem.CreateItem("41a5a558-7b93-49d6-8520-640f592940f7", False)
        Try
            ' The user picks the company site in the wizard; any result other than OK cancels the
            ' report. The wizard is closed right after, even if the read fails.
            If wizard.ShowDialog() <> BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK Then
                ReportEngine.Cancelled = True
                Exit Sub
            End If
            CompanySiteID = CType(wizard.Properties("Runtime_CompanySite_ID").Value, Long)
        Finally
            If wizard IsNot Nothing Then
                wizard.Close()
                wizard = Nothing
            End If
        End Try

    End Sub

    Protected Overrides Sub OnAfterAddDataFields()
        MyBase.OnAfterAddDataFields()

        ' Registers CompanySite_ID as a detail field so that the label report can read it per row.
        AddDataField(SQLType.Detail, "CompanySite_ID", "")

    End Sub


    Protected Overrides Sub OnAfterGetData()
        MyBase.OnAfterGetData()

        If TableDetail Is Nothing Then
            Exit Sub
        End If

        ' The fetched data may lack the column, so it is added as a long before every row gets the
        ' same site ID. With no rows the loop does nothing.
        If Not TableDetail.Columns.Exists("CompanySite_ID") Then
            TableDetail.Columns.Add("CompanySite_ID", BW2Global.DataTypeEnum.tLong)
        End If

        For i As Integer = 0 To TableDetail.RowCount - 1
            TableDetail.SetValue(i, "CompanySite_ID", CompanySiteID)
        Next

    End Sub

End Class

Public Class AccountsLabelsWizard
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Properties.Add("Runtime_CompanySite_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID).BrowseGUID = "148873ea-e563-40ef-9ebd-f682f95f00f3"    'CompanySites

    End Sub

End Class


End Namespace
