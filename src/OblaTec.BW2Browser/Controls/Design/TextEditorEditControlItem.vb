' Defines a text editor item's design-time properties and keeps the caption of page "PageMain" in
' container "ContainerMain" equal to the ControlName property. OnLayout sets that caption after
' the base layout. OnPropertyChanged refreshes it and redraws the container whenever ControlName
' changes, after the base handler has run.
Namespace Controls.Design
    Public NotInheritable Class TextEditorEditControlItem
        Inherits EditControlItem

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Sub OnCreate()

            Properties.Add("PropertyName", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("Editable", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("BackColor", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
            Properties.Add("CaptionKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("CaptionWidth", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

            Properties.Add("ControlName", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Any failure, such as the host lacking that container or page, is swallowed so layout
            ' still completes. A Nothing ControlName becomes an empty caption through CStr.
            Try
                Host.Page("ContainerMain", "PageMain").CurrentCaption = CStr(Properties("ControlName").Value)
            Catch
            End Try

        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessObjects.BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            If sender.Name = "ControlName" Then
                Try
                    Host.Page("ContainerMain", "PageMain").CurrentCaption = CStr(Properties("ControlName").Value)
                    Host.Container("ContainerMain").Redraw()
                Catch
                End Try

            End If

        End Sub

    End Class
End Namespace
