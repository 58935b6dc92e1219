' Lets a developer look up items by a fragment of their GUID. The lookup button refreshes the
' TGItemLookups grid, and this class answers the grid's refresh event with a query on items joined
' to their mutation sessions, filtered by the Runtime_ItemLookupByGUID property.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.Tools

Namespace DeveloperFunctions
Public Class DeveloperHelper
    Inherits BusinessItem

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Properties.Add("Runtime_ItemLookupByGUID", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
    End Sub

    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        Select Case sender.Name
            Case "TGItemLookups"
                If TypeOf e Is RefreshingData Then
                    Dim rd As RefreshingData = TryCast(e, RefreshingData)
                    rd.Handled = True
                    Dim SQL As String = "SELECT * FROM tbw2Items INNER JOIN tbw2Sessions ON Session_ID=Item_Mutation_Session_ID "
                    Dim s As String = Properties("Runtime_ItemLookupByGUID").Value
                    ' An empty search text yields no rows through WHERE 0=1, rather than returning
                    ' the whole items table.
                    If s = "" Then
                        SQL &= " WHERE 0=1"
                    Else
                        ' Single quotes are doubled so the text stays inside the LIKE literal. The
                        ' fragment matches anywhere in Item_GUID.
                        SQL &= " WHERE Item_GUID LIKE '%" & Replace(s, "'", "''") & "%'"
                    End If
                    rd.Table = GetTable(SQL)
                End If
            Case "ButtonItemLookupByGUID"
                Host("TGItemLookups").RefreshData()
        End Select
    End Sub

End Class
End Namespace
