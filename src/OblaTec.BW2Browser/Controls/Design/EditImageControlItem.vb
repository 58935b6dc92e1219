' Declares the design-time properties of an image/document control item and marks its two SQL text
' editors. OnCreate registers string properties for the select statement, where clause, ID columns
' and document naming, an ID-typed DocumentObjectType property, and toolbar, thumbnail and border
' appearance settings. OnLayout runs after the base layout and flags the editors hosted as
' "RTFSQLStatement" and "RTFSQLWhere" as holding SQL.
Namespace Controls.Design
    Public Class EditImageControlItem
        Inherits EditControlItem

        Protected Overrides Sub OnCreate()
            Properties.Add("SQLSelect", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("SQLWhere", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("IDColumn", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("BOIDColumn", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("DocumentName", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("DocumentType", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            ' Unlike the other entries, DocumentObjectType is added through an overload that takes
            ' an ID type, a fixed GUID string and two further arguments.
            Properties.Add("DocumentObjectType", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, "7bab845a-7270-4a6e-8b33-0b16bb2a8482", "", 0)

            Properties.Add("TBVisible", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("ThumbsVisible", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("ThumbsVertical", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("BorderColor", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' Errors are skipped so a host lacking either named editor does not abort layout, and
            ' the second assignment still runs if the first fails.
            On Error Resume Next
            Host("RTFSQLStatement").ContainsSQL = True
            Host("RTFSQLWhere").ContainsSQL = True
        End Sub

    End Class
End Namespace
