' Lets the user edit working copies of the parent object's Caption, Caption2, Description,
' Description2 and TranslationPending values, one copy per caption number, and writes them back to
' the parent. OnCreate adds a runtime property for each prefix and number, named "Runtime_" plus
' the prefix and a two-digit number, and fills it from the matching parent property. Edits stay on
' these copies until ApplyTranslations copies them to the parent. That happens either from the
' toolbar item or during save. Before saving, OnBeforeSave compares each copy with its parent
' value and, at the first difference, asks whether to apply, discard or cancel.
Imports OblaTec.BW2Browser

Imports OblaTec.BW2Browser.BusinessObjects

Namespace Administration
    Public Class TranslationWizard
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Each prefix is joined with the numbers 01 up to Portal.Translation.CaptionCount to name
        ''' a parent property; for example, "Caption_Caption" and 3 give "Caption_Caption03".
        ''' </summary>
        Private m_prefixes As String() = {"Caption_Caption", "Caption2_Caption", "Description_Description", "Description2_Description", "TranslationPending_"}
        ''' <summary>
        ''' Prefixes found inside this string get Boolean runtime properties; of the listed prefixes
        ''' only "TranslationPending_" matches, so the others are strings.
        ''' </summary>
        Private m_booleans As String = "TranslationPending_"

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' The key "ApplyTranslations" must match the lookups in OnFillToolBar and
            ' OnMenuItemClick.
            Menus.Add("ApplyTranslations", "Apply2", "disk", "")

            For i As Integer = 0 To m_prefixes.GetUpperBound(0)
                For j As Integer = 1 To Portal.Translation.CaptionCount
                    ' Pads to two digits, so 1 becomes "01"; a count above 99 gives three digits,
                    ' such as "100".
                    Dim strNumber As String = Format(j, "00")
                    If m_booleans.IndexOf(m_prefixes(i)) = -1 Then
                        Properties.Add("Runtime_" & m_prefixes(i) & strNumber, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
                    Else
                        Properties.Add("Runtime_" & m_prefixes(i) & strNumber, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
                    End If

                    ' When the parent lacks the property, the copy keeps its initial value;
                    ' OnBeforeSave and ApplyTranslations skip the same names, so such copies are
                    ' never compared or written back.
                    If Parent IsNot Nothing AndAlso Parent.Properties.Exists(m_prefixes(i) & strNumber) Then
                        Properties.Item("Runtime_" & m_prefixes(i) & strNumber).ManagedValue = Parent.Properties.Item(m_prefixes(i) & strNumber).Value
                    End If
                Next
            Next
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            Dim applyMenu As Tools.MenuItem = Menus("ApplyTranslations")
            ' The apply item is disabled while the wizard is read-only.
            applyMenu.Enabled = Not [ReadOnly]

            Host.ToolBar.Add(applyMenu, True, 0)
        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)

            Select Case Key
                ' Runs the same routine that OnBeforeSave uses when the user chooses to apply.
                Case "ApplyTranslations" : ApplyTranslations()
            End Select
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            ' Only the first difference matters: the Exit For inside the Select leaves the inner
            ' loop, and the check after it leaves the outer loop.
            Dim changedDetected As Boolean = False
            For i As Integer = 0 To m_prefixes.GetUpperBound(0)
                For j As Integer = 1 To Portal.Translation.CaptionCount
                    Dim strNumber As String = Format(j, "00")
                    If Parent IsNot Nothing AndAlso Parent.Properties.Exists(m_prefixes(i) & strNumber) Then
                        ' Compares according to the data type chosen in OnCreate, converting both
                        ' sides with CStr or CBool first.
                        Select Case Properties("Runtime_" & m_prefixes(i) & strNumber).DataType
                            Case BusinessProperty.BusinessPropertyDataTypeEnum.tString
                                If CStr(Parent.Properties.Item(m_prefixes(i) & strNumber).Value) <> CStr(Properties("Runtime_" & m_prefixes(i) & strNumber).Value) Then
                                    ' Changes detected, ask user if changes must be applied
                                    changedDetected = True
                                    Exit For
                                End If
                            Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                                If CBool(Parent.Properties.Item(m_prefixes(i) & strNumber).Value) <> CBool(Properties("Runtime_" & m_prefixes(i) & strNumber).Value) Then
                                    ' Changes detected, ask user if changes must be applied
                                    changedDetected = True
                                    Exit For
                                End If
                            Case Else
                        End Select
                    End If
                Next
                If changedDetected Then
                    Exit For
                End If
            Next

            If changedDetected Then
                ' Filled inside the callback from the user's answer to the three-button question.
                Dim result As YesNoCancelResult = Nothing
                ExecuteAsInteractive(Sub(i As IInteractive)
                                         Dim info As New AskInformationInfo(Of YesNoCancelResult)
                                         info.Message = "ApplyDiscardChangesCancel"
                                         info.Title = "Apply2"
                                         info.ButtonCaptions = {"Apply2", "DiscardChanges", "Cancel"}

                                         result = i.Ask(info)
                                     End Sub, Nothing)
                ' Yes applies, No goes ahead without the edits, any other answer throws and aborts the save.
                If result = YesNoCancelResult.Yes Then
                    ' Apply translations
                    ApplyTranslations()
                ElseIf result <> YesNoCancelResult.No Then
                    ' User cancel
                    Throw New BW2CancelledException("UserCancelled", Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Copies each runtime value onto the parent property of the same name, for every prefix
        ''' and caption number that the parent has.
        ''' </summary>
        Private Sub ApplyTranslations()
            For i As Integer = 0 To m_prefixes.GetUpperBound(0)
                For j As Integer = 1 To Portal.Translation.CaptionCount
                    Dim strNumber As String = Format(j, "00")
                    If Parent IsNot Nothing AndAlso Parent.Properties.Exists(m_prefixes(i) & strNumber) Then
                        Try
                            Parent.Properties.Item(m_prefixes(i) & strNumber).Value = Properties("Runtime_" & m_prefixes(i) & strNumber).Value
                        Catch ex As BW2InvalidDataException
                            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message IsNot Nothing AndAlso ex.InnerException.Message.Equals("BW2UniqueConstraintViolation", StringComparison.InvariantCultureIgnoreCase) Then
                                ' The caption number j serves as the language index, so the
                                ' message names the language whose value clashed.
                                Dim languageName As String = Portal.User.GetLanguageCultureName(j)

                                ' Reads the id of the object that already uses the value from the
                                ' inner exception's Data("Reason"); the DirectCast requires that
                                ' inner exception to be an ArgumentException.
                                Dim ownerId = CLng(DirectCast(ex.InnerException, ArgumentException).Data("Reason"))

                                Dim localizedError As New Nortavex.LocalizableException("TranslationAlreadyUsed", "The translation for [{language}] is already used in another object of the same type: [{id:short}] - [{id:medium}]")
                                localizedError.LocalizableMessage.SetString("language", languageName)
                                localizedError.LocalizableMessage.SetId("id", ownerId)
                                ' Replaces the data exception with a localized message naming the
                                ' language and the other object.
                                Throw localizedError
                            Else
                                ' Other data errors are rethrown with Throw, which keeps their
                                ' original stack trace.
                                Throw
                            End If
                        End Try
                    End If
                Next
            Next
        End Sub

    End Class
End Namespace
