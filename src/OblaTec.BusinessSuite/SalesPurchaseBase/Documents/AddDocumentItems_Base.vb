' Defines a base form for adding items to a document, with a save action and a close action on its
' toolbar. It also sets up runtime account, project and product ID properties, all integer-typed
' and defaulting to 0; only the product one requires a value and is tied to a browse. The derived
' class does the actual saving in SaveDocumentItems, and the form closes afterwards. A
' double-click on a search-result row reuses the save menu item. The FormHost reference is taken
' at layout and released on close.
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.Forms

Namespace SalesPurchaseBase.Documents
    Public MustInherit Class AddDocumentItems_Base
        Inherits BusinessSuiteBase

        Protected MustOverride Sub SaveDocumentItems()

#Region " IC Component Overrides "

        Protected Sub New()
        End Sub

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Me.Menus.Add("SaveDocumentItems", "SaveDocumentItems", "additem", "")
            Me.Menus.Add("Close", "Close", "", "")

            ' Note: the property names are standard and should be used in this kind of forms
            Me.Properties.Add("Runtime_Account_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_Project_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            With Me.Properties.Add("Runtime_Product_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
                .BrowseGUID = "911abd4b-1aef-4adc-946a-ce0ad6e44b18"
                .RequiresValue = True
            End With
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            Me.Host.ToolBar.Add(Me.Menus("SaveDocumentItems"), True, 0)
            Me.Host.ToolBar.AddSeparator()
            Me.Host.ToolBar.Add(Me.Menus("Close"), True, 0)
            Me.Host.ToolBar.AddSeparator()
        End Sub


        Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)

            ' Save runs before Close, so if SaveDocumentItems throws, the form stays open.
            If Key = "SaveDocumentItems" Then
                Me.SaveDocumentItems()
                Me.Close()
            End If

            If Key = "Close" Then
                Me.Close()
            End If
        End Sub

#End Region


        Private WithEvents m_FH As FormHost
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' Assigning the WithEvents field hooks m_FH_ControlEvent, so hosted-control events are
            ' not handled until layout has run.
            Me.m_FH = Me.Host.Control("FormHost1")
        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            ' Clearing the field unhooks the ControlEvent handler before the base close logic
            ' runs.
            Me.m_FH = Nothing
            MyBase.OnClose(cancel)
        End Sub

        Private Sub m_FH_ControlEvent(sender As BW2Browser.Forms.Control, e As ControlEventArg) Handles m_FH.ControlEvent
            Try
                If sender.Name = "TreeGridSearchResult" AndAlso TypeOf (e) Is DoubleClickRow Then
                    ' Handled marks the double-click as consumed, and the save is triggered
                    ' through the same menu item the toolbar uses.
                    e.Handled = True
                    Me.Menus("SaveDocumentItems").Click()
                End If
            Catch ex As Exception
                ' Errors are shown to the user rather than propagated out of the event handler.
                MsgBox(ex.Message, "Prime")
            End Try
        End Sub
    End Class
End Namespace
