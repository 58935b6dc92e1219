' Formula entry of the financial account chart. When the layout is built, it replaces the formula
' editor's insert-text-block command and F4 shortcut with a command that inserts references to
' financial account structures. Those references come only from the same account chart dimension.
' Saving, deleting and the hierarchy rebuild are inherited from FinancialAccountChartEntry.
Option Explicit On
Option Strict On

Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.SearchObjects
Imports Nortavex.Business.FinancialAccountManagement
Imports Nortavex.Controls


Namespace Financials
    Public Class FinancialAccountChartFormulaEntry
        Inherits FinancialAccountChartEntry

#Region "constants"
    ''' <summary>
    ''' The three general ledger GUIDs are the same ones CreateExpandedHierarchy selects by.
    ''' </summary>
    Const GeneralLedgerAccountGuid As String = "ebd903f2-ddae-4c09-8dfe-4e298631bb70"
    Const GeneralLedgerGroupGuid As String = "ea54a8d3-361e-485c-9473-75120ec359fa"
    Const GeneralLedgerFormulaGuid As String = "1fd54848-22fd-44f5-8dae-4667f98d41e5"

    ''' <summary>
    ''' Passed to the insert command as its business group.
    ''' </summary>
    Const GeneralLedgerBusinessGroupGuid As String = "a52e1bd5-f128-4d0c-bd07-237ce97c1e1e"
#End Region

#Region " Contructor "
        Public Sub New()
            MyBase.New()
        End Sub
#End Region

#Region " Overrides "
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            Dim dimensionID As Long = CType(Properties("FinancialAccountStructure_AccountChart_Dimension_ID").Value, Long)
            Try
                Dim ctrlEditor As Control = Properties("Formula_Expression").FindControl
                ' Setup happens only when the formula control exists, is a TextEditorControl, and
                ' a Parent is set.
                If Not ctrlEditor Is Nothing AndAlso TypeOf ctrlEditor Is TextEditorControl AndAlso Not Parent Is Nothing Then
                    Dim editor As TextEditorControl = CType(ctrlEditor, TextEditorControl)
                    ' The old command and F4 are removed first, so the new command registered
                    ' under the same name "insertTextBlock" replaces them instead of existing
                    ' twice.
                    editor.RemoveCommand("insertTextBlock")
                    editor.RemoveShortcut(System.Windows.Forms.Keys.F4)

                    ' Load the business object id's
                    Dim itemIds As New Dictionary(Of Long, String)
                    ' Maps each business object's item id to the column whose value the command
                    ' inserts.
                    itemIds.Add(Global.OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID(GeneralLedgerAccountGuid), "FinancialAccountStructure_FinancialAccount_ID")
                    itemIds.Add(Global.OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID(GeneralLedgerGroupGuid), "Caption_ID")
                    itemIds.Add(Global.OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID(GeneralLedgerFormulaGuid), "Caption_ID")

                    ' For example, dimension 4 gives
                    ' "FinancialAccountStructure_AccountChart_Dimension_ID=4", which keeps the
                    ' choices within this account chart.
                    Dim restriction As String = "FinancialAccountStructure_AccountChart_Dimension_ID=" & dimensionID
                    Dim insertFormulaGetValueBlockCommand As Nortavex.Controls.TextEditor.TextEditorCommands.TextEditorInsertFormulaGetValueCommand =
                            New TextEditor.TextEditorCommands.TextEditorInsertFormulaGetValueCommand(editor, "insertTextBlock", "Insert financial account structure", "",
                            "finaccountaccount", Nothing, Nothing, GeneralLedgerBusinessGroupGuid, restriction, itemIds, Portal.User.CurrentLanguageNumber)
                    editor.AddCommand(insertFormulaGetValueBlockCommand)
                End If
            Catch ex As Exception
                ' A failure is logged, and the layout goes on without the custom command.
                Portal.Trace.Log(ex, "Failed to add insert financial account structure command", Me)
            End Try
        End Sub

#End Region
    End Class


End Namespace
