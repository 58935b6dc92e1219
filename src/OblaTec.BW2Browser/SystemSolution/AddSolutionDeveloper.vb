' Defines a business item form with a browsable GUID property, a ReturnValue text property and one
' toolbar button, SaveAndClose1. Clicking that button copies the GUID into ReturnValue and hides
' the form.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace SystemSolution

    Public Class AddSolutionDeveloper
        Inherits BusinessItem

        Protected Overrides Sub OnCreate()
            Properties.Add("SolutionDeveloper_Guid", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True, Infos.PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = "85099e76-655a-4a4a-bd35-56de3c5100e1"
            Properties.Add("ReturnValue", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        End Sub

        Protected Friend Overrides Sub OnMenuItemClickInternal(sender As Tools.MenuItem, Button As MouseButtons)

            Select Case sender.FullKey
                Case "SaveAndClose1"
                    ' Concatenating an empty string turns a Nothing result from CStr into empty
                    ' text, so ReturnValue always ends up holding a string here.
                    Properties.Item("ReturnValue").Value = CStr(Properties.Item("SolutionDeveloper_Guid").Value) & ""
                    Me.Hide()
            End Select
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
        End Sub

        Protected Overrides Sub OnFillToolBar()
            Host.ToolBar.Add("SaveAndClose1", "SaveAndClose", "GenSaveClose", "", True, 0)
        End Sub
    End Class

End Namespace
