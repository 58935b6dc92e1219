' Three classes make up a VAT confirmation report. The main report's constructor gets a date range
' and writes it to both Restrictions and the engine's CustomData. It takes the range from
' CustomData when an earlier pass stored it, and otherwise asks through a wizard that defaults to
' the previous calendar year. It also stamps the current user's ID into a runtime property. The
' data binder adds a RuntimeAccount column holding the first master row's mailing address. The
' subreport fills its subject label from the parent report's current sales document number.
Namespace Reports.ActiveReport.Reports.Accounts

Public Class AboVATConfirmationReport
    Inherits ReportBase

    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)

        ' If the engine is already cancelled, no restrictions or properties are set up.
        If ReportEngine.Cancelled Then
            Exit Sub
        End If

        ' CustomData sits on the shared engine, so once the wizard has been answered here, any
        ' later pass through this constructor reuses the stored dates without a dialog.
        If CBool(ReportEngine.CustomData("HasDatesFromWizard")) Then
            Restrictions("DateFrom") = ReportEngine.CustomData("Runtime_DateFrom")
            Restrictions("DateUntil") = ReportEngine.CustomData("Runtime_DateUntil")
        Else
        
            Dim frm As Filters.ReportWizard = CType(ReportEngine.BusinessItem.CreateItem("fef5b49a-7ad1-42c1-a5cf-e8728229cc12", False), Filters.ReportWizard)
        
            ' The default range is the whole previous year: run in year Y, it starts on 1 January
            ' and ends on 31 December of Y-1.
            frm.Properties("Runtime_DateFrom").Value = New Date(Date.Today.Year - 1, 1, 1)
            frm.Properties("Runtime_DateUntil").Value = New Date(Date.Today.Year - 1, 12, 31)

            ' Any result other than OK cancels the engine and leaves the restrictions unset.
            If frm.ShowDialog() <> OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK Then
                ReportEngine.Cancelled = True
                Exit Sub
            End If

            ' Stored so that the first branch above handles the next pass.
            ReportEngine.CustomData("HasDatesFromWizard") = True
            ReportEngine.CustomData("Runtime_DateFrom") = CDate(frm.Properties("Runtime_DateFrom").Value)
            ReportEngine.CustomData("Runtime_DateUntil") = CDate(frm.Properties("Runtime_DateUntil").Value)

            Restrictions("DateFrom") = CDate(frm.Properties("Runtime_DateFrom").Value)
            Restrictions("DateUntil") = CDate(frm.Properties("Runtime_DateUntil").Value)

        End If

        ' The property is created on first use only, then overwritten on every construction with
        ' the current user's ID.
        If Not ReportEngine.BusinessItem.Properties.Exists("Runtime_AssignedTo_Personnel_ID") Then
            ReportEngine.BusinessItem.Properties.Add("Runtime_AssignedTo_Personnel_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID)
        End If
        ReportEngine.BusinessItem.Properties("Runtime_AssignedTo_Personnel_ID").ManagedValue = ReportEngine.Portal.User.ID

    End Sub

End Class

Public Class DataAboVATConfirmationReport
    Inherits DataBinder


    Protected Overrides Sub OnAfterAddDataFields()
        MyBase.OnAfterAddDataFields()

        AddDataField(SQLType.Master, "RuntimeAccount", "")

    End Sub

    Protected Overrides Sub OnAfterGetData()
        MyBase.OnAfterGetData()

        AddRuntimeColumns()

    End Sub

    Protected Overridable Sub AddRuntimeColumns()
        ' The column is only added if it is missing, so repeated data loads do not try to add it
        ' twice.
        If Not TableMaster.Columns.Exists("RuntimeAccount") Then
            TableMaster.Columns.Add("RuntimeAccount", BW2Global.DataTypeEnum.tString)
        End If
        Dim address As String = ""

        ' Only row 0 gets the address. With no rows the address stays empty, yet the template
        ' columns below are still filled, using today's date.
        If TableMaster.RowCount > 0 Then
            Dim accountID As Long = TableMaster.GetValue(0, "Account_ID")
            address = CType(ReportEngine.BusinessItem, BusinessSuiteBase).GetMailingAddress(accountID, 0)
            TableMaster.SetValue(0, "RuntimeAccount", address)
        End If
        DataDocumentTemplateBaseReport.FillRuntimeTemplateColumns(m_RE, Nothing, Date.Today, address, "")
    End Sub

End Class



Public Class AboVATConfirmationSubReport
    Inherits ReportBase

    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)
    End Sub

    Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
        MyBase.OnFormat(Section)

        If Not TableDetail.RowCount > 0 Then
            Exit Sub
        End If

        Select Case Section.Name
            Case "GroupHeader4"

                Dim lblAboSubject As ARControls.ARControl = Section.Controls("AboSubject")

                If lblAboSubject IsNot Nothing Then

                    Dim AboSubject As String = ReportEngine.GetCaptionByKey("VATConfirmationAboSubject")
                    ' TableDetailRowIndex is used one-based here, so the parent's index 3 reads
                    ' its detail row 2. The [{SalesDocument_Number}] placeholder in the caption is
                    ' replaced with that row's number.
                    lblAboSubject.Text = Replace(AboSubject, "[{SalesDocument_Number}]", CType(ParentReport.TableDetail.GetValue(ParentReport.TableDetailRowIndex - 1, "SalesDocument_Number"), String))

                End If
        End Select

    End Sub


End Class
End Namespace
