' Adds property-change actions for the language and city properties to a shared actions menu, but
' only when that menu has a property-change entry.
Imports OblaTec.BW2Browser.Tools

Imports Language = Nortavex.Business.Constants.Language
Imports Address_City_Consts = Nortavex.Business.Constants.Address
Imports OblaTec.BW2Browser.BusinessObjects

Public Class PostalCode
    Inherits BusinessItem


    Public Sub New()
        MyBase.New()
    End Sub

    Public Shared Sub OnAddActionsMenu(sharedactions As SharedActions, ItemID As Long, boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
        ' Without a "propertychange" entry the menu is left unchanged.
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            Dim objMenuItem As MenuItem = sharedactions.MenuItem("propertychange")
            ' City uses ExpansionMode.None and language uses ExpansionMode.None.
            sharedactions.AddPropertyChangeActions(objMenuItem, ItemID, boi, _
                New PropertyChangeActionInfo() _
                {New PropertyChangeActionInfo(Language.Lookup_Language_Dimension_ID, PropertyChangeActionInfo.ExpansionMode.None), _
                New PropertyChangeActionInfo(Address_City_Consts.City, PropertyChangeActionInfo.ExpansionMode.None)})
        End If
    End Sub

End Class
