' Splits a set of sales documents into collective-invoice groups. One SQL query ranks the
' documents by the grouping columns, and a single pass over the ordered rows starts a new
' CollectiveSalesDocumentData whenever the rank changes. Documents that agree on every grouping
' column share a rank and so land in the same group. When the trace switch is at Information
' level, the first column that differs between neighbouring rows is logged to explain each split.
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.Enums
Imports OblaTec.BusinessSuite.Enums
Imports Nortavex.Diagnostics.Extensions

Namespace Sales.Documents

	''' <summary>
	''' For a collective invoice all contracts get grouped according to some specific criteria like
	''' Customer, the date of invoice start, frequency, payment condition, language, currency and more.
	''' </summary>
	Public Class ContractCollectiveInvoiceGrouping
		Implements ICollectiveSalesDocumentGrouping

		Protected Shared ts As TraceSource = New TraceSource("Business.Logistics")

		Public Function GroupSalesDocument(ByVal salesDocumentIds As Long()) As IEnumerable(Of CollectiveSalesDocumentData) Implements ICollectiveSalesDocumentGrouping.GroupSalesDocument

			' Documents join one group only if all of these columns are equal; adding or removing
			' a column here changes both the ranking and the logged reason for a split.
			Dim groupingProperties As String() = {
				"SalesDocument_Account_ID",
				"SalesDocument_AddressInvoiceTo_Account_ID",
				"SalesDocument_FinancialAccount_ID",
				"SalesDocument_BankAccount_ID",
				"SalesDocument_PaymentCondition_ID",
				"SalesDocument_Language_Dimension_ID",
				"SalesDocument_Currency_ID",
				"SalesDocument_Abo_Period_Dimension_ID",
				"SalesDocument_Abo_DatePeriodStart"
			}

			' RANK gives tied rows the same number and skips after ties, e.g. three documents with
			' values A, A, B get ranks 1, 1, 3; ordering by rank then number keeps each group
			' contiguous and sorted by document number.
			Dim query As String = "WITH tRankedContracts AS (" &
								  "SELECT SalesDocument_ID, SalesDocument_Number, RANK() OVER (ORDER BY " & String.Join(", ", groupingProperties) & ") AS r, " &
								  "(SELECT COUNT(*) FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = SalesDocument_ID) AS LineCount," &
								  String.Join(", ", groupingProperties) &
								  " FROM terpSalesDocuments " &
								  "WHERE SalesDocument_ID IN (" & String.Join(", ", salesDocumentIds) & ")" &
								  ") " &
								 "SELECT * FROM tRankedContracts ORDER BY r ASC, SalesDocument_Number ASC"

			Dim currentTable As Table = Portal.CurrentInstance.GetTableNoCacheUpdate(query)

			Dim result As New List(Of CollectiveSalesDocumentData)()
			Dim rank As Integer = 0
			For i As Integer = 0 To currentTable.RowCount - 1
				Dim currentRank As Integer = CInt(currentTable.GetValue(i, "r"))
				' rank starts at 0 while RANK starts at 1, so the first row always opens a group
				' and result.Last() is never called on an empty list.
				If currentRank = rank Then
					result.Last().AddSalesDocument(CLng(currentTable.GetValue(i, "SalesDocument_ID")), CInt(currentTable.GetValue(i, "SalesDocument_Number")), CInt(currentTable.GetValue(i, "LineCount")))
				Else
					' Compared with the exact level, so the diagnostic loop runs only when the
					' switch is set to Information.
					If ts.Switch.Level = SourceLevels.Information AndAlso i > 0 Then
						' If the rank caused a group change, try to identify the reason for the group segmentation
						For Each [property] As String In groupingProperties
							If Not Object.Equals(currentTable.GetValue(i, [property]), currentTable.GetValue(i - 1, [property])) Then
								ts.Information($"Creating a new group after processing {i} contracts." &
											   $" Change is triggered by different values of [{[property]}] in contracts" &
											   $" {currentTable.GetValue(i, "SalesDocument_Number")} ({currentTable.GetValue(i, [property])})" &
											   $" and {currentTable.GetValue(i - 1, "SalesDocument_Number")} ({currentTable.GetValue(i - 1, [property])})")
								Exit For
							End If
						Next

					End If
					' The group takes the account of its first document; because the account is a
					' grouping column, every document in the group shares it.
					result.Add(New CollectiveSalesDocumentData(CLng(currentTable.GetValue(i, "SalesDocument_Account_ID"))))
					rank = currentRank
					result.Last().AddSalesDocument(CLng(currentTable.GetValue(i, "SalesDocument_ID")), CInt(currentTable.GetValue(i, "SalesDocument_Number")), CInt(currentTable.GetValue(i, "LineCount")))
				End If
			Next

			Return result
		End Function

	End Class

End Namespace
