' Edits the settings of an ActiveReports detail section in the report designer. OnCreate registers
' the editable properties. SetControl copies the section's current values into them, and
' OnPropertyChanged writes each later edit back to the section before passing it to the base
' class. The shared flag m_IgnorePropertyChange stops the initial load from being applied back as
' edits.
Imports GrapeCity.ActiveReports
Imports GrapeCity.ActiveReports.Design
Imports System
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Reports.ActiveReport.Designer
    Friend Class EditDetail
        Inherits EditBase

        ''' <summary>
        ''' Typed reference to the section being edited. It stays Nothing until SetControl runs, and
        ''' until then OnPropertyChanged drops every edit.
        ''' </summary>
        Private m_Control As SectionReportModel.Detail = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            AddPageBreakSetting()
            AddColumnBreakSetting()

            Properties.Add("RepeatToFill", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("KeepTogether", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("ColumnCount", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("ColumnSpacing", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal)

            ' Format should be a list to have a dropdown list selection
            Properties.Add("ColumnDirection", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal)

            ' ColumnDirection is held as the integer value of the ActiveReports enum. The list
            ' entries pair those integers with the enum member names, and DownAcross is marked as
            ' the default selection.
            Dim pAdmTypes As New BW2Browser.Tools.ListItems(True)
            pAdmTypes.Add(CInt(SectionReportModel.ColumnDirection.DownAcross), "DownAcross")
            pAdmTypes.Add(CInt(SectionReportModel.ColumnDirection.AcrossDown), "AcrossDown")
            pAdmTypes.Item(CInt(SectionReportModel.ColumnDirection.DownAcross)).Selected = True

            Properties("ColumnDirection").ListItems = pAdmTypes
        End Sub

        Friend Overrides Sub SetControl(Control As Object)
            m_Type = Type.Section

            MyBase.SetControl(Control)

            Try
                ' Raised while loading so that filling the properties is not treated as user
                ' edits. The Finally clears it even if the cast or a read throws.
                m_IgnorePropertyChange = True

                m_Control = DirectCast(Control, SectionReportModel.Detail)
                ' NewPage and NewColumn are not added in this class, so they must already exist in
                ' Properties. Their enum values are stored as integers.
                Properties("NewPage").ManagedValue = CInt(m_Control.NewPage)
                Properties("NewColumn").ManagedValue = CInt(m_Control.NewColumn)
                Properties("RepeatToFill").ManagedValue = m_Control.RepeatToFill
                Properties("KeepTogether").ManagedValue = m_Control.KeepTogether
                Properties("ColumnCount").ManagedValue = m_Control.ColumnCount
                Properties("ColumnSpacing").ManagedValue = m_Control.ColumnSpacing
                Properties("ColumnDirection").ManagedValue = CInt(m_Control.ColumnDirection)

            Finally
                m_IgnorePropertyChange = False
            End Try
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            If m_IgnorePropertyChange Then Exit Sub
            If m_Control Is Nothing Then Exit Sub

            ' Each recognised name is converted back to the section's type and assigned. Any other
            ' name only reaches the base handler.
            Select Case sender.Name
                Case "NewPage" : m_Control.NewPage = CInt(sender.Value)
                Case "RepeatToFill" : m_Control.RepeatToFill = CBool(sender.Value)
                Case "KeepTogether" : m_Control.KeepTogether = CBool(sender.Value)
                Case "ColumnCount" : m_Control.ColumnCount = CInt(sender.Value)
                Case "ColumnSpacing" : m_Control.ColumnSpacing = CType(sender.Value, Decimal)
                Case "ColumnDirection" : m_Control.ColumnDirection = CInt(sender.Value)
                Case "NewColumn" : m_Control.NewColumn = CInt(sender.Value)
            End Select

            MyBase.OnPropertyChanged(sender, OldValue)
        End Sub
    End Class
End Namespace
