' Adds a RuntimeAccount column to the master table. For a document with an account, it fills that
' column with the mailing address built from the account and its contact.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Dialogs
Imports OblaTec.BW2Global
Imports System.Drawing

Imports Nortavex.Common.Payments
Imports Nortavex.Business
Imports OblaTec.BW2Client
Imports Nortavex.Business.Common

Namespace Reports.ActiveReport.Reports.Products
Public Class DataAssemblingDocumentReport
    Inherits DataBinder

#Region " ON DATA QUERIED "

    Protected Overrides Sub OnAfterGetData()
        MyBase.OnAfterGetData()

        ' The column is added even when no address is filled, so the layout field always has a
        ' source.
        If Not Me.TableMaster.Columns.Exists("RuntimeAccount") Then
            Me.TableMaster.Columns.Add("RuntimeAccount")
        End If

        If TableMaster IsNot Nothing AndAlso TableMaster.RowCount > 0 Then
            Dim AccountID As Long = TableMaster.GetValue(0, "AssemblingDocument_Account_ID")
            ' An account ID of 0 leaves RuntimeAccount empty. Only the first master row is read
            ' and filled.
            If AccountID <> 0 Then
                Dim AccountContactID As Long = TableMaster.GetValue(0, "AssemblingDocument_AccountContact_ID")
                Dim Address As String = CType(ReportEngine.BusinessItem, BusinessSuiteBase).GetMailingAddress(AccountID, AccountContactID)
                TableMaster.SetValue(0, "RuntimeAccount", Address)
            End If
        End If

    End Sub

#End Region

End Class
End Namespace
