' Backs a dialog that edits a stream property's name, data type and browse GUID. ReturnValue
' starts at 0 and becomes 1 only through the OK button or the SaveAndClose toolbar item, which
' both hide the dialog. Cancel hides it and leaves 0. The browse GUID input is enabled only while
' the data type is tBytes, checked on layout and on every Datatype change.
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.SearchObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global

Namespace Controls
Public Class EditStreamPropertyItem
    Inherits BusinessItem

    '
    ' Methods
    '
    Protected Overrides Sub OnCreate()
        ' A starting value of 0 lets a caller treat a dialog closed without confirming as
        ' cancelled.
        Me.Properties.Add("ReturnValue", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
        Me.Properties.Add("PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
        Me.Properties.Add("Datatype", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
        Dim DT As BusinessProperty.BusinessPropertyDataTypeEnum
        Dim LI As New ListItems(DT, False)
        Me.Properties("Datatype").ListItems = LI
        ' New entries default to the string data type.
        Me.Properties("Datatype").Value = BusinessProperty.BusinessPropertyDataTypeEnum.tString
        Me.Properties.Add("BrowseGUID", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True, PropertyInfo.ContentType.ctNormal, 0)
        Me.Properties("BrowseGUID").BrowseGUID = "7bab845a-7270-4a6e-8b33-0b16bb2a8482"
    End Sub
    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        Select Case e.Name
            Case "Click"
                Select Case sender.Name
                    Case "ButtonOK"
                        Me.Properties("ReturnValue").Value = 1
                        Me.Hide()
                    Case "ButtonCancel"
                        Me.Hide()
                End Select
        End Select
    End Sub
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        Select Case sender.Name
            Case "Datatype"
                ' Keeps the browse GUID input's enabled state in step with the chosen data type.
                Me.ValDatatype()
        End Select
    End Sub
    Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
        Select Case sender.Key
            Case "SaveAndClose"
                Me.Properties("ReturnValue").Value = 1
                Me.Hide()
        End Select
    End Sub

    Protected Overrides Sub OnLayout()
        ' ValDatatype does nothing before the host form exists, so the initial state is applied
        ' once the layout is built.
        Me.ValDatatype()
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        ' The SaveAndClose key is handled in OnMenuItemClickInternal.
        Me.Host.ToolBar.Add("SaveAndClose", "SaveAndClose", "GenSaveClose", "", True, 0)
    End Sub

    Private Sub ValDatatype()
        If Not Me.Host Is Nothing AndAlso Not Me.Host.GetForm Is Nothing Then
            If CInt(Me.Properties("Datatype").Value) = BusinessProperty.BusinessPropertyDataTypeEnum.tBytes OrElse CInt(Me.Properties("Datatype").Value) = BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then
                Me.Host.Control("InputBrowseGUID").Enabled = True
            Else
                Me.Host.Control("InputBrowseGUID").Enabled = False
            End If
        End If
    End Sub
End Class
End Namespace
