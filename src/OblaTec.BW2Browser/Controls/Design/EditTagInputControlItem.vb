' Registers the design-time properties of a tag input item: a caption key, integer line and width
' limits, and Boolean switches for item actions and remarks. All are plain entries, with no pick
' lists or validation.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Controls.Design
    Public Class EditTagInputControlItem
        Inherits EditControlItem

        Protected Overrides Sub OnCreate()

            With MyBase.Properties

                .Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

                .Add("MinLines", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .Add("MaxLines", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .Add("CaptionWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .Add("MinInputWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

                .Add("AllowItemActions", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
                .Add("SupportRemarks", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            End With
        End Sub


    End Class
End Namespace
