' Describes entries of a property menu and supplies the item ids behind them.
' PropertyChangeActionInfo is either a property entry, built from a property name, an optional
' expansion mode and a restriction flag, or a separator built with no arguments. The two
' IPropertyMenuItemProvider classes both require the given guid to be in the portal cache and
' throw ArgumentException from their constructor otherwise; one returns the cached ids for that
' guid, and the other returns active dimension ids for the cached item's numeric ID.
Namespace Tools
Public Class PropertyChangeActionInfo
    Inherits Infos.ChildActionInfo
    ''' <summary>
    ''' Which constructor was used decides this flag: the parameterless one sets True, and the other
    ''' sets False.
    ''' </summary>
    Public IsSeparator As Boolean = False
    Public NoRestriction As Boolean
    Public PropertyExpansionMode As ExpansionMode
    Public PropertyName As String
    ''' <summary>
    ''' Parameters share the field names, so Me selects the fields.
    ''' </summary>
    Public Sub New(PropertyName As String, Optional PropertyExpansionMode As ExpansionMode = ExpansionMode.None, Optional NoRestriction As Boolean = False)
        Me.IsSeparator = False
        Me.PropertyName = PropertyName
        Me.PropertyExpansionMode = PropertyExpansionMode
        Me.NoRestriction = NoRestriction
    End Sub

    ''' <summary>
    ''' Separator entries leave PropertyName as Nothing and the mode at None.
    ''' </summary>
    Public Sub New()
        Me.IsSeparator = True
    End Sub

    Public Enum ExpansionMode
        None
        ''' <summary>
        ''' Used by ClientLink BOs, and possibly other properties that are associated with a BO.
        ''' When this is set, the property name will allways refer to the GUID of the object type.
        ''' </summary>
        LoadFromCache
        LoadActiveDimension
    End Enum

End Class

Public Class DefaultPropertyMenuItemProvider
    Implements IPropertyMenuItemProvider
    ''' <summary>
    ''' Only the guid is kept, so each GetItemIds call reads the cache as it is at that moment.
    ''' </summary>
    Private boGuid As String
    Sub New(ByVal boGuid As String)
        If Not Portal.CurrentInstance.Cache.IsCached(boGuid) Then Throw New ArgumentException(String.Format("Object [{0}]  is not cached", boGuid))
        Me.boGuid = boGuid
    End Sub
    Public Function GetItemIds() As System.Collections.Generic.IEnumerable(Of Long) Implements IPropertyMenuItemProvider.GetItemIds
        Return Portal.CurrentInstance.Cache.GetCachedIDs(boGuid)
    End Function
End Class

Public Class ActiveDimensionPropertyMenuItemProvider
    Implements IPropertyMenuItemProvider
    Private boId As Long
    Sub New(ByVal boGuid As String)
        If Not Portal.CurrentInstance.Cache.IsCached(boGuid) Then Throw New ArgumentException(String.Format("Object [{0}]  is not cached", boGuid))
        ' The guid is resolved to its numeric ID once, at construction; later GetItemIds calls
        ' pass only that ID.
        Me.boId = Portal.CurrentInstance.Cache.GetCacheItem(boGuid).ID
    End Sub
    Public Function GetItemIds() As System.Collections.Generic.IEnumerable(Of Long) Implements IPropertyMenuItemProvider.GetItemIds
        Return BusinessObjects.BusinessItem.DimensionDataProvider.GetActiveDimensionIds(boId)
    End Function
End Class
End Namespace
