' Provides the shared behaviour of the attribute and criteria forms, which edit an attribute's
' data type and, for the characteristic type, its characteristic and that characteristic's values.
' AttributeBase adds a runtime property, Runtime_DataType, and fills its choice list on layout
' from the stored Attribute_Datatype. OnPropertyChanged writes each choice back to
' Attribute_Datatype. OnSyncUIState shows either the business-object picker or the characteristic
' picker, button and container for the chosen type. OnControlEvent creates new characteristics and
' new values through dialogs. Attribute and Criteria add only a caption that falls back to a "new"
' caption when the item has no text.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports BusinessProperty = OblaTec.BW2Browser.BusinessObjects.BusinessProperty
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser

Namespace Attributes
Public Class AttributeBase
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' Runtime_DataType exists only on the form; it starts at tNone and is loaded from
        ' Attribute_Datatype in OnLayout.
        Properties.Add("Runtime_DataType", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, PropertyInfo.ContentType.ctNormal, 0)
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        Try
            ' Only the five types added below can be chosen in the runtime list.
            Dim DataTypeList As New ListItems(True)
            DataTypeList.Add(BusinessProperty.BusinessPropertyDataTypeEnum.tString, "AttributeType_1")
            DataTypeList.Add(BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, "AttributeType_2")
            DataTypeList.Add(BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, "AttributeType_4")
            DataTypeList.Add(BusinessProperty.BusinessPropertyDataTypeEnum.tID, "AttributeType_5")
            DataTypeList.Add(BusinessProperty.BusinessPropertyDataTypeEnum.Characteristic, "AttributeType_6")

            Properties("Runtime_DataType").ListItems = DataTypeList

            ' The stored value is read as an integer and cast to the enum. If this or an earlier
            ' step throws, the exception is logged and the grid refresh below is skipped.
            Properties("Runtime_DataType").ManagedValue = CType(CInt(Properties("Attribute_Datatype").Value), BusinessProperty.BusinessPropertyDataTypeEnum)

            CType(Host.Control("TGCharacteristics"), TreeGrid).RefreshData()

        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
        MyBase.OnSyncUIState(reason)

        Try
            ' A Nothing reason means a full sync, so the type-dependent layout is applied as well.
            If reason Is Nothing OrElse reason.Name = "Runtime_DataType" Then
                Dim DataType As String = CStr(Properties("Runtime_DataType").Value)

                ' An empty value leaves the current visibility and read-only state as they are.
                If Not DataType = "" Then
                    ' The string is converted numerically to the enum. A non-numeric value throws
                    ' and is logged by the Catch below.
                    Dim intDataType As BusinessProperty.BusinessPropertyDataTypeEnum = CType(DataType, BusinessProperty.BusinessPropertyDataTypeEnum)
                    Select Case intDataType
                        ' For the ID type, only the business-object picker is shown and given a
                        ' browse GUID. The characteristic controls are hidden and their browse
                        ' GUID is cleared.
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tID
                            Properties("Attribute_BusinessObject_ID").FindControl().Visible = True
                            Properties("Attribute_BusinessObject_ID").BrowseGUID = "6757bd16-bb73-4418-96b9-0371e087edee"
                            Properties("Attribute_Characteristic_ID").FindControl().Visible = False
                            Properties("Attribute_Characteristic_ID").BrowseGUID = ""
                            Host.Control("ButtonCreateNewCharacteristic").Visible = False
                            Host.Container("ContainerCharacteristic").Visible = False

                        Case BusinessProperty.BusinessPropertyDataTypeEnum.Characteristic
                            Properties("Attribute_BusinessObject_ID").FindControl().Visible = False
                            Properties("Attribute_BusinessObject_ID").BrowseGUID = ""
                            Properties("Attribute_Characteristic_ID").FindControl().Visible = True
                            Properties("Attribute_Characteristic_ID").BrowseGUID = "cbf11dde-456c-4fbc-add2-63d824152bc7"
                            Host.Control("ButtonCreateNewCharacteristic").Visible = True
                            Host.Container("ContainerCharacteristic").Visible = True

                        ' Any other type hides both pickers and clears both browse GUIDs.
                        Case Else
                            Properties("Attribute_BusinessObject_ID").FindControl().Visible = False
                            Properties("Attribute_BusinessObject_ID").BrowseGUID = ""
                            Properties("Attribute_Characteristic_ID").FindControl().Visible = False
                            Properties("Attribute_Characteristic_ID").BrowseGUID = ""
                            Host.Control("ButtonCreateNewCharacteristic").Visible = False
                            Host.Container("ContainerCharacteristic").Visible = False
                    End Select

                    ' The data type can be changed only while the item's ID is 0, and it is locked
                    ' once the item has a nonzero ID.
                    Properties("Runtime_DataType").ReadOnly = (ID <> 0)
                End If
            ElseIf reason.Name = "Attribute_Characteristic_ID" Then
                ' A new characteristic changes which values the grid lists, so the grid is
                ' reloaded.
                CType(Host.Control("TGCharacteristics"), TreeGrid).RefreshData()
            End If

        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name
            Case "Runtime_DataType"
                Dim intDataType As Integer = CInt(sender.Value)

                ' The value is written only when it differs, so selecting the current type causes
                ' no write.
                If CInt(Properties("Attribute_Datatype").Value) <> intDataType Then
                    Properties("Attribute_Datatype").Value = intDataType
                End If
        End Select
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        Select Case sender.Name
            Case "ButtonCreateNewCharacteristic"
                If (e.Name = "Click") Then
                    Dim NewCharacteristic As BusinessItem = CreateItem("cbf11dde-456c-4fbc-add2-63d824152bc7", False)

                    NewCharacteristic.ShowDialog()
                    ' An ID still 0 after the dialog means no characteristic was created, and the
                    ' selection is left unchanged.
                    If NewCharacteristic.ID <> 0 Then
                        Properties("Attribute_Characteristic_ID").Value = NewCharacteristic.ID
                    End If
                End If

            Case "TGCharacteristics"
                'MenuItemEnabled
                If TypeOf e Is TreeGrid.QueryMenuItemEnabled Then
                    ' New, Open and Delete are disabled in the values grid while no characteristic
                    ' is selected, which is when the value is Nothing or 0.
                    If (CType(e, TreeGrid.QueryMenuItemEnabled).Key = "NewItem" OrElse
                        CType(e, TreeGrid.QueryMenuItemEnabled).Key = "OpenItem" OrElse
                        CType(e, TreeGrid.QueryMenuItemEnabled).Key = "DeleteItem") AndAlso
                    (Properties("Attribute_Characteristic_ID").Value Is Nothing OrElse CType(Properties("Attribute_Characteristic_ID").Value, Long) = 0) Then
                        CType(e, TreeGrid.QueryMenuItemEnabled).Handled = True
                        CType(e, TreeGrid.QueryMenuItemEnabled).Return = False
                    End If

                    'MenuItem New
                ElseIf e.Name = "MenuItem.NewItem" Then
                    e.Handled = True

                    Dim NewValue As BusinessItem = MyBase.CreateItem("a7afc62b-fb05-4091-bbcc-63167e72f73b", False)
                    ' Links the new value to the currently selected characteristic before the
                    ' dialog opens.
                    NewValue.Properties("Dimension_Custom1_Item_ID").Value = Properties("Attribute_Characteristic_ID").Value
                    NewValue.ShowDialog()
                    ' The grid reloads after the dialog closes, whether or not a value was saved.
                    CType(sender, TreeGrid).RefreshData()
                End If
        End Select
    End Sub
End Class

Public Class Attribute
    Inherits AttributeBase

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        'set caption
        Dim strCaption As String = Portal.Cache.GetItemTextMedium(CType(Properties("Caption_ID").Value, Long))
        ' An empty text, for example on a new item, falls back to the "NewAttribute" caption key.
        If strCaption = "" Then
            Host.CurrentCaption = MyBase.GetCaptionByKey("NewAttribute")

        Else
            Host.CurrentCaption = strCaption
        End If
    End Sub
End Class

Public Class Criteria
    Inherits AttributeBase

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        'set caption
        Dim strCaption As String = Portal.Cache.GetItemTextMedium(CType(Properties("Caption_ID").Value, Long))
        ' An empty text falls back to the "NewCriteria" caption key.
        If strCaption = "" Then
            Host.CurrentCaption = MyBase.GetCaptionByKey("NewCriteria")

        Else
            Host.CurrentCaption = strCaption
        End If
    End Sub
End Class

End Namespace
