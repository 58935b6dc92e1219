' The purchase side of the "process to" step. It takes the source item, the items checked in the
' dialog's tree grid and the quantities the user edited. It hands them to a
' PurchaseDocumentConversion, which creates the target document, and then opens that document for
' writing. GetConversion and OnAfterProcessTo are overridable hooks at the start and end of this
' flow. IsEditable limits editing to rows of a single item business object type.
Imports System.Text
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Constants
Imports Nortavex.BW2Client.Extensions

Namespace Purchase.Documents
    Public Class ProcessTo_Base
        Inherits BusinessSuite.SalesPurchaseBase.Documents.ProcessTo_Base

        ''' <summary>
        ''' Subclasses can override this to return a different conversion for the same source and
        ''' target GUIDs.
        ''' </summary>
        Protected Overridable Function GetConversion(aSourceDocumentBoGuid As String, aTargetDocumentBoGuid As String) As PurchaseDocumentConversion
            Return New PurchaseDocumentConversion(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
        End Function

        Protected Overrides Sub ProcessTo(documentGuid As String)
            Dim conv As PurchaseDocumentConversion = GetConversion(CType(Properties("Runtime_Source_BusinessObject_Guid").Value, String), documentGuid)
            ' The single source item ID is passed as a one-element array of the originals to
            ' convert.
            Dim sol() As Long = {CType(Properties("Runtime_Source_Item_ID").Value, Long)}
            Dim l As New List(Of Long)
            Dim t1 As TreeGrid = CType(Host.Control($"TG{Prefix}DocumentItems"), TreeGrid)
            Dim sb As New Text.StringBuilder
            For ic As Integer = 0 To t1.InnerTable.RowCount - 1
                ' Only rows whose check column holds 2 are collected, by their ID column, as the
                ' line restrictions.
                If CType(t1.InnerTable.GetValue(ic, $"{Prefix}DocumentItem_Checked"), Integer) = 2 Then l.Add(CType(t1.InnerTable.GetValue(ic, t1.IDColumn), Long))
            Next
            Dim modifiedItemQuantities = New Dictionary(Of Long, Decimal)
            For Each kvp As KeyValuePair(Of String, Object) In m_htModifiedData
                Dim key = kvp.Key
                If key.Contains("DocumentItem_Quantity") Then
                    ' A key has the form "<itemId>.<property>", so
                    ' "42.PurchaseDocumentItem_Quantity" gives item 42. Dictionary.Add throws if
                    ' two keys give the same item ID.
                    Dim itemId As Long = CLng(key.Substring(0, key.IndexOf("."c)))
                    modifiedItemQuantities.Add(itemId, CDec(kvp.Value))
                End If
            Next
            ' The unique ID of the new document is passed on to OnAfterProcessTo.
            Dim newDocumentUniqueId = conv.ConvertDocuments(sol, l, modifiedItemQuantities)
            OnAfterProcessTo(newDocumentUniqueId)
        End Sub

        Protected Overrides Function IsEditable(t As Table, ix As Integer, bDefault As Boolean) As Boolean
            If bDefault Then
                Dim id = CType(t.GetValue(ix, "PurchaseDocumentItem_BOID"), Long)
                ' When the base class would allow editing, a row whose business object GUID
                ' differs from this one product item GUID is made read-only. A false default stays
                ' false. PurchaseDocumentConversion copies lines of this same GUID.
                If Portal.ConfigurationInfo.BusinessObjectInfos(id).GUID <> "0fb786a4-8f12-4287-b413-9b0b65c2b669" Then Return False
            End If
            Return bDefault
        End Function

        Protected Overridable Sub OnAfterProcessTo(targetDocumentGuid As String)
            ' Opens the new document for writing and shows it at once.
            Portal.OpenItem(targetDocumentGuid, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite).Show()
        End Sub

    End Class
End Namespace
