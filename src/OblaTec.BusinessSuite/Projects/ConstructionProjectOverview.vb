' Adds an import menu entry to this project overview when it is created, and when that entry is
' clicked, creates an item from a fixed GUID and shows it as a dialog.
Namespace Projects
    Public Class ConstructionProjectOverview
        Inherits BusinessSuiteBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Menus.Add("ConstructionProjectImport", "BELLEROBaublattImportWizard", "AdmImport", "")
        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)

            If Key = "ConstructionProjectImport" Then
                Portal.CreateItem("e6e6fc1f-e5ec-474d-a7ae-ffbf2eeb125e", False).ShowDialog()
            End If
        End Sub

    End Class
End Namespace
