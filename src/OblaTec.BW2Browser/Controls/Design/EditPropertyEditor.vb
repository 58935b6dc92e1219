' Registers two string properties for a property editor item, holding the names of a definition
' property and a value property.
Namespace Controls.Design

    Public Class EditPropertyEditor
        Inherits EditControlItem

        Protected Overrides Sub OnCreate()
            Properties.Add("DefinitionPropertyName", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("ValuePropertyName", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        End Sub

    End Class

End Namespace
