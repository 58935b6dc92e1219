' Declares the designer properties of a date picker: selection type and week count, remembered
' selection, a related calendar, and an SQL rule with bold and background colour settings. During
' layout it also marks one host control as holding SQL.
Imports OblaTec.BW2Browser.Tools
Namespace Controls.Design
Public Class EditDatePicker
    Inherits EditControlItem

    Protected Overrides Sub OnCreate()
        Properties.Add("SelectionType", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' Here the list is built with False, unlike the alignment lists, which pass True.
        Dim miSelectionType As New ListItems(False)
        ' Stored values map as 0 for Single, 1 for TimeSpan and 2 for Week.
        miSelectionType.Add(0, "Single")
        miSelectionType.Add(1, "TimeSpan")
        miSelectionType.Add(2, "Week")
        Properties.Item("SelectionType").ListItems = miSelectionType
        Properties.Add("SelectionTypeWeekCount", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("RememberSelection", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("RelatedCalendar", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        ' The three rule properties store an SQL statement, a bold flag and a colour.
        Properties.Add("RuleSQLStatement", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("RuleBold", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("RuleBGColor", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
    End Sub


    Protected Overrides Sub OnLayout()
        ' Base layout runs first, so the host lookup below happens after it.
        MyBase.OnLayout()
        ' The name is checked before calling Control, so a layout without that control skips the
        ' flag.
        If Host.ControlNames.ContainsKey("RTFSQLStatement") Then
            Host.Control("RTFSQLStatement").ContainsSQL = True
        End If
    End Sub

End Class
End Namespace
