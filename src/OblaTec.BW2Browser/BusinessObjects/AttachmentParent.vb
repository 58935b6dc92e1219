' Identifies the parent item of an attachment, either from a loaded BusinessItem or from an
' ItemUniqueId alone.
Imports System.Data.Common
Imports System.Collections
Imports OblaTec.BW2Browser.Database
Imports Nortavex.Shared.ObjectModel
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects

#Region "AttachmentParent"

    Public Class AttachmentParent
        Implements IAttachmentParent

        Private _BusinessItem As BusinessItem
        Public ReadOnly Property BusinessItem() As BusinessItem Implements IAttachmentParent.BusinessItem
            Get
                Return _BusinessItem
            End Get
        End Property

        Private _UniqueId As Nortavex.ObjectModel.ItemUniqueId
        Public ReadOnly Property UniqueId() As Nortavex.ObjectModel.ItemUniqueId Implements IAttachmentParent.UniqueId
            Get
                Return _UniqueId
            End Get
        End Property

        ''' <summary>
        ''' Builds the unique id from the item's ID, its business object's ID and its GUID; a
        ''' Nothing item leaves both properties Nothing.
        ''' </summary>
        Public Sub New(ByVal item As BusinessItem)
            If item IsNot Nothing Then
                _BusinessItem = item
                _UniqueId = New Nortavex.ObjectModel.ItemUniqueId(Me.BusinessItem.ID, Me.BusinessItem.BusinessObject.ID, Me.BusinessItem.GUID)
            End If
        End Sub

        ''' <summary>
        ''' Id-only form: BusinessItem stays Nothing, so callers cannot rely on it here.
        ''' </summary>
        Public Sub New(ByVal id As Nortavex.ObjectModel.ItemUniqueId)
            _UniqueId = id
        End Sub

    End Class

#End Region

End Namespace
