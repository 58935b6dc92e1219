' Defines the editable properties of an input control item and normalises one of them during
' validation. OnCreate registers binding, caption, formatting, list and behaviour settings, and
' gives Mode a fixed pick list. OnPropertyValidate intercepts changes to RequiresValue before
' passing every change on to the base validation, so that a Boolean value reaches the base as
' either True or Nothing.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Namespace Controls.Design

    Public Class EditInputControlItem
        Inherits EditControlItem

        Protected Overrides Sub OnCreate()

            With MyBase.Properties

                .Add("PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                .Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                .Add("CaptionWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .Add("Translation", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                .Add("Format", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
                .Add("ValueFormat", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
                .Add("DropDownFormat", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
                .Add("ListAsDropDown", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
                .Add("SpecialBrowseGUID", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "6757bd16-bb73-4418-96b9-0371e087edee", "", 0)
                .Add("SQLListItemsStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                .Add("Mode", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

                ' Mode offers three Long-keyed choices: 0 Normal, 1 UpperCase, 2 LowerCase. The
                ' list is attached after Mode is added because Properties("Mode") must already
                ' exist.
                Dim Lst As New Tools.ListItems(True)
                Lst.Add(0L, "Normal")
                Lst.Add(1L, "UpperCase")
                Lst.Add(2L, "LowerCase")
                MyBase.Properties("Mode").ListItems = Lst

                .Add("PasswordChar", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                .Add("AutoTrackDefaults", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

                ' RequiresValue starts as Nothing rather than False, which is the same form
                ' OnPropertyValidate uses for an unset flag.
                .Add("RequiresValue", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal).Value = Nothing

                .Add("EditOnce", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
                .Add("RightAlign", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            End With
        End Sub

        Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            ' For RequiresValue, a Boolean True is kept and False becomes Nothing; for example,
            ' unchecking passes False in and Nothing on. Non-Boolean values and other properties
            ' reach the base unchanged.
            If sender.Name = "RequiresValue" Then
                If TypeOf NewValue Is Boolean Then
                    If CBool(NewValue) Then
                        NewValue = True
                    Else
                        NewValue = Nothing
                    End If
                End If
            End If
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
        End Sub

    End Class

End Namespace
