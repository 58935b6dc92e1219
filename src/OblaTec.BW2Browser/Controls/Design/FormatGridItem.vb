' Holds a grid formatting rule's name and header font size. It derives from BusinessItem rather
' than EditControlItem, and HeaderFontSize is stored as a string.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos

Namespace Controls.Design
    Public Class FormatGridItem
        Inherits BusinessItem

        Protected Overrides Sub OnCreate()
            With Properties
                .Add("RuleName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                .Add("HeaderFontSize", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            End With
        End Sub

    End Class
End Namespace
