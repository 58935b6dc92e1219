' Warehouse packing contracts: one service supplies the packing date for a document item, and the
' other proposes warehouse items either for one item and quantity or for a batch, returned as
' item-proposal pairs.
Imports System.Collections.Generic

Namespace Warehouse
Public Interface IPackingDateService
    Function GetPackingDate(itemToPack As PackingDocument.PackingDocumentItem) As Date
End Interface

Public Interface IPackingProposal
    Function SelectWarehouseItems(documentItem As PackingDocument.PackingDocumentItem, quantity As Decimal) As PackingProposalItemCollection
    Function SelectWarehouseItems(documentItems As IReadOnlyList(Of PackingDocument.PackingDocumentItem)) As List(Of (PackingDocument.PackingDocumentItem, PackingProposalItemCollection))
End Interface
End Namespace
