' Keeps an expanded hierarchy of financial account structures in step with saves and deletes, and
' can rebuild it in full. Saving adds the hierarchy entries for a new item or re-parents an
' existing one whose parent changed, and deleting removes its entries. Both steps are written into
' the same database script as the item change. Save and delete act only when an expanded hierarchy
' exists for the business object.
Option Explicit On
Option Strict On

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.SearchObjects
Imports Nortavex.Business.FinancialAccountManagement


Namespace Financials
    Public Class FinancialAccountChartEntry
        Inherits BusinessSuiteBase

#Region " Contructor "
        Public Sub New()
            MyBase.New()
        End Sub
#End Region

#Region " Overrides "
        Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As System.Collections.Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)
            ' Nothing is maintained when this business object has no expanded hierarchy.
            If HierarchicalTableTool.HasExpandedHierarchy(dbs.Portal, BusinessObject.GUID) Then
                ' A new item has no numeric id yet, so a ResolveID built from UniqueId stands for
                ' the id when the script runs.
                If ID = 0 Then
                    ' create a expanded Hierarchy for the newly created item.
                    HierarchicalTableTool.AddExpandedHierarchy(dbs, Properties("FinancialAccountStructure_Parent_FinancialAccountStructure_ID").Value, New ResolveID(UniqueId))
                ElseIf Properties("FinancialAccountStructure_Parent_FinancialAccountStructure_ID").HasChanged Then
                    ' maintain the parent relation ship.
                    Tools.HierarchicalTableTool.ChangeExpandedHierarchyParents(dbs, CLng(Properties("FinancialAccountStructure_Parent_FinancialAccountStructure_ID").Value), ID)
                End If
            End If
        End Sub
#End Region

#Region "public overridables"
        ''' <summary>
        ''' The removal is added to DeleteInfo.AdditionalDBScript, so it runs together with the
        ''' delete.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ByVal ItemID As Long, BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
            If Tools.HierarchicalTableTool.HasExpandedHierarchy(DeleteInfo.Portal, BOI.GUID) Then
                Tools.HierarchicalTableTool.RemoveExpandedHierarchy(DeleteInfo.AdditionalDBScript, ItemID)
            End If
        End Sub
#End Region

#Region "callable actions"
        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Creates the expanded hierarchy of all financial account structures.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------
        <CallableAction(CallableActionMode.None)>
        Public Sub CreateExpandedHierarchy()
            Dim dbs As DBScript = Portal.CreateDBScript()
            Try
                ' The transaction is committed when the script executes, so the rebuild is written
                ' as one unit.
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                ' Selects structures of the three business objects whose GUIDs match the general
                ' ledger account, group and formula constants in
                ' FinancialAccountChartFormulaEntry.
                Dim structureTable As Tools.Table = GetTable("SELECT * FROM terpFinancialAccountsStructures WHERE FinancialAccountStructure_BOID IN (SELECT Item_ID FROM tbw2Items WHERE Item_GUID IN ('ebd903f2-ddae-4c09-8dfe-4e298631bb70', 'ea54a8d3-361e-485c-9473-75120ec359fa', '1fd54848-22fd-44f5-8dae-4667f98d41e5'))")
                ' The columns passed are the id, the parent id and the node order used to build
                ' the hierarchy.
                Call New Tools.HierarchicalTableTool(Portal, structureTable, "FinancialAccountStructure_ID", "FinancialAccountStructure_Parent_FinancialAccountStructure_ID", "FinancialAccountStructure_NodeOrder").CreateExpandedHierarchy(dbs)
                dbs.Execute()
            Finally
                ' The script is disposed even if the query or Execute throws.
                dbs.Dispose()
                dbs = Nothing
            End Try
        End Sub
#End Region


    End Class

End Namespace
