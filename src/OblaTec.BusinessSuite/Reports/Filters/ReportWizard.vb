' Gives report filter dialogs a fixed lifecycle. On create, subclasses add runtime properties and
' then restore saved user settings; on layout they fill defaults; on hide they save the settings
' back. ReportWizard only sets the order of these hooks and leaves each one empty. DatesWizard
' adds a from/until date pair, defaults it to today and one month ahead, and stores both dates in
' user settings under DateFrom and DateUntil.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace Reports.Filters
    Public Class ReportWizard
        Inherits BusinessSuiteBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' The properties must exist before OnLoadUserSettings runs, because the loaders write
            ' into Properties by name.
            OnAddProperties()

            OnLoadUserSettings()

        End Sub

        Protected Overrides Sub OnHide()
            MyBase.OnHide()

            OnSaveUserSettings()

        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' An error while filling defaults is logged instead of raised, so the layout still
            ' completes.
            Try
                OnFillProperties()
            Catch ex As Exception
                Me.Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        Protected Overridable Sub OnAddProperties()

        End Sub

        Protected Overridable Sub OnFillProperties()

        End Sub

        Protected Overridable Sub OnLoadUserSettings()

        End Sub

        Protected Overridable Sub OnSaveUserSettings()

        End Sub

    End Class

    Public Class DatesWizard
        Inherits ReportWizard

        Protected Overrides Sub OnAddProperties()
            MyBase.OnAddProperties()
            Me.Properties.Add("Runtime_DateFrom", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Me.Properties.Add("Runtime_DateUntil", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
        End Sub

        Protected Overrides Sub OnFillProperties()
            MyBase.OnFillProperties()
            ' An unset date converts to Date's default value, which equals Nothing, so the
            ' defaults apply only when no from-date was loaded. The until-date is then overwritten
            ' even if a saved one existed.
            If CDate(Me.Properties("Runtime_DateFrom").Value) = Nothing Then
                Me.Properties("Runtime_DateFrom").Value = Date.Today
                ' AddMonths clamps to the last day of the next month when that month is shorter
                ' than the current day number.
                Me.Properties("Runtime_DateUntil").Value = Date.Today.AddMonths(1)
            End If
        End Sub

        Protected Overrides Sub OnLoadUserSettings()
            MyBase.OnLoadUserSettings()
            If Me.UserSettings.KeyExists("DateFrom") Then
                Me.Properties("Runtime_DateFrom").Value = Me.UserSettings.GetDate("DateFrom")
            End If

            If Me.UserSettings.KeyExists("DateUntil") Then
                Me.Properties("Runtime_DateUntil").Value = Me.UserSettings.GetDate("DateUntil")
            End If
        End Sub

        Protected Overrides Sub OnSaveUserSettings()
            MyBase.OnSaveUserSettings()
            ' Values that are DBNull or convert to an empty string are skipped, so a cleared field
            ' leaves the previously saved date in place.
            If Not IsDBNull(Me.Properties("Runtime_DateFrom").Value) AndAlso CStr(Me.Properties("Runtime_DateFrom").Value) <> "" Then
                Me.UserSettings.SetValue("DateFrom", CDate(Me.Properties("Runtime_DateFrom").Value))
            End If
            If Not IsDBNull(Me.Properties("Runtime_DateUntil").Value) AndAlso CStr(Me.Properties("Runtime_DateUntil").Value) <> "" Then
                Me.UserSettings.SetValue("DateUntil", CDate(Me.Properties("Runtime_DateUntil").Value))
            End If
        End Sub

        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If e.Name = "Click" AndAlso sender.Name = "ButtonOK" Then
                Try
                    ' Setting DialogResult can raise BW2DataException. It is marked handled and
                    ' reported through OnDataException instead of propagating.
                    Me.DialogResult = BusinessItem.BW2DialogResult.OK
                Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                    e.Handled = True
                    Me.OnDataException(ex, False)
                End Try
            End If
        End Sub
    End Class

End Namespace
