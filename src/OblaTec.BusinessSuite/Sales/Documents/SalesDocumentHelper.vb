' Groups two shared routines for sales documents. One turns selected document IDs that are not in
' the to-process list into document numbers. The other rebuilds requisition notes. It finds open
' notes for the given documents and lets the user pick, in a dialog, which items' notes to
' overwrite. Then, in one transaction, it deletes the picked open notes, posts a delete event, and
' creates a new open standard note for each qualifying item, except those whose open note was
' kept.
Imports System.Collections.Generic
Imports System.Linq
Imports OblaTec.BW2Browser
Imports BW2Global = OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects.TableObject
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports Nortavex.Business

Namespace Sales.Documents
    Public Class SalesDocumentHelper
        ''' <summary>
        ''' Collects the selected IDs that are missing from toProcessSdIds and looks up their
        ''' document numbers. For example, selected {1,2,3} with {2} to process queries the numbers
        ''' of 1 and 3. When nothing is ignored, no query runs and the list comes back empty.
        ''' </summary>
        Public Shared Function GetSalesDocumentNumbersToIgnore(selectedSdIds As Long(), toProcessSdIds As Generic.List(Of Long)) As Generic.List(Of Long)
            Dim ignoredSdNumbers As New Generic.List(Of Long)
            Dim ignoredSdIds As New Generic.List(Of Long)
            For Each sdId As Long In selectedSdIds
                If Not toProcessSdIds.Contains(sdId) Then ignoredSdIds.Add(sdId)
            Next

            If ignoredSdIds.Count > 0 Then
                ' get names for ignored sd
                Dim documentNumbers As Object() = Portal.CurrentInstance.GetSQLValues("SELECT SalesDocument_Number FROM terpSalesDocuments WHERE SalesDocument_ID IN (" & TextConverter.Join(ignoredSdIds.ToArray, ",") & ")")
                For Each documentNumber As Object In documentNumbers
                    ignoredSdNumbers.Add(CLng(documentNumber))
                Next
            End If
            Return ignoredSdNumbers
        End Function

        Public Shared Sub GenerateRequisitionNotes(salesDocumentIds As Long())
            ' An empty array leaves before any query, dialog or message.
            If salesDocumentIds.Length = 0 Then
                Exit Sub
            End If
            ' This comma-joined ID list is reused in every query below.
            Dim sSDs As String = TextConverter.Join(salesDocumentIds, ",")

            'ReqNote type cannot be changed from BusinessObject.
            Dim doneStatusId As Long = Portal.CurrentInstance.GetItemIDbyGUID("6c90012a-72b5-49f7-a846-216ab5aea962")

            'Delete existing requisition notes (Status <> Done) for given sales documents
            Dim sSQL As String = "SELECT ProductVariantDemandItem_SalesDocumentItem_ID FROM terpProductsVariantsDemandsItems WHERE ProductVariantDemandItem_BOID = " &
                Portal.CurrentInstance.GetItemIDbyGUID("66c94855-c8b0-4d1c-a9bd-0e6f43237f64") &
                " AND ProductVariantDemandItem_SalesDocument_ID IN (" & sSDs & ") AND ProductVariantDemandItem_Status_Dimension_ID <> " & doneStatusId
            ' Lists the sales document items that already have an open requisition note, meaning
            ' any note whose status is not the done status.
            Dim table As Table = Portal.CurrentInstance.GetTable(sSQL)
            Dim deletedSDIs As List(Of Long) = Nothing
            Dim deletedReqNotesSDIDs = New List(Of Long)()
            If table IsNot Nothing AndAlso table.RowCount > 0 Then
                ' The overwrite dialog is filtered to these documents. After it closes, its
                ' OverwriteProposalsForDocumentItemIds holds the items whose open notes are to be
                ' replaced.
                Dim bo = Portal.CurrentInstance.CreateItem("d7333637-e665-46e2-ad09-f67b365222db", False)
                bo.Properties.Item("Runtime_WhereDocumentIdIn").Value = salesDocumentIds
                bo.ShowDialog()
                deletedSDIs = CType(bo, SalesPurchaseBase.Documents.OverwritePurchaseProposals).OverwriteProposalsForDocumentItemIds
                'deleted existing requisition notes
                For row = 0 To table.RowCount - 1
                    Dim sdiId = CLng(table.GetValue(row, 0))
                    ' Items that have an open note the user did not choose to overwrite are
                    ' recorded here, and the generation loop skips them. Zero item IDs are
                    ' ignored.
                    If sdiId <> 0 AndAlso Not deletedSDIs.Contains(sdiId) Then
                        deletedReqNotesSDIDs.Add(sdiId)
                    End If
                Next
            End If

            'Generate requisition notes for all sales document items requiring part purchase
            Dim sdiWhere = "ProductVariant_PartPurchase = 1" &
                " AND ProductVariant_RequiresDisposition = 0" & ' it seems that this is a leftover from older BW2 logic which stated something like: you can freely choose to buy parts for disposition from any original SDs
                " AND SalesDocumentItem_IncludeInSum = 1" &
                " AND (SalesDocumentItem_IsOption IS NULL OR SalesDocumentItem_IsOption <> 1)" &
                " AND SalesDocument_ID IN (" & sSDs & ")"
            ' The columns are read by name in the loop below, so the aliases must stay as written.
            sSQL = "SELECT SalesDocument_ID, SalesDocument_CompanySite_ID, SalesDocumentItem_ID, SalesDocumentItem_Quantity, ProductVariant_ID" &
                ", SalesDocumentItem_Warehouse_ID" &
                " FROM terpSalesDocumentsItems" &
                " INNER JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID" &
                " INNER JOIN terpProductsVariants ON SalesDocumentItem_ProductVariant_ID = ProductVariant_ID" &
                " WHERE " & sdiWhere
            table = Portal.CurrentInstance.GetTable(sSQL)
            ' When no item qualifies, only a message is shown. The deletions picked in the dialog
            ' are queued only inside this branch, so they do not happen either.
            If table.RowCount > 0 Then
                Using dbs As DBScript = Portal.CurrentInstance.CreateDBScript
                    ' The transaction begins before any delete or save is queued, and it commits
                    ' when the script executes, so deletions and new notes are written together.
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()

                    'Delete existing requisition notes (Status <> Done) for given sales documents
                    If deletedSDIs IsNot Nothing AndAlso deletedSDIs.Count > 0 Then
                        Dim deletedSDIIDs As String = TextConverter.Join(deletedSDIs.ToArray, ",")
                        sSQL = "SELECT ProductVariantDemandItem_ID FROM terpProductsVariantsDemandsItems "
                        sSQL &= "WHERE ProductVariantDemandItem_SalesDocumentItem_ID IN (" & deletedSDIIDs & ")"
                        ' The ids are selected before the delete is queued, so the server event
                        ' below can still name the notes after their rows are gone. Only open
                        ' requisition notes are selected; done ones stay.
                        dbs.AddSelect("DeletedReqNoteIds", sSQL & " AND ProductVariantDemandItem_BOID = @1 AND ProductVariantDemandItem_Status_Dimension_ID <> @2", Portal.CurrentInstance.GetItemIDbyGUID("66c94855-c8b0-4d1c-a9bd-0e6f43237f64"), doneStatusId)
                        ' The delete runs only when the select found rows.
                        dbs.AddIf(BW2Global.DBCondition.NonEmpty, "DeletedReqNoteIds")
                        dbs.AddDeleteItemsUnchecked("SELECT ProductVariantDemandItem_ID FROM terpProductsVariantsDemandsItems WHERE ProductVariantDemandItem_ID IN ([{ForEach.ResultSet.DeletedReqNoteIds.ProductVariantDemandItem_ID}])", Portal.CurrentInstance.GetItemIDbyGUID("66c94855-c8b0-4d1c-a9bd-0e6f43237f64"))
                        dbs.AddEndIf()
                        'post Server Event Type: Deleted Sales Document Item (OverwriteProposal - ServerEventEnum = 12)
                        Portal.CurrentInstance.PostServerEvent(dbs, BW2Global.ServerEventEnum.DeleteEvent, "[{ForEach.ResultSet.DeletedReqNoteIds.ProductVariantDemandItem_ID}]", CStr(Portal.CurrentInstance.GetItemIDbyGUID("66c94855-c8b0-4d1c-a9bd-0e6f43237f64")), Long.MaxValue, Long.MaxValue, "", "")
                    End If

                    ' Type and status IDs are looked up once and reused for every new note.
                    Dim type_standard As Long = Portal.CurrentInstance.GetItemIDbyGUID("c22dda28-48c6-416e-bbed-570ab5c0fe2f")
                    Dim status_open As Long = Portal.CurrentInstance.GetItemIDbyGUID("3409b078-df0f-4c31-9d4c-f1c82fb2a2df")

                    'Generate requisition note for each part requiring purchase (assume product variant sales prize for purchase - do not care about disposition)
                    For row = 0 To table.RowCount - 1
                        Dim sdi_ID As Long = CLng(table.GetValue(row, "SalesDocumentItem_ID"))
                        ' An item is skipped only when it kept an existing open note. Items whose
                        ' note is overwritten, and items without an open note, get a new one.
                        If deletedReqNotesSDIDs Is Nothing OrElse (deletedReqNotesSDIDs IsNot Nothing AndAlso Not deletedReqNotesSDIDs.Contains(sdi_ID)) Then
                            Dim biReqNote As BusinessItem = Portal.CurrentInstance.CreateItem("66c94855-c8b0-4d1c-a9bd-0e6f43237f64", True)
                            biReqNote.Properties.Item("ProductVariantDemandItem_CompanySite_ID").ManagedValue = CLng(table.GetValue(row, "SalesDocument_CompanySite_ID"))
                            biReqNote.Properties.Item("ProductVariantDemandItem_ProductVariant_ID").ManagedValue = CLng(table.GetValue(row, "ProductVariant_ID"))
                            biReqNote.Properties.Item("ProductVariantDemandItem_Quantity").ManagedValue = CDec(table.GetValue(row, "SalesDocumentItem_Quantity"))
                            Dim wh_ID As Long = CLng(table.GetValue(row, "SalesDocumentItem_Warehouse_ID"))
                            ' A zero warehouse leaves the note's warehouse property unset.
                            If wh_ID <> 0 Then
                                biReqNote.Properties.Item("ProductVariantDemandItem_Warehouse_ID").ManagedValue = wh_ID
                            End If

                            ' The current user becomes the note's personnel.
                            biReqNote.Properties.Item("ProductVariantDemandItem_Personnel_ID").ManagedValue = Portal.CurrentInstance.User.ID
                            biReqNote.Properties.Item("ProductVariantDemandItem_Status_Dimension_ID").ManagedValue = status_open
                            biReqNote.Properties.Item("ProductVariantDemandItem_Type_Dimension_ID").ManagedValue = type_standard
                            biReqNote.Properties.Item("ProductVariantDemandItem_SalesDocument_ID").ManagedValue = CLng(table.GetValue(row, "SalesDocument_ID"))
                            biReqNote.Properties.Item("ProductVariantDemandItem_SalesDocumentItem_ID").ManagedValue = sdi_ID
                            ' The save is queued into the shared script and not executed on its
                            ' own.
                            biReqNote.SaveAndCloseToDBScript(dbs, False)
                        End If
                    Next
                    ' Runs all queued deletes, events and saves inside the transaction begun
                    ' above.
                    dbs.Execute()
                End Using
            Else
                Portal.CurrentInstance.Application.StartItem.MsgBox("GenerateRequisitionNotes_NothingToGenerate", "", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
            End If

        End Sub
    End Class

End Namespace
