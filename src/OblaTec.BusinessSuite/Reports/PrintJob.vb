' Gives a new print job the next order number within its configuration when it is laid out.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace Reports
    Public Class PrintJob
        Inherits BusinessSuiteBase

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            If Me.ID = 0 Then
                ' Only unsaved jobs (ID 0) are numbered. The query counts existing print jobs of
                ' this object type in the same configuration and adds one, so the first job gets 1
                ' and a configuration that already has three jobs gives 4.
                Dim intOrderNumber As Integer = CInt(Me.Portal.GetSQLValue("SELECT COUNT(*) + 1 FROM twofPrintJobs " &
                                                                           " WHERE PrintJob_BOID = " & CStr(Me.Portal.GetItemIDbyGUID("e4a0bbe3-7905-425b-9eb1-c838adc92ba5")) &
                                                                           " AND PrintJob_PrintJobConfiguration_ID = " & CStr(CLng(Me.Properties("PrintJob_PrintJobConfiguration_ID").Value))))
                Me.Properties("PrintJob_OrderNumber").Value = intOrderNumber
            End If
        End Sub

    End Class
End Namespace
