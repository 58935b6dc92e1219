' Sets up a form that turns demands into purchase orders, with two yes/no options and one toolbar
' command that closes the form. OnCreate registers the command and the options, OnFillToolBar
' places the command, and OnMenuItemClick closes the form when it is clicked.
Namespace Purchase
''' <summary>DemandsToPurchaseOrders</summary>
Public Class DemandsToPurchaseOrders
    Inherits BusinessSuiteBase

#Region " Constructors "
#End Region

#Region " Destructors "
#End Region

#Region " Properties "
#End Region

#Region " Public Methods "
#Region " general use only "
#End Region
#End Region

#Region " Private Methods "
#Region " neither general nor internal use "
#End Region
#End Region

#Region " Protected Methods "
#Region " general use only "

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Menu -----------------------------------------------------------------
        Menus.Add("MySaveAndClose", "CreateOrders", "Disk", "")
        ' Properties -----------------------------------------------------------------
        Properties.Add("Runtime_SameArticlesSummarize", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' Both options are boolean runtime properties, with the same flags as each other.
        Properties.Add("Runtime_LotSizesConsider", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' Initialize ----------------------------------------
        Properties("Runtime_SameArticlesSummarize").Value = True
        Properties("Runtime_LotSizesConsider").Value = True
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        ' The key must be the one registered in OnCreate and tested in OnMenuItemClick.
        Host.ToolBar.Add(Menus("MySaveAndClose"), True, 0)
        ' -- Trennlinie
        Host.ToolBar.AddSeparator()
    End Sub

    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)
        Select Case Key
            Case "MySaveAndClose"
                ' The base handler processes the click first, and then the form closes. No other
                ' key is handled here.
                Close()
        End Select
    End Sub
#End Region
#End Region

End Class
End Namespace
