' Shows read-only details of the current portal and offers export and import of business solutions
' from a grid. OnCreate adds runtime properties, fills them from a read-only open of the portal's
' own item, and builds a context menu whose two keys OnMenuItemClickInternal dispatches. OnLayout
' attaches that menu to the solutions grid and also places Import on the grid's toolbar. Import
' opens the portal for writing, hands it to a wizard, and closes it when the wizard returns.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.SystemSolution
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Global


Namespace PublicObjects
Public Class PortalLicenseAdministration
    Inherits BusinessItem
    Dim m_MenuSolutionsGridRightClick As MenuItem
    ''' <summary>
    ''' Toolbar cell created in OnLayout that holds the Import button.
    ''' </summary>
    Dim m_TBCell As Integer


    <DebuggerHidden()> <DebuggerStepThrough()>
    Protected Overrides Sub OnCreate()

        Properties.Add("Runtime_PortalInfo_Name", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0).ReadOnly = True
        Properties.Add("Runtime_PortalInfo_Organization", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True).ReadOnly = True
        Properties.Add("Runtime_PortalInfo_OrganizationWebsite", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctWebsite).ReadOnly = True
        Properties.Add("Runtime_PortalInfo_PortalGuid", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True, 0).ReadOnly = True
        ' The GUID comes straight from Portal.GUID through OverrideReadOnly. The other three
        ' values are copied from the portal item below.
        Properties.Item("Runtime_PortalInfo_PortalGuid").OverrideReadOnly(Portal.GUID)
        Dim Item As BusinessItem = Nothing
        Try
            Item = Portal.OpenItem(Portal.GUID, BusinessItem.OpenStyle.OpenReadOnly)
            Properties.Item("Runtime_PortalInfo_Name").Value = Item.Properties.Item("PortalInfo_Name").Value
            Properties.Item("Runtime_PortalInfo_Organization").Value = Item.Properties.Item("PortalInfo_Organization").Value
            Properties.Item("Runtime_PortalInfo_OrganizationWebsite").Value = Item.Properties.Item("PortalInfo_OrganizationWebsite").Value

        Finally
            ' Runs even if a property copy throws, and closes the item only if it was opened and
            ' is still open.
            If Item IsNot Nothing AndAlso Not Item.IsClosed Then
                Item.Close()
            End If
        End Try

        ' The keys "SolutionExport" and "SolutionImport" are the ones OnMenuItemClickInternal
        ' matches.
        m_MenuSolutionsGridRightClick = Menus.Add("GridMenuSolution", "", "", "")

        Dim l_Bar As MenuBar

        l_Bar = New MenuBar
        l_Bar.Add(m_MenuSolutionsGridRightClick.Add("SolutionExport", "ExportSolution", "Export", ""))
        l_Bar.Add(m_MenuSolutionsGridRightClick.Add("SolutionImport", "ImportSolution", "import", "TTTImportSolution"))
        m_MenuSolutionsGridRightClick.AssignedBar = l_Bar


    End Sub
    <DebuggerHidden()> <DebuggerStepThrough()>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()


        ' The license button is hidden whenever the layout contains it.
        If Host("ButtonGenerateLicense") IsNot Nothing Then
            Host("ButtonGenerateLicense").Visible = False
        End If
        ' The layout must contain TreeGridBusinessSolutions, because it is used below without a
        ' Nothing check.
        Dim l_TGSolutions As TreeGrid = Host("TreeGridBusinessSolutions")
        Dim b As MenuBar = m_MenuSolutionsGridRightClick.AssignedBar

        l_TGSolutions.RowContextMenu = b

        Dim l_TB As ToolBar = l_TGSolutions.ToolBar

        m_TBCell = l_TB.AddCell(False)

        ' Only Import goes on the toolbar; Export is reachable only from the row context menu.
        l_TB.Add(Menus("SolutionImport"), True, m_TBCell)

        l_TB.Refresh()
    End Sub
    <DebuggerHidden()> <DebuggerStepThrough()>
    Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As MenuItem, ByVal Button As MouseButtons)

        Select Case sender.Key
            Case "SolutionExport"
                ' Takes the Stream_ID column value of the grid's current row as the solution's ID,
                ' looks up its info in the portal configuration and exports by that solution's
                ' GUID.
                Dim l_TableSolutions As Table = CType(Host("TreeGridBusinessSolutions"), TreeGrid).InnerTable
                Dim l_BusinessSolutionInfo As BusinessSolutionInfo
                l_BusinessSolutionInfo = Portal.ConfigurationInfo.BusinessSolutionInfos.Item(CLng(l_TableSolutions.Columns.Column("Stream_ID").Value))
                Application.Hourglass()
                Try
                    Portal.ExportSolution(l_BusinessSolutionInfo.GUID, Nothing)
                Finally
                    ' EndHourglass sits in Finally so the wait cursor is restored even if the
                    ' export throws.
                    Application.EndHourglass()
                End Try


            Case "SolutionImport"
                SolutionImport()
        End Select


        MyBase.OnMenuItemClickInternal(sender, Button)
    End Sub
    Private Sub SolutionImport()
        ' The portal is opened for writing for the wizard. Finally closes it even when the import
        ' fails.
        Dim l_Port As SystemSolution.Portal = OpenItem(Portal.GUID, BusinessItem.OpenStyle.OpenForWrite)
        Try


            Dim l_Wizard As New SolutionImportWizard(l_Port)
            l_Wizard.SolutionImport()
        Finally
            l_Port.Close()
        End Try
    End Sub
    Protected Overrides Sub OnDispose()


        MyBase.OnDispose()
    End Sub


End Class
End Namespace
