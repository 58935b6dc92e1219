' Represents one line of a bill of materials that links a parent product to a child product. It
' keeps the line's unit in step with its product and guards the structure. Choosing a product
' copies that product's unit into the line. SetReadOnly locks the line when its parent forbids
' structure changes, or, when there is no parent, once the line has been saved. OnBeforeSave
' rejects a line that would make a product contain itself, either directly or through deeper
' levels.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.DBScript

Namespace Products
Public Class BillOfMaterialItem
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        ' A nonzero product pulls its unit ID through the cache template, while a zero product
        ' clears the unit to a Long zero.
        If sender.Name = "BillOfMaterialItem_Product_ID" Then
            If CLng(sender.Value) <> 0 Then
                Dim id As Long = Portal.Cache.GetItemID(CLng(sender.Value), "[{Product_Unit_ID}]")
                Properties("BillOfMaterialItem_Unit_ID").Value = id
            Else
                Properties("BillOfMaterialItem_Unit_ID").Value = 0L
            End If
        End If
    End Sub
    Protected Overrides Sub SetReadOnly()
        ' Resetting first lets the base class decide from a clean state, and the checks below can
        ' only tighten its result, never loosen it.
        Me.ReadOnly = False

        MyBase.SetReadOnly()

        If Me.ReadOnly Then Return

        If Parent IsNot Nothing Then
            If Parent.Properties.Exists("Runtime_StructureCanBeChanged") AndAlso CBool(Parent.Properties("Runtime_StructureCanBeChanged").Value) = False Then Me.ReadOnly = True
        Else
            ' Without a parent, a line that already has a database ID is locked, while a new line
            ' stays editable.
            If ID <> 0 Then Me.ReadOnly = True
        End If
    End Sub
    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)

        'check if we are not form a circle in bill of materials item
        If Properties("BillOfMaterialItem_Parent_Product_ID").Value IsNot Nothing AndAlso Not TypeOf Properties("BillOfMaterialItem_Parent_Product_ID").Value Is ResolveID Then
            Dim parentProductID As Long = Properties("BillOfMaterialItem_Parent_Product_ID").Value
            Dim chieldProductId As Long = Properties("BillOfMaterialItem_Product_ID").Value

            ' The recursive CTE collects every product below the child, level by level, and saving
            ' would close a loop if the parent appears among them. Example: parent A, child B,
            ' with B containing C and C containing A, yields C and then A, so the query returns a
            ' row.
            Dim sql As String = "WITH CTE (Product_ID) AS ( "
            sql += "    SELECT"
            sql += "        BillOfMaterialItem_Product_ID AS Product_ID"
            sql += "    FROM twofBillOfMaterialsItems"
            sql += "    INNER JOIN terpProducts ON terpProducts.Product_ID = twofBillOfMaterialsItems.BillOfMaterialItem_Product_ID"
            sql += "    WHERE BillOfMaterialItem_Parent_Product_ID = " & chieldProductId
            sql += "    UNION ALL"
            sql += "    SELECT"
            sql += "        twofBillOfMaterialsItems.BillOfMaterialItem_Product_ID"
            sql += "    FROM CTE"
            sql += "    INNER JOIN twofBillOfMaterialsItems ON twofBillOfMaterialsItems.BillOfMaterialItem_Parent_Product_ID = CTE.Product_ID"
            sql += "    INNER JOIN terpProducts ON terpProducts.Product_ID = CTE.Product_ID"
            sql += ")"
            sql += " SELECT Product_ID"
            sql += " FROM CTE"
            sql += " WHERE Product_ID = " & parentProductID

            Dim table As Table = Portal.GetTableNoCacheUpdate(sql)
            ' A line whose child equals its parent is rejected even though the query alone would
            ' not find it.
            If chieldProductId = parentProductID OrElse (Not table Is Nothing AndAlso table.RowCount > 0) Then
                Throw New BW2CancelledException("BOM.LineIntroducesRecursion", Nothing)
            End If
        End If
    End Sub
End Class
End Namespace
