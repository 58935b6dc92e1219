' Provides render-time behaviour for several financial reports. OpenCreditorItemsReport and
' OpenDebtorItemsReport add one rule on top of OpenItemsBaseReport: a group without an account ID
' shows a translated "no data" caption. ReminderReport and DataReminderReport work as a pair: the
' data binder adds Soll/Haben amounts, an accounting side and a reminder caption per detail row.
' The report then picks the debit or credit control from that side and nets the group totals.
Imports System.Text
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business

Namespace Reports.ActiveReport.Reports.Financials

    Public Class OpenCreditorItemsReport
        Inherits OpenItemsBaseReport

        Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        Protected Overrides Sub OnFormat(Section As ReportBase.ARSections.ARSection)
            ' Base formatting runs first, so debit/credit visibility is settled before the group
            ' label is set.
            MyBase.OnFormat(Section)
            Select Case Section.Name
                Case "GroupHeader5"
                    Dim groupID As ReportBase.ARControls.ARControl = Section.Controls("GROUP_AccountID")
                    If groupID IsNot Nothing Then
                        ' An empty account ID is replaced by the R_NoDataExisting caption in the
                        ' current language of the report's business solution.
                        If groupID.Value Is Nothing Then
                            groupID.Value = Me.ReportEngine.Portal.Translation.GetFieldCurrentCaption("R_NoDataExisting", CType(Me.ReportEngine.BusinessItem.BusinessSolution, StreamBasedInfo).GUID)
                        End If
                    End If
            End Select
        End Sub

    End Class

    Public Class OpenDebtorItemsReport
        Inherits OpenItemsBaseReport

        Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        Protected Overrides Sub OnFormat(Section As ReportBase.ARSections.ARSection)
            ' Applies the same rule as the creditor report.
            MyBase.OnFormat(Section)
            Select Case Section.Name
                Case "GroupHeader5"
                    Dim groupID As ReportBase.ARControls.ARControl = Section.Controls("GROUP_AccountID")
                    If groupID IsNot Nothing Then
                        If groupID.Value Is Nothing Then
                            groupID.Value = Me.ReportEngine.Portal.Translation.GetFieldCurrentCaption("R_NoDataExisting", CType(Me.ReportEngine.BusinessItem.BusinessSolution, StreamBasedInfo).GUID)
                        End If
                    End If
            End Select
        End Sub
    End Class

    Public Class ReminderReport
        Inherits Sales.DocumentBaseReport

        Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        Protected Overrides Sub OnFormat(Section As ReportBase.ARSections.ARSection)
            MyBase.OnFormat(Section)
            Select Case Section.Name
                Case "Detail"
                    Dim AccountingSide As ReportBase.ARControls.ARControl = Section.Controls("DETAIL_AccountingSide")
                    Dim Debit As ReportBase.ARControls.ARControl = Section.Controls("DETAIL_Debit")
                    Dim Credit As ReportBase.ARControls.ARControl = Section.Controls("DETAIL_Credit")

                    ' Side 0, which DataReminderReport sets for the debtor negative-balance group,
                    ' shows debit; side 1 shows credit. Rows without a side keep the default
                    ' visibility.
                    If Debit IsNot Nothing AndAlso Credit IsNot Nothing AndAlso AccountingSide IsNot Nothing AndAlso AccountingSide.Value IsNot Nothing Then
                        Debit.Visible = CType(AccountingSide.Value, Short) = 0S
                        Credit.Visible = Not Debit.Visible
                    End If
            End Select
        End Sub

        Protected Overrides Sub OnBeforePrint(Section As ReportBase.ARSections.ARSection)
            Select Case Section.Name
                Case "GroupHeader3"
                    Dim GroupRemarksTitle As ReportBase.ARControls.ARControl = Section.Controls("GROUP_RemarksTitle")
                    Dim GroupRemarksText As ReportBase.ARControls.ARControl = Section.Controls("GROUP_RemarksText")
                    If GroupRemarksTitle IsNot Nothing AndAlso GroupRemarksText IsNot Nothing Then
                        ' A missing remarks text compares equal to "" in VB, so the title is
                        ' hidden for both null and empty text.
                        GroupRemarksTitle.Visible = CType(GroupRemarksText.Value, String) <> ""
                    End If

                Case "GroupFooter4"
                    Dim Debit As ReportBase.ARControls.ARControl = Section.Controls("GROUP_Debit")
                    Dim Credit As ReportBase.ARControls.ARControl = Section.Controls("GROUP_Credit")
                    If Debit IsNot Nothing AndAlso Credit IsNot Nothing Then
                        ' Nets the two group totals. With debit 300 and credit 120, Credit becomes
                        ' -180 and Debit becomes 180, so only debit shows. Equal totals give 0 on
                        ' both and show debit.
                        Dim decDebit As Decimal = 0
                        Dim decCredit As Decimal = 0

                        If Debit.Value IsNot Nothing Then decDebit = CDec(Debit.Value)
                        If Credit.Value IsNot Nothing Then decCredit = CDec(Credit.Value)

                        Credit.Value = decCredit - decDebit
                        Debit.Value = decDebit - decCredit

                        Credit.Visible = ((decCredit - decDebit) > 0)
                        Debit.Visible = Not Credit.Visible

                    End If

            End Select
        End Sub

    End Class


    Public Class DataReminderReport

        Inherits Sales.DataDocumentBaseReport

        ''' <summary>
        ''' Adds the runtime columns only if missing, then fills each detail row. A business object
        ''' in neither debtor balance group gets no amount and no side.
        ''' </summary>
        Protected Overrides Sub AddRuntimeColumns()
            MyBase.AddRuntimeColumns()

            If Not TableDetail.Columns.Exists("Runtime_SalesDocument_Haben") Then TableDetail.Columns.Add("Runtime_SalesDocument_Haben", BW2Global.DataTypeEnum.tDecimal)
            If Not TableDetail.Columns.Exists("Runtime_SalesDocument_Soll") Then TableDetail.Columns.Add("Runtime_SalesDocument_Soll", BW2Global.DataTypeEnum.tDecimal)
            If Not TableDetail.Columns.Exists("Runtime_SalesDocument_AccountingSide") Then TableDetail.Columns.Add("Runtime_SalesDocument_AccountingSide", BW2Global.DataTypeEnum.tShort)
            If Not TableDetail.Columns.Exists("Runtime_SalesReminderCaption") Then TableDetail.Columns.Add("Runtime_SalesReminderCaption", BW2Global.DataTypeEnum.tString)
            For i As Integer = 0 To TableDetail.RowCount - 1
                'Part of Requirement 7813
                Dim AmountTotal As Decimal = CType(TableDetail.GetValue(i, "SalesDocumentReminderItem_AmountTotal"), Decimal)
                Dim InfoBO As BusinessObjectInfo = Me.ReportEngine.Portal.ConfigurationInfo.BusinessObjectInfos.Item(CType(TableDetail.GetValue(i, "SalesDocument_BOID"), Long))
                If Nortavex.Business.Constants.Sales.Groups.DebtorNegativeBalance.IsMember(InfoBO.ID) Then
                    TableDetail.SetValue(i, "Runtime_SalesDocument_Soll", AmountTotal)
                    TableDetail.SetValue(i, "Runtime_SalesDocument_AccountingSide", 0)
                ElseIf Nortavex.Business.Constants.Sales.Groups.DebtorPositiveBalance.IsMember(InfoBO.ID) Then
                    TableDetail.SetValue(i, "Runtime_SalesDocument_Haben", AmountTotal)
                    TableDetail.SetValue(i, "Runtime_SalesDocument_AccountingSide", 1)
                End If

                Dim salesReminderCaption As String = GetSalesReminderCaption(i)
                TableDetail.SetValue(i, "Runtime_SalesReminderCaption", salesReminderCaption)
            Next
        End Sub

        Public Overrides ReadOnly Property CompanyTextCode() As String
            Get
                Return "DunningNotice"
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string when the reminder count is 0 or less. The dunning type comes
        ''' from the first nonzero ID among document, account and company, falling back to the
        ''' registry default.
        ''' </summary>
        Protected Function GetSalesReminderCaption(ByVal index As Integer) As String
            Dim result As String = String.Empty
            Dim reminderCount As Integer = CType(TableDetail.GetValue(index, "SalesDocumentReminderItem_ReminderCount"), Integer)
            If reminderCount > 0 Then
                Dim languageCode As String = Me.ReportEngine.LanguageNumber.ToString("00")
                Dim currentLanguage As String = Me.ReportEngine.Portal.User.CurrentLanguage

                Dim SalesReminder_ID As Long = CType(TableDetail.GetValue(index, "SalesDocument_SalesReminder_ID"), Long)
                If SalesReminder_ID = 0 Then
                    SalesReminder_ID = CType(TableDetail.GetValue(index, "Account_Sales_Remind_Dimension_ID"), Long)
                    If SalesReminder_ID = 0 Then
                        SalesReminder_ID = CType(TableDetail.GetValue(index, "Company_Sales_Remind_Dimension_ID"), Long)
                        If SalesReminder_ID = 0 Then SalesReminder_ID = Nortavex.Business.Constants.Sales.Registry.DefaultReminderType.ValueId
                    End If
                End If

                Dim SqlBuilder As New System.Text.StringBuilder
                ' The caption column is chosen by the report language number as two digits (7
                ' becomes "07"). When that caption is empty, the column for the user's current
                ' language is used instead.
                SqlBuilder.Append("SELECT SalesReminder_ID, SalesReminder_Order, Caption = CASE WHEN Caption_Caption").Append(languageCode)
                SqlBuilder.Append(" = '' THEN Caption_Caption").Append(currentLanguage).Append(" ELSE Caption_Caption").Append(languageCode).Append(" END")
                SqlBuilder.Append(" FROM terpSalesReminders JOIN terpCaptions ON SalesReminder_ID = Caption_ID")
                SqlBuilder.Append(" WHERE SalesReminder_Dunning_ID = ").Append(SalesReminder_ID)
                ' Puts the level equal to the reminder count first, then the rest by descending
                ' order. With count 5 and levels 1 to 3, the caption of level 3 is used.
                SqlBuilder.Append(" ORDER BY (CASE WHEN SalesReminder_Order = ").Append(reminderCount).Append(" THEN 0 ELSE 1 END) ASC, SalesReminder_Order DESC")

                Dim tbSalesReminder As BW2Browser.Tools.Table = Me.ReportEngine.Portal.GetTable(SqlBuilder.ToString())
                If tbSalesReminder.RowCount > 0 Then
                    result = CType(tbSalesReminder.GetValue(0, "Caption"), String)
                Else
                    ' When no level exists, the result is "<count>. " plus the translated
                    ' R_Reminder text. The current language is used when the report language has
                    ' no caption.
                    Dim caption As String = Me.ReportEngine.Portal.Translation.GetFieldCaption("R_Reminder", languageCode, CType(Me.ReportEngine.BusinessItem.BusinessSolution, StreamBasedInfo).GUID)
                    If caption = "" Then caption = Me.ReportEngine.Portal.Translation.GetFieldCaption("R_Reminder", currentLanguage, CType(Me.ReportEngine.BusinessItem.BusinessSolution, StreamBasedInfo).GUID)

                    result = CStr(reminderCount) & ". " & caption
                End If
            End If

            Return result
        End Function

    End Class

    ''' <summary>
    ''' A plain ReportBase bound to the engine, with no formatting of its own.
    ''' </summary>
    Public Class VatTrialBalance
        Inherits ReportBase

        Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

    End Class

End Namespace
