' Exports web shop baskets in a chosen state to an XML file and marks exported baskets with state
' 2. OnCreate registers two menus, OnLayout places them on the search result grid's toolbar, and a
' left click on either calls XMLExport with state 1 or 2 and then reloads the grid. XMLExport
' reads baskets, their entries and an account lookup, then writes one Order element per basket
' that has entries. The state updates are queued in a DBScript and run only after the file has
' been written and closed.
Imports System


Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools

Namespace Catalogs
    Friend Class OrdersOverview
        Inherits BusinessSuiteBase

        Public Sub New()

        End Sub

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' The keys registered here are the ones OnLayout fetches and OnMenuItemClickInternal
            ' switches on, so the three places must stay in step.
            Me.Menus.Add("XMLExport", "WebXMLExport", "export", "")
            Me.Menus.Add("XMLExport_Exported", "WebXMLExport_Exported", "export", "")
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            Try
                Dim grid As TreeGrid = DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid)
                ' Both export buttons share one new toolbar cell; if the grid control cannot be
                ' found or cast, the exception is caught and layout goes on without the buttons.
                Dim cell As Integer = grid.ToolBar.AddCell(True)
                grid.ToolBar.Add(Menus("XMLExport"), True, cell)
                grid.ToolBar.Add(Menus("XMLExport_Exported"), True, cell)
            Catch ex As Exception

            End Try
        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)
            ' Only left clicks export, and the grid is reloaded after every export attempt,
            ' including a cancelled one, so rows whose state changed show their new state.
            If Button = Windows.Forms.MouseButtons.Left Then
                Select Case sender.Key
                    Case "XMLExport"
                        XMLExport(1)
                        Try
                            DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid).RefreshData()
                        Catch ex As Exception

                        End Try

                    Case "XMLExport_Exported"
                        XMLExport(2)
                        Try
                            DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid).RefreshData()
                        Catch ex As Exception

                        End Try
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Status selects which basket state to export; for any value other than 2 each exported
        ''' basket is queued to be set to state 2, so exporting state 2 writes the file but changes
        ''' nothing in the database.
        ''' </summary>
        Private Sub XMLExport(Status As Integer)
            Try
                Application.Hourglass()
                Application.StatusProgressVisible = True
                Dim SQLAry(2) As String
                SQLAry(0) = "SELECT * FROM tbw2WebShopBaskets WHERE WebShopBasket_State=" & Status
                SQLAry(1) = "SELECT * FROM tbw2WebShopBaskets INNER JOIN tbw2WebShopBasketsEntries ON WebShopBasketEntry_WebShopBasket_GUID = WebShopBasket_GUID WHERE WebShopBasket_State=" & Status
                ' Unlike the other two queries, this one is not restricted by state; it only
                ' serves as a lookup from account ID to account number.
                SQLAry(2) = "SELECT Account_ID, Account_Number FROM terpAccounts INNER JOIN tbw2WebShopBaskets ON WebShopBasket_Account_ID = Account_ID"

                Dim Tables() As Table = GetTables(SQLAry)
                Dim Baskets As Table = Tables(0)
                Dim BasketsEntries As Table = Tables(1)
                Dim Accounts As Table = Tables(2)

                ' When there are no baskets or no entries, the user gets a message before any file
                ' dialog appears; the outer Finally still clears the hourglass and progress
                ' display.
                If Baskets Is Nothing OrElse Baskets.RowCount <= 0 OrElse BasketsEntries Is Nothing OrElse BasketsEntries.RowCount <= 0 Then
                    MsgBox("WebNoNewOrders")
                    Return
                End If

                Dim FileName As String = FileDialog.SaveAsDialog("WebXMLExport", "", "", "XML Dateien (*.xml)|*.xml")
                ' Cancelling the dialog returns before any script or file is created.
                If String.IsNullOrEmpty(FileName) Then Return
                Dim Script As DBScript = Portal.CreateDBScript()
                Script.AddBeginTransaction()
                Script.AddCommitAllTransactionsOnExecute()
                Using Stream As New IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
                    Using sw As New IO.StreamWriter(Stream, System.Text.Encoding.Default)
                        sw.WriteLine("<?xml version=""1.0""?>")
                        sw.WriteLine("<Orders>")
                        For i As Integer = 0 To Baskets.RowCount - 1
                            Dim BasketGUID As String = CStr(Baskets.GetValue(i, "WebShopBasket_GUID"))
                            ' The update is queued for every basket in the state, including
                            ' baskets that produce no Order element because they have no entries.
                            If Status <> 2 Then Script.AddSQL("UPDATE tbw2WebShopBaskets SET WebShopBasket_State=2 WHERE WebShopBasket_GUID = '" & BasketGUID & "'")
                            Try

                                ' The filter limits BasketsEntries to this basket's rows, so
                                ' RowCount and the row indexes used by GetValue below refer only
                                ' to those rows.
                                BasketsEntries.Filters.Add(BasketsEntries.Columns.Column("WebShopBasketEntry_WebShopBasket_GUID").Index, FilterOperator.Equal, BasketGUID, False, False)
                                BasketsEntries.Filters.Filter()
                                If BasketsEntries.RowCount > 0 Then
                                    Dim AccountID As Long = CLng(Baskets.GetValue(i, "WebShopBasket_Account_ID"))
                                    ' The customer ID written to the file is the account number
                                    ' found by looking up the basket's account ID in the Accounts
                                    ' table.
                                    Dim CustomerID As Long = CLng(Accounts.GetValue(Accounts.GetRowIndex(AccountID, "Account_ID"), "Account_Number"))
                                    sw.WriteLine("<Order CustomerID=""" & CustomerID & """ AdressID=""" & AccountID & """>")
                                    For ii As Integer = 0 To BasketsEntries.RowCount - 1
                                        ' Only the article number is XML escaped; Count and Cost
                                        ' are written as plain CStr values.
                                        sw.WriteLine(" <Article No=""" & System.Security.SecurityElement.Escape(CStr(BasketsEntries.GetValue(ii, "WebShopBasketEntry_External_ID"))) & """ Count=""" & CStr(BasketsEntries.GetValue(ii, "WebShopBasketEntry_Count")) & """ Cost=""" & CStr(BasketsEntries.GetValue(ii, "WebShopBasketEntry_Cost")) & """ />")
                                    Next
                                    sw.WriteLine("</Order>")
                                End If

                            Finally
                                ' Clearing the filter in Finally restores the full entry set, so
                                ' the next basket's filter is not applied on top of this one's,
                                ' even if writing failed.
                                BasketsEntries.Filters.Clear()
                                BasketsEntries.Filters.Filter()
                            End Try
                        Next
                        sw.WriteLine("</Orders>")
                        sw.Close()
                    End Using
                    Stream.Close()
                End Using
                ' The queued updates run only after the file is complete; an exception while
                ' writing skips this line, so no basket state changes.
                Script.Execute()
            Catch ex As Exception
                ' Any failure is logged and shown to the user, and the Finally below always
                ' restores the hourglass and progress display.
                Portal.Trace.Log(ex, Me)
                MsgBox(GetCaptionByKey("ActionFailed") & " " & ex.Message)
            Finally
                Application.StatusProgressVisible = False
                Application.EndHourglass()
            End Try

        End Sub

    End Class
End Namespace
