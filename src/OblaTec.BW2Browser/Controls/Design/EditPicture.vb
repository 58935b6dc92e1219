' Declares the design-time properties of a picture item: the picture identifier, horizontal and
' vertical alignment chosen from fixed lists, and width and height. The parameterless constructor
' does nothing beyond the implicit base construction.
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Controls.Design
    Public Class EditPicture
        Inherits EditControlItem

        Public Sub New()

        End Sub

        Protected Overrides Sub OnCreate()

            With MyBase.Properties
                .Add("PictureID", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

                ' Both alignment lists use integer keys 0 to 2, running left to right or top to
                ' bottom, so 1 means Center horizontally and Middle vertically. Each list is
                ' attached once its property has been added.
                Dim Horizontal As New OblaTec.BW2Browser.Tools.ListItems(True)
                Horizontal.Add(0, "Left")
                Horizontal.Add(1, "Center")
                Horizontal.Add(2, "Right")
                .Add("PicAlignmentHorizontal", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .Item("PicAlignmentHorizontal").ListItems = Horizontal

                Dim Vertical As New OblaTec.BW2Browser.Tools.ListItems(True)
                Vertical.Add(0, "Top")
                Vertical.Add(1, "Middle")
                Vertical.Add(2, "Bottom")
                .Add("PicAlignmentVertical", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .Item("PicAlignmentVertical").ListItems = Vertical

                .Add("PicWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .Add("PicHeight", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            End With
        End Sub


    End Class
End Namespace
