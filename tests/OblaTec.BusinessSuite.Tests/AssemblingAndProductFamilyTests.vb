Imports OblaTec.BusinessSuite.Products

''' <summary>
''' An assembling document line's total quantity as the user edits the line, and the related items
''' the product family copy wizard hands to the copy.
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

    <Fact>
    Public Sub TheFamilyCopyGetsAnObjectForEachOptionAndCopiesDocumentLinksAsDocumentLinks()
        LoggedInPortal.Begin()
        Dim wizard = CType(LoggedInPortal.OpenedItem(GetType(RecordedFamilyCopy), 1, 0, "Runtime_Item_ID", 42L, "Runtime_Item_Code", "FAM-2",
                                                    "Runtime_CopyAttributes", True, "Runtime_CopyVariantsRelations", False, "Runtime_CopyDocuments", False), RecordedFamilyCopy)

        wizard.Copy()

        ' CopyItem reads the three arrays by the same index, one entry per option.
        Assert.Equal(wizard.Options.Length, wizard.Objects.Length)
        Dim documents As Integer = Array.IndexOf(wizard.Options, "Runtime_CopyDocuments")
        Assert.Equal("f5ce0de0-7980-4e72-9316-c838aae2f5a0", wizard.Objects(documents))
        Assert.Equal("DocumentLink_Item_ID=42", wizard.Filters(documents))
    End Sub

    ''' <summary>The wizard, with the arrays it passes to the copy recorded instead of copied.</summary>
    Private Class RecordedFamilyCopy
        Inherits CopyProductFamilyWizard

        Public Options, Objects, Filters As String()

        Public Sub Copy()
            OnCopyItem()
        End Sub

        Protected Overrides Function CopyItem(CodePropName As String, NewCode As String, Properties() As String, GUIDs() As String, SQLs() As String) As Long
            Options = Properties
            Objects = GUIDs
            Filters = SQLs
            Return 0
        End Function
    End Class
End Class
