' Maps business object GUIDs to short document-kind codes, and lazily builds holder objects that
' turn GUID constants into portal item IDs. Each outer class exposes a shared BOID or ID property.
' On first read it creates its nested ID_Class from Portal.CurrentInstance and caches it in m_ID,
' and every later read returns that same instance. The status classes pair a GUID class of string
' constants with an ID_Class of same-named Int64 fields, and the constructor fills these by
' reflection. The combined sales/purchase classes do not resolve IDs themselves; they forward to
' the sales or purchase holder according to a prefix string.
Imports OblaTec.BW2Browser

Namespace SalesPurchaseBase

    Public Class SalesPurchaseDocuments

        ''' <summary>
        ''' Returns a code such as "Order" or "Invoice" for a business object GUID. Cases are tested
        ''' from top to bottom and the first match wins. Fixed object GUIDs and the Nortavex
        ''' constants are checked before the slower configuration lookup in Case Else. For example,
        ''' the Order constant returns "Order" without ever reaching the group checks.
        ''' </summary>
        Public Shared Function DocumentCode(ByVal boGuid As String) As String
            Select Case boGuid
                ' This literal is the same GUID that SalesDocuments.ID_Class resolves into Offers.
                Case "eb55afa4-b8e9-4e7f-904a-01f8ed52baed"
                    Return "Offer"
                Case Nortavex.Business.Constants.Sales.Objects.Order.Guid
                    Return "Order"
                ' Contracts and contract versions share the code "Abo", so callers cannot tell
                ' them apart by code alone.
                Case Nortavex.Business.Constants.Sales.Objects.Contract.Guid, Nortavex.Business.Constants.Sales.Objects.ContractVersion.Guid
                    Return "Abo"
                Case Nortavex.Business.Constants.Sales.Objects.DeliveryNote.Guid, Nortavex.Business.Constants.Sales.Objects.SupportRequestDeliveryNote.Guid
                    Return "DeliveryNote"
                Case Nortavex.Business.Constants.CustomerServices.Objects.RentalNote.Guid
                    Return "Rental"
                Case "f7bb890d-c2eb-4867-8e9f-09c36a11419e"
                    Return "CreditNote"
                ' This literal is the GUID resolved into PurchaseDocuments Orders, so purchase
                ' orders get the same "Order" code as sales orders.
                Case "21fdb334-c54e-4728-8d08-e2ae00d24156"
                    Return "Order"
                ' This literal is the GUID resolved into PurchaseDocuments Invoices.
                Case "342d83f4-b83c-4b0b-8815-5088b192b7e2"
                    Return "Invoice"
                Case "2b758ce3-0d4c-4a32-8fd6-6dd3b59a82a5"
                    Return "CreditNote"
                Case Nortavex.Business.Constants.Purchase.Objects.RequestForQuotation.Guid
                    Return "RequestForQuotation"
                Case Else
                    ' When no direct GUID matches, the object's group membership decides the code,
                    ' in this order: either of two groups gives "Invoice", then one group gives
                    ' "CreditNote", then one gives "Order". An object that belongs to several of
                    ' these groups therefore gets the code of the first group checked.
                    If Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(boGuid).IsInGroup("66290d02-35d2-44c4-b41b-4be250008eb1") OrElse _
                       Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(boGuid).IsInGroup("0c3e8197-97e8-4700-8c40-8b5be4c422b4") Then
                        Return "Invoice"
                    ElseIf Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(boGuid).IsInGroup("a5fe8d04-a93c-4a2b-af6f-09c2bb2d8104") Then
                        Return "CreditNote"
                    ElseIf Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(boGuid).IsInGroup("3e614930-2f99-4164-a843-89f65ae2bd09") Then
                        Return "Order"
                    Else
                        ' Any object outside every listed GUID and group gives Nothing, so callers
                        ' must handle a missing code.
                        Return Nothing
                    End If
            End Select
        End Function


        ''' <summary>
        ''' Converts a numeric item ID back to its GUID through the portal, then uses the GUID
        ''' overload. Both overloads therefore return the same code for the same object.
        ''' </summary>
        Public Shared Function DocumentCode(ByVal boid As Int64) As String
            Return DocumentCode(Portal.CurrentInstance.GetItemGUIDbyID(boid))
        End Function

        ''' <summary>
        ''' Created on first access from whatever Portal.CurrentInstance is at that moment and
        ''' cached for the rest of the process. Later reads never look at the portal again, so the
        ''' portal must be available before the first read.
        ''' </summary>
        Public Shared ReadOnly Property BOID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(System.Guid))
                End If
                Return m_ID
            End Get
        End Property

        ''' <summary>
        ''' The cache shared by every reader of BOID. It stays Nothing until the first read of the
        ''' property.
        ''' </summary>
        Private Shared m_ID As ID_Class

        ''' <summary>
        ''' Declares no ID fields of its own. Its indexed properties forward to SalesDocuments or
        ''' PurchaseDocuments, so one call site can serve both sides by passing a prefix.
        ''' </summary>
        Public Class ID_Class

            ''' <summary>
            ''' For each public String field of t, it looks for a public field with the same name on
            ''' this ID_Class. If one exists, it stores there the portal item ID for the GUID held
            ''' in t's field. For example, DocumentEditStatus.GUID.Released is resolved into
            ''' ID_Class.Released.
            ''' </summary>
            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        ' GetField returns Nothing when this class has no public field with that
                        ' name, so constants in t without a matching field are skipped instead of
                        ' failing.
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            ' GetValue is called with Nothing because the source fields are read
                            ' as Shared or Const members, which need no instance.
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Because this is the Default property, BOID("sales") can be written without the
            ''' property name. "sales" is compared without regard to case, so "Sales" is routed to
            ''' SalesDocuments. Any other value, Nothing included, falls through to
            ''' PurchaseDocuments.
            ''' </summary>
            Default Public ReadOnly Property DeliveryNotes(ByVal prefix As String) As String
                Get
                    If String.Equals(prefix, "sales", StringComparison.InvariantCultureIgnoreCase) Then
                        Return SalesDocuments.BOID.DeliveryNotes
                    Else
                        Return PurchaseDocuments.BOID.DeliveryNotes
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Uses the same routing as DeliveryNotes, but because it is not the default property
            ''' it must be called by name, for example BOID.Invoices("purchase").
            ''' </summary>
            Public ReadOnly Property Invoices(ByVal prefix As String) As String
                Get
                    If String.Equals(prefix, "sales", StringComparison.InvariantCultureIgnoreCase) Then
                        Return SalesDocuments.BOID.Invoices
                    Else
                        Return PurchaseDocuments.BOID.Invoices
                    End If
                End Get
            End Property
        End Class
    End Class

    ''' <summary>
    ''' The item-level counterpart of SalesPurchaseDocuments. It only forwards Products to the sales
    ''' or purchase items holder according to the prefix.
    ''' </summary>
    Public Class SalesPurchaseDocumentsItems

        Public Shared ReadOnly Property BOID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(System.Guid))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        Public Class ID_Class

            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
            End Sub

            ''' <summary>
            ''' The same rule applies as in the document class: only a case-insensitive "sales"
            ''' picks the sales side, and every other prefix gets the purchase products.
            ''' </summary>
            Default Public ReadOnly Property Products(ByVal prefix As String) As String
                Get
                    If String.Equals(prefix, "sales", StringComparison.InvariantCultureIgnoreCase) Then
                        Return SalesDocumentsItems.BOID.Products
                    Else
                        Return PurchaseDocumentsItems.BOID.Products
                    End If
                End Get
            End Property
        End Class
    End Class

    ''' <summary>
    ''' Holds the portal IDs of the sales document objects, plus joined ID lists that describe the
    ''' document stages relative to one another.
    ''' </summary>
    Public Class SalesDocuments

        Public Shared ReadOnly Property BOID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(System.Guid))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        Public Class ID_Class
            ''' <summary>
            ''' These are stored as strings so that they can be passed directly to JoinIDList and
            ''' returned as ID lists.
            ''' </summary>
            Public ReadOnly Offers, Orders, DeliveryNotes, Invoices As String

            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
                ' These assignments run after the reflection loop, so they decide the final values
                ' of these four fields whatever the loop wrote.
                Offers = p.GetItemIDbyGUID("eb55afa4-b8e9-4e7f-904a-01f8ed52baed")
                Orders = p.GetItemIDbyGUID("1acef6e3-dc4c-4fc3-8789-a2896089b74d")
                DeliveryNotes = p.GetItemIDbyGUID("4bf5a123-8cee-46fa-b135-6c2ea558c3fc")
                Invoices = p.GetItemIDbyGUID("7265cc81-e817-4790-a3eb-3a7a048498ce")
            End Sub

            ''' <summary>
            ''' The Before properties list the document kinds that come ahead of a stage. Nothing
            ''' precedes orders except offers, delivery notes are preceded by offers and orders, and
            ''' invoices are preceded by offers, orders and delivery notes.
            ''' </summary>
            Public ReadOnly Property BeforeOrders() As String
                Get
                    Return Offers
                End Get
            End Property

            Public ReadOnly Property BeforeDeliveryNotes() As String
                Get
                    Return BW2Browser.TextConverter.JoinIDList(Offers, Orders)
                End Get
            End Property

            Public ReadOnly Property BeforeInvoices() As String
                Get
                    Return BW2Browser.TextConverter.JoinIDList(Offers, Orders, DeliveryNotes)
                End Get
            End Property

            ''' <summary>
            ''' The four document kinds except delivery notes, joined into one list.
            ''' </summary>
            Public ReadOnly Property NotDeliveryNotes() As String
                Get
                    Return BW2Browser.TextConverter.JoinIDList(Offers, Orders, Invoices)
                End Get
            End Property

            ''' <summary>
            ''' Excludes only Invoices, so it produces the same joined list as BeforeInvoices.
            ''' </summary>
            Public ReadOnly Property NotInvoices() As String
                Get
                    Return BW2Browser.TextConverter.JoinIDList(Offers, Orders, DeliveryNotes)
                End Get
            End Property

        End Class
    End Class

    ''' <summary>
    ''' Resolves the sales item objects that count as products, taken from a configured group and
    ''' not from a single GUID.
    ''' </summary>
    Public Class SalesDocumentsItems

        Public Shared ReadOnly Property BOID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(System.Guid))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        Public Class ID_Class
            Public ReadOnly Products As String

            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
                ' MembersID is the group's member IDs taken from configuration, so adding an item
                ' object to this group changes Products without any code change.
                Products = p.ConfigurationInfo.BusinessObjectGroupInfos("3fe286ee-c75f-48dc-9c73-1775b0205911").MembersID
            End Sub

        End Class
    End Class

    ''' <summary>
    ''' The purchase counterpart of SalesDocuments. It has the same fields and the same Before and
    ''' Not list properties, built from purchase objects.
    ''' </summary>
    Public Class PurchaseDocuments

        Public Shared ReadOnly Property BOID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(System.Guid))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        Public Class ID_Class
            Public ReadOnly Offers, Orders, DeliveryNotes, Invoices As String

            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
                ' The constructor resolves only Orders and Invoices from fixed GUIDs. These are
                ' the same literals that DocumentCode maps to "Order" and "Invoice".
                Orders = p.GetItemIDbyGUID("21fdb334-c54e-4728-8d08-e2ae00d24156")
                Invoices = p.GetItemIDbyGUID("342d83f4-b83c-4b0b-8815-5088b192b7e2")
            End Sub

            Public ReadOnly Property BeforeOrders() As String
                Get
                    Return Offers
                End Get
            End Property

            Public ReadOnly Property BeforeDeliveryNotes() As String
                Get
                    Return BW2Browser.TextConverter.JoinIDList(Offers, Orders)
                End Get
            End Property

            Public ReadOnly Property BeforeInvoices() As String
                Get
                    Return BW2Browser.TextConverter.JoinIDList(Offers, Orders, DeliveryNotes)
                End Get
            End Property

            Public ReadOnly Property NotDeliveryNotes() As String
                Get
                    Return BW2Browser.TextConverter.JoinIDList(Offers, Orders, Invoices)
                End Get
            End Property

            Public ReadOnly Property NotInvoices() As String
                Get
                    Return BW2Browser.TextConverter.JoinIDList(Offers, Orders, DeliveryNotes)
                End Get
            End Property

        End Class
    End Class

    ''' <summary>
    ''' Resolves purchase item objects that count as products, in the same way as
    ''' SalesDocumentsItems but from another configured group.
    ''' </summary>
    Public Class PurchaseDocumentsItems

        Public Shared ReadOnly Property BOID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(System.Guid))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        Public Class ID_Class
            Public ReadOnly Products As String

            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
                ' Like the sales side, this is a member list of a configuration group rather than
                ' a single item ID.
                Products = p.ConfigurationInfo.BusinessObjectGroupInfos("0a07906d-74f6-491f-8faf-8a8c899f7297").MembersID
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Unlike the document holders, this passes its own GUID class to the constructor, so the
    ''' reflection loop copies every matching constant into the Int64 ID fields.
    ''' </summary>
    Public Class PurchaseInvoiceStatus

        Public Shared ReadOnly Property ID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(PurchaseInvoiceStatus.GUID))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        ''' <summary>
        ''' Each constant name must match an ID_Class field exactly for the constructor to copy its
        ''' ID. Renaming one side alone leaves the other field at zero.
        ''' </summary>
        Public Class GUID
            Public Const NotPaid = "8a804856-3767-4c6f-a3b0-0b37779c8385"
            Public Const DTACreated = "e995c884-fdd6-44b7-a309-5620e2ef81c3"
            Public Const Complete = "2d3f05f2-0623-4f7a-9790-1bd15e4b02b1"
            Public Const BusinessObject = "45b5fdab-6b54-4ecf-95e1-5e8b209faffe"
        End Class

        ''' <summary>
        ''' Each field holds the portal item ID for the constant of the same name in GUID. The
        ''' fields are filled only by the reflection loop.
        ''' </summary>
        Public Class ID_Class
            Public ReadOnly NotPaid, DTACreated, Complete, BusinessObject As Int64

            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Holds the edit states of a document as GUID constants, with their portal IDs resolved once
    ''' on first access through ID.
    ''' </summary>
    Public Class DocumentEditStatus

        Public Shared ReadOnly Property ID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(DocumentEditStatus.GUID))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        Public Class GUID
            Public Const Editing = "a1d3e17e-4dcf-4549-afd3-340ffd2aaed4"
            Public Const Checking = "9ea207ae-321e-4aa7-a5f1-94a6f484209d"
            Public Const Released = "c8a01e59-a7f0-426f-808e-1fa1df74bd17"
            Public Const Delivering = "3a19937b-5db0-48fa-b345-c296f623614d"
            Public Const Closed = "189adb83-40e4-4860-a22f-0a1de4671d56"
            Public Const ManuallyClosed = "14f7ee05-b4fa-4736-aeab-9be93d5230a8"
            Public Const NeverClose = "9bb12679-5f45-464c-9fa0-703cc9b94bf0"
            Public Const Deleted = "3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6"
            Public Const Shipping = "b938f113-1021-4880-86f2-9f4e888d0f8e"
            Public Const BusinessObject = "df3defa4-4d00-46ab-8530-27bef1985c97"
        End Class

        Public Class ID_Class
            ''' <summary>
            ''' When adding a status, declare it both here and in GUID under the same name,
            ''' otherwise the loop leaves this field at zero.
            ''' </summary>
            Public ReadOnly Editing, Checking, Released, Delivering, Closed, ManuallyClosed, NeverClose, Deleted, Shipping, BusinessObject As Int64

            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Holds delivery states with the same GUID-to-ID pattern as DocumentEditStatus.
    ''' </summary>
    Public Class DeliveryStatus

        Public Shared ReadOnly Property ID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(DeliveryStatus.GUID))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        Public Class GUID
            Public Const NotDelivered = "799030f5-6b49-45a5-8130-416cdac1eeb4"
            ''' <summary>
            ''' The brackets only escape the keyword. The field's reflected name is Partial, so it
            ''' still matches the [Partial] field in ID_Class.
            ''' </summary>
            Public Const [Partial] = "76af29dd-553c-467f-9453-1d50766bc8e5"
            Public Const Complete = "2ab29456-99b4-45e2-ac19-c33d4f9ccffc"
            Public Const NeedsNoDelivery = "d0d66c88-aa17-4ee3-bb4b-984cf94c4e71"
            Public Const ForcedComplete = "52c37974-c574-4433-9eb3-4dc0b67497a8"
            Public Const Delivering = "928abf9a-f888-4974-a27e-a1c10d45811e"
            Public Const BusinessObject = "882eded9-3e0d-4c44-b9a2-251a6c6a5f2a"
        End Class

        Public Class ID_Class
            Public ReadOnly NotDelivered, [Partial], Complete, NeedsNoDelivery, ForcedComplete, Delivering, BusinessObject As Int64

            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Holds invoicing states with the same GUID-to-ID pattern. [Partial] is escaped here for the
    ''' same reason as in DeliveryStatus.
    ''' </summary>
    Public Class InvoiceStatus

        Public Shared ReadOnly Property ID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(InvoiceStatus.GUID))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        Public Class GUID
            Public Const NotInvoiced = "3343cb18-f8c4-4b60-8efc-e27231faf264"
            Public Const [Partial] = "8b344a31-a9c1-4c36-ae21-bbb214565733"
            Public Const Complete = "49d15e2a-5263-491e-9bb1-2181e74cd6eb"
            Public Const ForcedComplete = "66d5853c-6a20-4550-ab9b-9f9eb051734a"
            Public Const InvoiceCreated = "ac7ea458-9b4a-4656-a4f8-fbbf78cd9687"
            Public Const BusinessObject = "68ef03ec-7e4d-49d8-89c2-88a4c3f8f1c6"
        End Class

        Public Class ID_Class
            Public ReadOnly NotInvoiced, [Partial], Complete, ForcedComplete, InvoiceCreated, BusinessObject As Int64

            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Holds the states of demand items, resolved to portal IDs once on first access through ID.
    ''' </summary>
    Public Class DemandItemStatus

        Public Shared ReadOnly Property ID() As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(DemandItemStatus.GUID))
                End If
                Return m_ID
            End Get
        End Property

        Private Shared m_ID As ID_Class

        Public Class GUID
            Public Const Editing = "3409b078-df0f-4c31-9d4c-f1c82fb2a2df"
            Public Const Released = "2eef1014-b271-4339-8847-1032f8d1310e"
            Public Const Ordered = "ac4f37e1-f6e6-4b95-a108-d83d63f4acc1"
            Public Const Deleted = "6c90012a-72b5-49f7-a846-216ab5aea962"
            Public Const BusinessObject = "fddbb5bb-fe49-44e7-a821-d67751525871"
        End Class

        Public Class ID_Class
            Public ReadOnly Editing, Released, Ordered, Deleted, BusinessObject As Int64

            ''' <summary>
            ''' Identical to the other status constructors. Only public String fields of t whose
            ''' names are also declared in this class are copied; any other field of t is ignored.
            ''' </summary>
            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                'Load all String constants with GUID values
                For Each f As System.Reflection.FieldInfo In t.GetFields
                    If f.FieldType Is GetType(String) Then
                        Dim fld As System.Reflection.FieldInfo
                        fld = Me.GetType().GetField(f.Name)
                        If Not fld Is Nothing Then
                            fld.SetValue(Me, p.GetItemIDbyGUID(f.GetValue(Nothing)))
                        End If
                    End If
                Next
            End Sub

        End Class
    End Class

End Namespace
