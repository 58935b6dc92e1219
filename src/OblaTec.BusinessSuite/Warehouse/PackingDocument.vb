' Base class for a document being packed. It holds a list of item objects that subclasses fill
' through AddItem, together with an expected total in m_TotalDocumentItemCount. IsCompletelyPacked
' needs the loaded count to match that total and every item to report itself packed. Items compare
' Quantity with DeliveredQuantity, or use the result captured when they were saved. Close closes
' every item, then empties the list and resets the total.
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.Database

Namespace Warehouse
    Public Class PackingDocument
        Protected Shared ts As New System.Diagnostics.TraceSource("Business.Logistics.Packing")

        Private m_DocumentItems As New List(Of PackingDocumentItem)
        ''' <summary>
        ''' Expected number of items, set by subclasses; it can differ from ItemCount when not all
        ''' items are loaded.
        ''' </summary>
        Protected m_TotalDocumentItemCount As Integer

#Region " Properties "

#Region " Read-Only "

        ''' <summary>
        ''' Returning Nothing from a Long property yields 0; subclasses override these to supply
        ''' real values.
        ''' </summary>
        Public Overridable ReadOnly Property Id() As Long
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property CompanyId() As Long
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property CompanySiteId() As Long
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Here Nothing means a Nullable with no value, not a default date.
        ''' </summary>
        Public Overridable ReadOnly Property TargetDeliveryDate() As DateTime?
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region " Functions "

        Protected Sub AddItem(ByVal documentItem As PackingDocumentItem)
            m_DocumentItems.Add(documentItem)
        End Sub

        Protected Sub ClearItem()
            m_DocumentItems.Clear()
        End Sub

        ''' <summary>
        ''' Counts only the items added so far, not m_TotalDocumentItemCount.
        ''' </summary>
        Public ReadOnly Property ItemCount() As Integer
            Get
                Return m_DocumentItems.Count
            End Get
        End Property

        Public Overridable ReadOnly Property DocumentItems() As IEnumerable(Of PackingDocumentItem)
            Get
                Return m_DocumentItems
            End Get
        End Property

        ''' <summary>
        ''' Example: with a total of 3 and only 2 loaded items, the result is False even if both are
        ''' packed. With a total of 0 and no items, it is True.
        ''' </summary>
        Public Overridable ReadOnly Property IsCompletelyPacked() As Boolean
            Get
                If m_TotalDocumentItemCount <> m_DocumentItems.Count Then
                    Return False
                End If

                ' Iterates through the overridable DocumentItems, so a subclass that overrides
                ' that property changes what is checked here.
                For Each di As PackingDocumentItem In DocumentItems
                    If Not di.IsCompletelyPacked Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Public Overridable Sub SetNextStatus()
        End Sub

        Public Overridable Sub SaveAndCloseToDBScript(ByVal dbs As DBScript)
        End Sub

#End Region

#End Region

        Public Overridable Sub Close()
            CloseDocumentItems()
        End Sub

        ''' <summary>
        ''' Each item's Close runs before the list is cleared; the reset total of 0 means an emptied
        ''' document then reports completely packed.
        ''' </summary>
        Protected Overridable Sub CloseDocumentItems()
            Dim bi As PackingDocumentItem

            For Each bi In DocumentItems
                bi.Close()
            Next

            m_DocumentItems.Clear()
            m_TotalDocumentItemCount = 0
        End Sub

        ''' <summary>
        ''' Abstract item that keeps a link to its owning document; subclasses must supply ID,
        ''' product variant, Quantity and DeliveredQuantity.
        ''' </summary>
        Public MustInherit Class PackingDocumentItem
            Protected Shared ts As New System.Diagnostics.TraceSource("Business.Logistics.Packing")

            Private m_Document As PackingDocument
            ''' <summary>
            ''' Packed state captured in SaveAndCloseToDBScript; without a value IsCompletelyPacked
            ''' compares the quantities live.
            ''' </summary>
            Private m_SavedCompletelyPacked As Boolean?

#Region " Properties "

            Public Sub New(ByVal document As PackingDocument)
                m_Document = document
            End Sub

            Public ReadOnly Property Document() As PackingDocument
                Get
                    Return m_Document
                End Get
            End Property

#Region " Read-Only "

            Public MustOverride ReadOnly Property Id() As Long

            Public Overridable ReadOnly Property WarehouseId() As Long
                Get
                    Return Nothing
                End Get
            End Property

            Public Overridable ReadOnly Property TargetDeliveryDate() As DateTime?
                Get
                    Return Nothing
                End Get
            End Property

#End Region

            Public MustOverride ReadOnly Property ProductVariantId() As Long

#Region " Functions, Values "

            Public Overridable ReadOnly Property WarehouseItemReferenceColumnName() As String
                Get
                    Return Nothing
                End Get
            End Property

            ''' <summary>
            ''' Defaults to True; subclasses override it when an item does not need delivery.
            ''' </summary>
            Public Overridable ReadOnly Property RequiresDelivery() As Boolean
                Get
                    Return True
                End Get
            End Property

            Public MustOverride ReadOnly Property Quantity() As Decimal

            Public MustOverride Property DeliveredQuantity() As Decimal

#End Region

#End Region

            ''' <summary>
            ''' Only records whether the quantities matched at save time; the dbs argument is not
            ''' used in this class.
            ''' </summary>
            Public Overridable Sub SaveAndCloseToDBScript(ByVal dbs As DBScript)
                m_SavedCompletelyPacked = (Quantity = DeliveredQuantity)
            End Sub

            Public Overridable Sub Close()
            End Sub

            ''' <summary>
            ''' After a save the stored result wins, so later changes to DeliveredQuantity no longer
            ''' affect it.
            ''' </summary>
            Public Overridable ReadOnly Property IsCompletelyPacked() As Boolean
                Get
                    If m_SavedCompletelyPacked.HasValue Then
                        Return m_SavedCompletelyPacked.Value
                    End If

                    ' Exact equality is required: Quantity 5 with 5 delivered gives True, while 3
                    ' or 6 delivered gives False.
                    Return (Quantity = DeliveredQuantity)
                End Get
            End Property

        End Class

    End Class
End Namespace
