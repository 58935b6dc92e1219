' When the form is laid out, replaces the formula editor's "insertTextBlock" command with one that
' inserts tax code values, and drops its F4 shortcut. The offered tax codes are limited to active
' codes of the structure's tax code chart or of chart 0. When that chart belongs to a company, the
' list is further limited to codes without a company filter or related to that company. Failures
' are logged and the form continues with the editor as it stood.
Option Explicit On

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms.Control
Imports Nortavex.Controls

Namespace Financials
	Public Class TaxCodeFomula
		Inherits BusinessSuiteBase

		Private Const TaxCodeStructuresBusinessGroupGuid As String = "73c31377-f157-4a7a-b57e-b7c6a9c565c6"

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			Try
				Dim TaxcodeChartID As Long = Properties("TaxcodeStructure_TaxcodeChart_ID").Value
				' The company is looked up through the chart, so a chart without a company yields
				' 0.
				Dim CompanyID As Long = Portal.Cache.GetItemID(TaxcodeChartID, "[{TaxcodeChart_Company_ID}]")

				Dim structureFormula = Properties("Formula_Expression").FindControl
				' Nothing is changed unless the formula control exists, is a TextEditorControl,
				' and the form has a Parent.
				If structureFormula IsNot Nothing AndAlso TypeOf structureFormula Is TextEditorControl AndAlso Parent IsNot Nothing Then
					Dim teFormula As TextEditorControl = DirectCast(structureFormula, TextEditorControl)

					' Removing first ensures the new command added below is the only one under
					' this name.
					teFormula.RemoveCommand("insertTextBlock")
					teFormula.RemoveShortcut(Keys.F4)

					' For a chart ID of 7 this starts as "Taxcode_Active=1 AND
					' Taxcode_TaxcodeChart_ID IN (0, 7)".
					Dim strFilterSQL = "Taxcode_Active=1 AND Taxcode_TaxcodeChart_ID IN (0, " & TaxcodeChartID & ")"
					' With a company, codes pass if their company filter is off or an item
					' security setting relates them to that company. Without one, only unfiltered
					' codes pass.
					If CompanyID <> 0 Then
						strFilterSQL = strFilterSQL & " AND (Taxcode_CompanyRelationFilterActive = 0 OR Taxcode_ID IN (SELECT ItemSecuritySetting_Item_ID FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_BOID = [{GetItemIDByGuid(cb143c50-ef3d-4b04-aafa-86d00e311519)}] AND ItemSecuritySetting_Related_Item_ID=" & CompanyID & "))"
					Else
						strFilterSQL = strFilterSQL & " AND Taxcode_CompanyRelationFilterActive = 0"
					End If

					' A fresh, empty cache is handed to each new command instance on every layout.
					Dim insertCommandOtherStructuresCache As New Dictionary(Of Long, String)
					teFormula.AddCommand(New Nortavex.Controls.TextEditor.TextEditorCommands.TextEditorInsertFormulaGetValueCommand(teFormula, "insertTextBlock", "Insert taxcode value", "", "admtaxcode", Keys.None, Keys.None, TaxCodeStructuresBusinessGroupGuid, strFilterSQL, insertCommandOtherStructuresCache, Portal.User.CurrentLanguageNumber))
				End If
			Catch ex As Exception
				Portal.Trace.Log(ex, "Failed to add insert taxcode value to formula command", Me)
			End Try
		End Sub

	End Class
End Namespace
