' Keeps a project product row from being soft-deleted interactively while a matching service with
' no status exists. When such a service is found, it shows a message and passes the item to
' DeleteLater.
Imports OblaTec.BW2Browser.Tools.Table
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports Nortavex.Accounts.Search
Imports Nortavex.Accounts
Imports Nortavex.BackgroundJobs
Imports Nortavex.Connectivity.Workflow
Imports Nortavex.Connectivity.Google.Shared
Imports Nortavex.Shared
Imports Nortavex.Connectivity.Google
Imports Nortavex.Connectivity.Google.Ads
Imports Nortavex.TaxSchedules
Imports Nortavex.TaxSchedules.Search
Imports Nortavex.Workflows
Imports Nortavex.Workflows.TaskAssignments
Imports Nortavex.Utils


Namespace Projects

    Public Class ProjectServiceTypes
        Inherits BusinessSuiteBase


#Region " Business Suite Events "

        ''' <summary>
        ''' Before soft-deleting an item.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As Infos.BusinessObjectInfo, ByVal DeleteInfo As OblaTec.BW2Browser.DeleteInfo)

            ' The check runs only for checked, soft deletes in an interactive application.
            If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete AndAlso DeleteInfo.Portal.Application.Interactive Then

                ' Matches services on the same project and product, and on the same task, with two
                ' null task IDs counting as equal. A service whose status dimension is NULL counts
                ' as not closed.
                Dim selectStatement As String = " SELECT 1 FROM terpProjectsProducts " & vbNewLine
                selectStatement &= " JOIN terpServices on ProjectProduct_Project_ID = Service_Project_ID " & vbNewLine
                selectStatement &= " AND (ISNULL(ProjectProduct_ProjectTask_ID,0) = ISNULL(Service_ProjectTask_ID,0) OR ProjectProduct_ProjectTask_ID = Service_ProjectTask_ID) " & vbNewLine
                selectStatement &= " AND ProjectProduct_Product_ID = Service_Product_ID " & vbNewLine
                selectStatement &= " WHERE(ProjectProduct_ID = " & ItemID & " AND service_Status_Dimension_ID Is NULL) "

                Dim result As OblaTec.BW2Browser.Tools.Table = DeleteInfo.Portal.GetTableNoCacheUpdate(selectStatement)

                If Not result Is Nothing Then
                    If result.RowCount > 0 Then

                        ' The message goes to the calling business item, or to the application's
                        ' start item if there is none.
                        Dim deleteBI = If(DeleteInfo.GetCallingBusinessItem(), DeleteInfo.Portal.Application.StartItem)

                        deleteBI.MsgBox("NonClosedServicesPresent", "DeleteServiceType", OblaTec.BW2Browser.Forms.MessageBoxStyle.Information, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")

                        DeleteInfo.DeleteLater(ItemID, BOI.ID)

                    End If
                End If

            End If

        End Sub

#End Region

        ''' <summary>
        ''' Empty override; MyBase is not called, so no recommended validation SQL is set here.
        ''' </summary>
        Protected Overrides Sub SetUserValidationRulesRecommendedSQL()
        End Sub

    End Class
End Namespace
