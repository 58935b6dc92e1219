' Sets up a purchase form that collects a release date and a delivery date and offers one toolbar
' command, which closes the form. OnCreate registers the command and the properties, OnFillToolBar
' places the command, and OnMenuItemClick reacts to it.
Namespace Purchase
''' <summary>AssignDatesToPurchases</summary>
Public Class AssignDatesToPurchases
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
        ' The base runs first, and only then are this form's own menu entry and date properties
        ' added.
        MyBase.OnCreate()
        ' Menu -----------------------------------------------------------------
        Menus.Add("MySaveAndClose", "AssignDatesAndSafe", "Disk", "")
        ' Properties -----------------------------------------------------------------
        Properties.Add("Runtime_ReleaseDate", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("Runtime_DeliveryDate", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        ' This looks the command up by the key that OnCreate registered. The key must match there,
        ' here and in OnMenuItemClick.
        Host.ToolBar.Add(Menus("MySaveAndClose"), True, 0)
        ' -- Trennlinie
        Host.ToolBar.AddSeparator()
    End Sub

    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)
        Select Case Key
            Case "MySaveAndClose"
                ' Close runs only after the base handler has seen the click. Other keys are left
                ' to the base handler alone.
                Close()
        End Select
    End Sub
#End Region
#End Region

End Class
End Namespace
