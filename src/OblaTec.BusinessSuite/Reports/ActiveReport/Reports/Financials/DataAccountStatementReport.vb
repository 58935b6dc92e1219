' Data binder for the bank account statement report that adds display columns after the data is
' loaded. The master row gets an account identifier and its caption: the formatted IBAN when one
' is present, otherwise the plain account number. Each detail row gets a counterparty text and a
' three-line information text. These are built one way for batch items and another way for single
' items.
Imports System.Text
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports Nortavex.Business
Imports Nortavex.Business.Finance

Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataAccountStatementReport
        Inherits DataBinder

        Protected Overrides Sub OnAfterGetData()
            ' Base processing runs first, so the tables are filled before columns are added.
            MyBase.OnAfterGetData()

            If Not TableMaster Is Nothing Then
                If Not TableMaster.Columns.Exists("Master_AccountIdentifierLabel") Then
                    TableMaster.Columns.Add("Master_AccountIdentifierLabel", DataTypeEnum.tString)
                End If

                If Not TableMaster.Columns.Exists("Master_AccountIdentifier") Then
                    TableMaster.Columns.Add("Master_AccountIdentifier", DataTypeEnum.tString)
                End If

                If TableMaster.RowCount > 0 Then
                    ' The IBAN is preferred; an empty or missing IBAN falls back to the account
                    ' number with the matching caption.
                    Dim accountNumber As String = CStr(TableMaster.GetValue("BankAccount_IBAN"))
                    Dim accountNumberLabel As String = String.Empty

                    If String.IsNullOrEmpty(accountNumber) Then
                        accountNumberLabel = ReportEngine.GetCaptionByKey("BankAccount_Number")
                        accountNumber = CStr(TableMaster.GetValue("BankAccount_Number"))
                    Else
                        ' The IBAN formatter is resolved from the container on each call and
                        ' applied to the raw IBAN.
                        accountNumber = Nortavex.ContainerFactory.GetItem(Of IIbanFormatter)(Nothing).Format(accountNumber)
                        accountNumberLabel = ReportEngine.GetCaptionByKey("BankAccount_IBAN")
                    End If

                    TableMaster.SetValue(0, "Master_AccountIdentifierLabel", accountNumberLabel)
                    TableMaster.SetValue(0, "Master_AccountIdentifier", accountNumber)
                End If
            End If

            If Not TableDetail Is Nothing Then
                If Not TableDetail.Columns.Exists("Detail_Information") Then
                    TableDetail.Columns.Add("Detail_Information", DataTypeEnum.tString)
                End If

                If Not TableDetail.Columns.Exists("Detail_CounterParty") Then
                    TableDetail.Columns.Add("Detail_CounterParty", DataTypeEnum.tString)
                End If

                For lRowIndex As Integer = 0 To TableDetail.RowCount - 1
                    ' A row is a batch item when its BOID column matches the batch item object ID.
                    Dim isBatch As Boolean = CType(TableDetail.GetValue(lRowIndex, "FinancialStatementItem_BOID"), Long) = Constants.Finance.Objects.FinancialStatementBatchItem.Id
                    Dim counterparty As String = String.Empty
                    Dim sb As StringBuilder = New StringBuilder()

                    If isBatch Then
                        ' Batch rows show the "Various" caption as counterparty and three lines:
                        ' the credit or debit statement caption, the related message ID or "-",
                        ' and a fixed "-".
                        counterparty = ReportEngine.GetCaptionByKey("Various")
                        ' The stored credit/debit code is read as a Byte and compared to Credit;
                        ' any other value counts as debit.
                        If CType(TableDetail.GetValue(lRowIndex, "FinancialStatementItem_CreditDebitType"), Byte) = OblaTec.BusinessSuite.Financials.FinancialStatements.FinancialStatement.FinancialStatementCreditDebitCode.Credit Then
                            sb.AppendLine(ReportEngine.GetCaptionByKey("CreditStatement"))
                        Else
                            sb.AppendLine(ReportEngine.GetCaptionByKey("DebitStatement"))
                        End If
                        AppendLineIfNonEmpty(sb, CType(TableDetail.GetValue(lRowIndex, "FinancialStatementItem_Related_MessageId"), String))
                        AppendLineIfNonEmpty(sb, "-")
                    Else
                        ' Single rows show the counterparty name and three lines: additional info,
                        ' mapped document number and end-to-end ID, each "-" when empty. Example:
                        ' with only end-to-end ID E2E1 set, the lines are "-", "-", "E2E1".
                        counterparty = CType(TableDetail.GetValue(lRowIndex, "FinancialStatementItem_CounterpartyName"), String)
                        AppendLineIfNonEmpty(sb, CType(TableDetail.GetValue(lRowIndex, "FinancialStatementItem_AdditionalInfo"), String))
                        AppendLineIfNonEmpty(sb, CType(TableDetail.GetValue(lRowIndex, "FinancialStatementsItem_MappedDocument_Number"), String))
                        AppendLineIfNonEmpty(sb, CType(TableDetail.GetValue(lRowIndex, "FinancialStatementItem_EndToEndId"), String))
                    End If
                    ' Every row gets exactly three lines, each ending with a line break.
                    TableDetail.SetValue(lRowIndex, "Detail_Information", sb.ToString())
                    TableDetail.SetValue(lRowIndex, "Detail_CounterParty", counterparty)
                Next
            End If
        End Sub


        ' Hilfsmethode um in einem StringBuilder einen neuen Text hinzuzufügen
        Private Sub AppendLineIfNonEmpty(ByVal sb As StringBuilder, ByVal text As String)
            ' An empty or Nothing text adds a "-" line, so every call adds exactly one line and
            ' each field keeps its position.
            If Not String.IsNullOrEmpty(text) Then
                sb.AppendLine(text)
            Else
                sb.AppendLine("-")
            End If
        End Sub
    End Class

End Namespace
