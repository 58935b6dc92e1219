' Business objects for website structures and their content. Structure items keep an expanded
' hierarchy table in step with their parent links. On save a new item is added under its parent,
' or an existing one is moved when its parent changed. On delete the item is removed, and a
' callable action rebuilds the whole table. Each of these steps runs only when
' HierarchicalTableTool reports an expanded hierarchy for the object's GUID. Content items copy
' captions and descriptions from a text block, chosen through a browse dialog or taken from the
' stored link.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database

Namespace Websites

    Public Class WebsiteBase
        Inherits BusinessSuiteBase

        '' Besitzt kein Add-In

    End Class

    Public Class WebsiteStructureBase
        Inherits BusinessSuiteBase

        Protected Overrides Sub OnSaveInternal(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            ' This runs after the base save, so the item's own write is already in the script. It
            ' does nothing when this object keeps no expanded hierarchy.
            If HierarchicalTableTool.HasExpandedHierarchy(dbs.Portal, MyBase.BusinessObject.GUID) = False Then Exit Sub

            ' ID 0 means the item has no database ID yet, so it is referenced through a ResolveID
            ' built from its UniqueId.
            If ID = 0 Then
                HierarchicalTableTool.AddExpandedHierarchy(dbs, Properties("WebsiteStructure_Parent_WebsiteStructure_ID").Value, New ResolveID(UniqueId))
            Else
                ' Existing items change the hierarchy only when their parent link changed.
                If Properties("WebsiteStructure_Parent_WebsiteStructure_ID").HasChanged = True Then HierarchicalTableTool.ChangeExpandedHierarchyParents(dbs, CLng(Properties("WebsiteStructure_Parent_WebsiteStructure_ID").Value), ID)
            End If
        End Sub

        ''' <summary>
        ''' Entfernt ein Element aus der erweiterten Hierarchie.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
            If HierarchicalTableTool.HasExpandedHierarchy(DeleteInfo.Portal, BOI.GUID) = False Then Exit Sub

            ' Removal is added to the delete's additional script rather than executed here.
            HierarchicalTableTool.RemoveExpandedHierarchy(DeleteInfo.AdditionalDBScript, ItemID)
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub CreateExpandedHierarchy()
            ' The rebuild is queued in one transaction and reaches the database only at Execute.
            ' Using disposes the script even when building fails.
            Using DBS As DBScript = Portal.CreateDBScript
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()

                ' Only structure rows whose business object is one of two fixed item GUIDs are
                ' loaded.
                Dim dtl = GetTable("SELECT * FROM terpWebsitesStructures WHERE WebsiteStructure_BOID IN (SELECT Item_ID FROM tbw2Items WHERE Item_GUID IN ('99de87fa-e0ea-4bf0-86e9-4fc1bec8bb5e', '5c73af50-5b32-4d71-b39f-75d34b43693e'))") '(Strukturverzeichnis, Produktdokumente))")
                ' The tree is read from the ID, parent ID and node-order columns.
                Dim hht As New HierarchicalTableTool(Portal, dtl, "WebsiteStructure_ID", "WebsiteStructure_Parent_WebsiteStructure_ID", "WebsiteStructure_NodeOrder")
                hht.CreateExpandedHierarchy(DBS)

                DBS.Execute()
            End Using
        End Sub

    End Class

    Public Class WebsiteStructureContentBase
        Inherits BusinessSuiteBase

        <CallableAction(CallableActionMode.None)>
        Public Sub ReplaceTextWithTextBlock()
            Dim button As BW2Browser.Forms.MessageBoxButton
            ' Browse reports through button how the dialog closed; the returned ID is used only
            ' after OK.
            Dim TextBlockID As Long = Browse("79f6fe05-f7b2-4a56-9574-7c80fa1be761", 0, "", "", button)

            If button = BW2Browser.Forms.MessageBoxButton.OK Then GetValuesFromTextBlock(TextBlockID)
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub ReplaceTextAndLinkWithTextBlock()

            Dim button As BW2Browser.Forms.MessageBoxButton
            Dim TextBlockID As Long = Browse("79f6fe05-f7b2-4a56-9574-7c80fa1be761", 0, "", "", button)

            If button = BW2Browser.Forms.MessageBoxButton.OK Then
                ' The chosen block is stored as the link before copying, so
                ' ReplaceTextWithLinkedTextBlock can refresh from it later.
                Properties("WebsiteStructureContent_Source_TextBlock_ID").Value = TextBlockID
                GetValuesFromTextBlock(TextBlockID)
            End If

        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub ReplaceTextWithLinkedTextBlock()
            ' A link of 0 makes GetValuesFromTextBlock return without changing anything.
            GetValuesFromTextBlock(CLng(Properties("WebsiteStructureContent_Source_TextBlock_ID").Value))
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub RemoveLinkWithTextBlock()
            ' Only the link is cleared; captions and descriptions already copied stay.
            Properties("WebsiteStructureContent_Source_TextBlock_ID").Value = 0
        End Sub

        Protected Sub GetValuesFromTextBlock(ByVal TextBlockID As Long)
            ' 0 means no block was chosen or linked, so nothing is opened.
            If TextBlockID = 0 Then Exit Sub
            Dim BO As BusinessItem = OpenItem(TextBlockID, BusinessItem.OpenStyle.Normal, Nothing)

            ' Language slots 01 to 10 are checked. A slot is copied only when this object has its
            ' caption property, and then its description is copied without a separate check.
            For I As Integer = 1 To 10
                If Properties.Exists("Caption_Caption" & Format(I, "00")) = True Then
                    Properties("Caption_Caption" & Format(I, "00")).Value = BO.Properties("Caption_Caption" & Format(I, "00")).Value
                    Properties("Description_Description" & Format(I, "00")).Value = BO.Properties("Description_Description" & Format(I, "00")).Value
                End If
            Next I

            ' Closes the opened text block after all slots are copied.
            BO.Close()
        End Sub

    End Class

End Namespace
