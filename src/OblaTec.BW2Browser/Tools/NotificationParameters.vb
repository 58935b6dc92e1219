' Holds the data for one notification: target item, subject and text messages, an optional type
' id, the initiator, an optional source item and a private dimension id. Every constructor chains
' into the five-argument LocalizableMessage overload, which is the only one that assigns the
' read-only properties. The overloads without a type pass Nothing and "System" as type and
' initiator; the string overloads without a type wrap text through the two-argument
' LocalizableMessage constructor with Nothing first, while the typed string overload uses the
' one-argument constructor.
Imports Nortavex.ObjectModel, Nortavex

Namespace Tools

    Public Class NotificationParameters
        Public ReadOnly Property ItemId As ItemUniqueId
        Public ReadOnly Property Subject As LocalizableMessage
        Public ReadOnly Property Text As LocalizableMessage
        Public ReadOnly Property NotificationTypeId As Long?
        Public ReadOnly Property Initiator As String
        ''' <summary>
        ''' Set only by the last constructor; every other overload leaves it Nothing.
        ''' </summary>
        Public ReadOnly Property SourceItemId As ItemUniqueId?
        ''' <summary>
        ''' The only writable property; the privateDimensionId overloads set it after chaining, and
        ''' otherwise it stays 0.
        ''' </summary>
        Public Property PrivateDimensionId As Long


        Public Sub New(itemId As ItemUniqueId, subject As String, text As String)
            Me.New(itemId, New LocalizableMessage(Nothing, subject), New LocalizableMessage(Nothing, text))
        End Sub

        Public Sub New(itemId As ItemUniqueId, subject As String, text As String, privateDimensionId As Long)
            Me.New(itemId, New LocalizableMessage(Nothing, subject), New LocalizableMessage(Nothing, text))
            Me.PrivateDimensionId = privateDimensionId
        End Sub

        Public Sub New(itemId As ItemUniqueId, subject As LocalizableMessage, text As LocalizableMessage)
            Me.New(itemId, subject, text, Nothing, "System")
        End Sub

        Public Sub New(itemId As ItemUniqueId, subject As LocalizableMessage, text As LocalizableMessage, privateDimensionId As Long)
            Me.New(itemId, subject, text, Nothing, "System")
            Me.PrivateDimensionId = privateDimensionId
        End Sub

        Public Sub New(itemId As ItemUniqueId, subject As String, text As String, typeId As Long?, initiator As String)
            Me.New(itemId, New LocalizableMessage(subject), New LocalizableMessage(text), typeId, initiator)
        End Sub

        ''' <summary>
        ''' All other overloads end here.
        ''' </summary>
        Public Sub New(itemId As ItemUniqueId, subject As LocalizableMessage, text As LocalizableMessage, typeId As Long?, initiator As String)
            Me.ItemId = itemId
            Me.Subject = subject
            Me.Text = text
            Me.NotificationTypeId = typeId
            Me.Initiator = initiator
        End Sub

        ''' <summary>
        ''' typeId is a plain Long here and widens to Long? when passed to the chained constructor.
        ''' </summary>
        Public Sub New(itemId As ItemUniqueId, subject As LocalizableMessage, text As LocalizableMessage, typeId As Long, initiator As String, sourceItemId As ItemUniqueId)
            Me.New(itemId, subject, text, typeId, initiator)
            Me.SourceItemId = sourceItemId
        End Sub
    End Class
End Namespace
