' Lets the user pick an existing account from the grid TGExistingAccounts, which is filtered by an
' SQL restriction handed in through a runtime property. OnCreate registers the exchange properties
' and OnLayout copies Runtime_Restriction into the grid whenever the dialog is visible.
' OnControlEvent turns either a row double-click or a ButtonOK click into the grid's selected item
' ID, stored in Runtime_Chosen_Account_ID. The ID is written only on the same path that sets the
' OK dialog result.
Imports OblaTec.BW2Browser.Client.Controls
Imports OblaTec.BW2Browser.Client.Forms
Imports OblaTec.BW2Browser.Client.Commands
Imports OblaTec.BW2Browser.Client.UI
Imports OblaTec.BW2Browser.Client.Reports.ReportViewer
Imports OblaTec.BW2Browser.Client.MainMenu
Imports OblaTec.BW2Browser.Client
Imports OblaTec.BW2Browser.Client.Controls.AdvSplitter
Imports OblaTec.BW2Browser.Client.Controls.Callendar
Imports OblaTec.BW2Browser.Client.Messages.ItemMessages
Imports OblaTec.BW2Browser.Client.Infos
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Client.Itemscript
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Connectivity.Ebics.PostFinanceCH.PFCustom
Imports OblaTec.BW2Browser.Client.Controls.TreeGridControl
Imports OblaTec.BW2Browser.Client.Windows
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Integration
Imports OblaTec.BW2Browser.Common
Imports System.Web.Security
Imports Microsoft.VisualBasic.FileIO
Imports System.DirectoryServices.AccountManagement

Namespace Interfaces.BELLERO
Public Class AdressCheck
    Inherits BusinessSuiteBase

    ' NOTES:
    '   - You must mark your class as "Public"

#Region "Private Constants"


#End Region

#Region "Private Vars"

#End Region

#Region " Functions "

#End Region

#Region "   "


#End Region

#Region " BusinessSuiteBase overrides "

    ''' <summary>
    ''' Registers the three runtime properties exchanged with the caller: the two strings and the
    ''' integer that receives the chosen account's ID.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Properties.Add("Runtime_AddressToImport", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("Runtime_Restriction", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("Runtime_Chosen_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        If Visible Then
            ' Reapplied on every layout pass while visible, so a restriction changed between
            ' showings takes effect and the grid only lists accounts matching it.
            CType(Host.Control("TGExistingAccounts"), OblaTec.BW2Browser.Controls.TreeGrid).SQLRestriction = CStr(Properties("Runtime_Restriction").Value)
        End If
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        Dim MustExecute As Boolean = False

        ' A row double-click on the grid and a click on ButtonOK lead to the same selection path;
        ' the double-click event is flagged Handled first.
        If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.DoubleClickRow AndAlso sender.Name = "TGExistingAccounts" Then
            CType(e, OblaTec.BW2Browser.Controls.TreeGrid.DoubleClickRow).Handled = True
            MustExecute = True
        ElseIf e.Name = "Click" AndAlso sender.Name = "ButtonOK" Then
            MustExecute = True
        End If

        If MustExecute Then
            Try

                ' SelectedItemID is read as Long but stored into a property declared tInteger. If
                ' reading or storing raises BW2DataException, DialogResult below is never set to
                ' OK, and OnDataException reports the error.
                Dim ChosenID As Long = CType(Host.Control("TGExistingAccounts"), OblaTec.BW2Browser.Controls.TreeGrid).SelectedItemID
                Properties("Runtime_Chosen_Account_ID").ManagedValue = ChosenID

                DialogResult = BusinessItem.BW2DialogResult.OK

            Catch ex As BW2DataException
                e.Handled = True
                OnDataException(ex, False)
            End Try

        End If
    End Sub
#End Region

End Class
End Namespace
