Imports OblaTec.BusinessSuite.Products

''' <summary>
''' An assembling document line's total quantity as the user edits the line.
''' </summary>
Public Class AssemblingAndProductFamilyTests

    <Fact>
    Public Sub ChangingTheLineQuantityRecalculatesTheTotalQuantity()
        LoggedInPortal.Begin()
        Dim document = LoggedInPortal.OpenedItem(1, 9, "AssemblingDocument_Quantity", 3D)
        Dim line = LoggedInPortal.OpenedItem(GetType(AssemblingDocumentItem), 1, 10, "AssemblingDocumentItem_Quantity", 2D, "Runtime_TotalQuantity", 6D)
        line.Parent = document

        line.Properties("AssemblingDocumentItem_Quantity").Value = 2.5D

        ' 3 assemblies x 2.5 per assembly.
        Assert.Equal(7.5D, CDec(line.Properties("Runtime_TotalQuantity").Value))
    End Sub
End Class
