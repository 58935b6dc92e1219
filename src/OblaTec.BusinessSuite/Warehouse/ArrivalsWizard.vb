' Collects the account, date, number and remarks for a warehouse arrival in a dialog, and returns
' OK only after the entered data passes its checks. OnCreate registers the runtime properties that
' the rest of the class reads by name. OK runs CheckData, which checks that the data is complete
' and that the date is not in the future. A new number is checked separately: CheckNumber counts
' the matching purchase documents of the chosen account and rejects the value as a duplicate. The
' account should be set before the number, because CheckNumber returns 0 while the account is
' empty.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms

Namespace Warehouse
Public Class ArrivalsWizard
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Account, date and number are flagged RequiresValue, while remarks are optional. All four are
    ''' created with the same third argument and read back by name everywhere else.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        With Properties.Add("Runtime_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
            .RequiresValue = True
            .MustNotSave = False
        End With

        With Properties.Add("Runtime_Date", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
            .RequiresValue = True
            .MustNotSave = False
        End With

        With Properties.Add("Runtime_Number", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            .RequiresValue = True
            .MustNotSave = False
        End With

        With Properties.Add("Runtime_Remarks", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        End With

        ' The date starts at today, which is the latest date CheckData accepts.
        Properties("Runtime_Date").Value = Date.Today

    End Sub
    ''' <summary>
    ''' Only Click events are acted on. OK reports success only when CheckData throws nothing, and
    ''' Cancel closes without setting DialogResult here.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        If e.Name = "Click" Then
            Select Case sender.Name
                Case "ButtonOK"
                    Try
                        CheckData()
                        Me.Hide()
                        DialogResult = BusinessItem.BW2DialogResult.OK
                    Catch ex As BW2DataException
                        ' The Hide and OK result above were skipped, so the wizard stays open for
                        ' the user to correct the value.
                        e.Handled = True
                        OnDataException(ex)
                    End Try
                Case "ButtonCancel"
                    Me.Close()
            End Select
        End If

    End Sub


    Private Sub CheckData()
        CheckDataComplete()

        ' Only the date parts are compared: today passes whatever the time, and tomorrow throws.
        If Properties("Runtime_Date").ValueAsDateTime.Date > Date.Today Then
            Throw (New BW2InvalidDataException(Properties("Runtime_Date"), Properties("Runtime_Date").FindControl(), , GetCaptionByKey("ArrivalInvalidDate")))
        End If
    End Sub
    ''' <summary>
    ''' A duplicate number sets cancel, which rejects the new value. The warning goes to the trace
    ''' log when SuppressSubRequests is set, and to a message box otherwise.
    ''' </summary>
    Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        Select Case sender.Name
            Case "Runtime_Number"
                If CheckNumber(NewValue) > 0 Then
                    If SuppressSubRequests Then
                        Portal.Trace.Log(GetCaptionByKey("ArrivalAlreadyEntered"), Me)
                    Else
                        MsgBox("ArrivalAlreadyEntered", "Prime")
                    End If
                    cancel = True
                End If
        End Select
    End Sub

    'Check if another Arrival already exist
    Private Function CheckNumber(ByVal NewValue As Object) As Integer
        ' A count above 0 means another matching document exists. Any exception is logged and
        ' yields 0, so a failing query never blocks the entry.
        Try
            ' If Account_ID or Number Is Empty
            If Properties("Runtime_Account_ID").IsEmpty OrElse NewValue Is Nothing OrElse CStr(NewValue).Trim = "" Then Return 0

            ' Build Query
            Dim AccountID As Int64 = CLng(Properties("Runtime_Account_ID").Value)
            ' Quotes are doubled for the SQL literal, so O'Neil becomes O''Neil. Surrounding
            ' spaces are trimmed before matching.
            Dim Number As String = CStr(NewValue).Replace("'", "''").Trim

            ' Counts documents of this account with this number whose BOID is in the configured
            ' group's member list, excluding documents whose edit status is the item looked up by
            ' GUID.
            Return CInt(Me.GetSQLValue("SELECT COUNT(*)" _
                                     & " FROM terpPurchaseDocuments" _
                                     & " WHERE PurchaseDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("c6d17bd5-93de-4754-9487-37f855768e86").MembersID & ")" _
                                     & " AND PurchaseDocument_Account_ID=" & AccountID _
                                     & " AND PurchaseDocument_Number='" & Number & "'" _
                                     & " AND PurchaseDocument_Edit_Status_Dimension_ID <> " & Portal.GetItemIDbyGUID("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6")))

        Catch ex As Exception
            Portal.Trace.Log(ex.Message, Me)
            Return 0
        End Try
    End Function

End Class
End Namespace
