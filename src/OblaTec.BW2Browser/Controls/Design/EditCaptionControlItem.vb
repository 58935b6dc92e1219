' Declares the designer properties of a captioned control: the bound property name, a text format
' chosen from a list, a hidden flag, a default type and a caption width.
Imports OblaTec.BW2Browser.Tools
Namespace Controls.Design
Public Class EditCaptionControlItem
    Inherits EditControlItem

    Protected Overrides Sub OnCreate()
        Properties.Add("PropertyName", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        Dim miTextFormat As ListItems
        Dim TextFormat As TextFormatType
        ' TextFormat is declared only to be passed to the ListItems constructor and still holds
        ' the default value of TextFormatType.
        miTextFormat = New ListItems(TextFormat, True)
        Properties.Add("TextFormat", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' The integer TextFormat property is linked to that list of choices.
        Properties.Item("TextFormat").ListItems = miTextFormat

        Properties.Add("Hidden", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        Properties.Add("DefaultType", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        Properties.Add("CaptionWidth", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

    End Sub

End Class
End Namespace
