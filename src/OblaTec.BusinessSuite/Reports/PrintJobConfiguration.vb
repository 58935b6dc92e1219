' Copies a print job configuration together with its print jobs in one database script. DeepClone
' creates the new configuration, then creates one new print job for each existing row and links
' each job to the still unsaved clone through a ResolveID on its UniqueId. The script then runs as
' a single transaction. Copy is the callable action that runs the clone and shows the result.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools

Namespace Reports
    Public Class PrintJobConfiguration
        Inherits BusinessSuiteBase

        Public Sub DeepClone(showCopy As Boolean, Optional overwritePersonnelId As Long = 0)
            Dim Clone As BusinessItem = Nothing
            Dim itemList As New List(Of BusinessItem)()

            Try
                Clone = Me.Portal.CreateItem("b010d13d-70ed-4775-9e40-b4e31acf468b", False)
                itemList.Add(Clone)

                Dim cloneDBS = Me.Portal.CreateDBScript()
                ' Every save below goes into cloneDBS, so the configuration and its jobs are
                ' written together when Execute runs.
                cloneDBS.AddBeginTransaction()
                cloneDBS.AddCommitAllTransactionsOnExecute()

                ' The copy's description is the original description plus a space and the
                ' translated CopyExtension caption.
                Clone.Properties("PrintJobConfiguration_Description").Value = CStr(Properties("PrintJobConfiguration_Description").Value) & " " & Portal.Translation.GetFieldCaption("CopyExtension", Portal.User.CurrentLanguage, "")
                ' With zero, the personnel field keeps whatever value the new item starts with; it
                ' is not copied from this configuration.
                If overwritePersonnelId <> 0 Then
                    Clone.Properties("PrintJobConfiguration_Personnel_ID").Value = overwritePersonnelId
                End If

                Clone.SaveAndCloseToDBScript(cloneDBS)

                Dim tableMultipleQtes As Tools.Table = Me.Portal.GetTable($"SELECT * FROM twofPrintJobs WHERE PrintJob_PrintJobConfiguration_ID = {Me.ID}")

                For i As Integer = 0 To tableMultipleQtes.RowCount - 1 Step 1
                    Dim QTE As BusinessItem = Me.Portal.CreateItem("e4a0bbe3-7905-425b-9eb1-c838adc92ba5", Nothing, True)
                    itemList.Add(QTE)
                    ' The clone has no ID yet, so the link is given as a ResolveID on its UniqueId
                    ' and is resolved when the script runs.
                    QTE.Properties("PrintJob_PrintJobConfiguration_ID").Value = New ResolveID(Clone.UniqueId)
                    QTE.Properties("PrintJob_OrderNumber").Value = tableMultipleQtes.GetValue(i, "PrintJob_OrderNumber")
                    QTE.Properties("PrintJob_Copies").Value = tableMultipleQtes.GetValue(i, "PrintJob_Copies")
                    QTE.Properties("PrintJob_FirstPage_PrinterMapping_ID").Value = tableMultipleQtes.GetValue(i, "PrintJob_FirstPage_PrinterMapping_ID")
                    QTE.Properties("PrintJob_NextPage_PrinterMapping_ID").Value = tableMultipleQtes.GetValue(i, "PrintJob_NextPage_PrinterMapping_ID")
                    QTE.SaveAndCloseToDBScript(cloneDBS)
                Next

                cloneDBS.Execute()

                If showCopy Then
                    Me.Portal.OpenItem(Clone.GUID, BusinessItem.OpenStyle.Normal).Show()
                End If

            Finally
                ' Every created item is closed here whether or not the script ran, unless a save
                ' has already closed it.
                For Each item In itemList
                    If item IsNot Nothing AndAlso Not item.IsClosed Then
                        item.Close()
                    End If
                Next
            End Try
        End Sub

        <CallableAction()>
        Public Sub Copy()
            Me.DeepClone(True, 0)
        End Sub

    End Class
End Namespace
