' Declares the designer properties of a button item: caption key, picture ID, action key, and
' horizontal and vertical alignment for both the text and the picture. The alignment properties
' are integers, each tied to a list of named choices. The override adds everything when the item
' is created.
Imports OblaTec.BW2Browser.Tools
Namespace Controls.Design
Public Class EditButtonItem
    Inherits EditControlItem

    Protected Overrides Sub OnCreate()
        ' The three string properties share the same flags and content type and take no list of
        ' choices.
        Properties.Add("CaptionKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("PictureID", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ActionKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' One list is built per axis and reused, so the text and picture alignment properties
        ' offer the same choices.
        Dim miHorizontal As New ListItems(True)
        Dim miVertical As New ListItems(True)
        ' The stored integer is the list key, so a horizontal value of 2 is the entry labelled
        ' Right.
        miHorizontal.Add(0, "Left")
        miHorizontal.Add(1, "Center")
        miHorizontal.Add(2, "Right")
        miVertical.Add(0, "Top")
        miVertical.Add(1, "Middle")
        miVertical.Add(2, "Bottom")
        Properties.Add("TextAlignmentHorizontal", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Item("TextAlignmentHorizontal").ListItems = miHorizontal
        Properties.Add("TextAlignmentVertical", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Item("TextAlignmentVertical").ListItems = miVertical

        Properties.Add("PicAlignmentHorizontal", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' Each picture property is given the result of Clone, not the instance already assigned to
        ' the matching text property.
        Properties.Item("PicAlignmentHorizontal").ListItems = CType(miHorizontal.Clone, ListItems)
        Properties.Add("PicAlignmentVertical", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Item("PicAlignmentVertical").ListItems = CType(miVertical.Clone, ListItems)
    End Sub

End Class
End Namespace
