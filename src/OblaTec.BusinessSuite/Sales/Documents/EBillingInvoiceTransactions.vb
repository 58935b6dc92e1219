' Lets a user export stored e-billing XML payloads from the invoice grid to a folder they choose.
' The grid control is looked up once layout is complete and kept in a field that the menu and
' event handlers read. Two row context menu entries export either the invoice XML or the response
' XML for each selected row, and double-clicking a row exports that row's invoice XML. Both paths
' collect the grid's identifiers and hand them to SaveInvoiceXmls, which queries the stored bytes
' and writes one file per row. They then open the folder in Explorer and raise a localizable error
' if any payload was empty.
Imports System.Windows.Forms
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

#Region "E-BILLING_SERVICE_NAMESPACE"
Namespace Sales.Documents
    Public Class EBillingInvoiceTransactions
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Set in OnLayoutComplete; the menu and double-click handlers read it, so they rely on
        ''' layout having finished before any click arrives.
        ''' </summary>
        Private m_EInvoices As TreeGrid
        Private Shared ms_ipas As New Hashtable

        ''' <summary>
        ''' Registers the two export items under the keys that OnMenuItemClick and the context menu
        ''' builder look up.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Menus.Add("SaveInvoiceXml", "SaveEBillingInvoiceXml", "LogSalesEBillXML", "")
            Menus.Add("SaveResponseXml", "SaveEBillingResponseXml", "LogSalesEBillLog", "")
        End Sub
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            m_EInvoices = CType(Host.Control("TGEBillServiceInvoices"), TreeGrid)
        End Sub
        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            Select Case Key
                Case "SaveInvoiceXml", "SaveResponseXml"
                    Dim dialog As New FolderBrowserDialog()
                    If dialog.ShowDialog() = DialogResult.OK Then
                        If dialog.SelectedPath IsNot Nothing Then
                            Dim localPath = dialog.SelectedPath
                            ' Grid IDs are row keys, not e-billing identifiers, so each one is
                            ' mapped to its row index and the identifier column is read from the
                            ' grid's backing table.
                            Dim IDs As Long() = m_EInvoices.GetSelectedIDs()
                            Dim identifiers As String() = New String(IDs.Length - 1) {}
                            For i As Integer = 0 To IDs.Length - 1
                                Dim index As Integer = m_EInvoices.GetRowIndex(IDs(i))
                                identifiers(i) = CType(m_EInvoices.InnerTable.GetValue(index, "EBillServiceInvoice_Identifier"), String)
                            Next
                            Dim success As Boolean
                            ' One writer serves both menu keys; only the flag decides which column
                            ' is read and which file name suffix is used.
                            If Key = "SaveInvoiceXml" Then
                                success = SaveInvoiceXmls(localPath, identifiers, False)
                            Else
                                success = SaveInvoiceXmls(localPath, identifiers, True)
                            End If
                            'open the whole folder and hope that it only contains the required files
                            Shell("Explorer.exe /e,/root,""" & localPath & """", AppWinStyle.NormalFocus)
                            'throw exception about non existent files
                            If Not success Then
                                ' Raised after Explorer has opened, so the files that were written
                                ' stay visible even when some rows had no stored XML.
                                Throw New Nortavex.LocalizableException("EBillServiceFailedToSaveXML", "Some requested XMLs don't exist")
                            End If
                        End If
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Returns False when at least one matching row holds a null payload; those rows are
        ''' skipped while the others are still written. Throws when no row matches any identifier.
        ''' </summary>
        Private Function SaveInvoiceXmls(ByVal localPath As String, ByVal identifiers As String(), ByVal isResponse As Boolean) As Boolean
            Dim successfullyRetrieved As Boolean = True
            Dim columnName As String
            If isResponse Then
                columnName = "EBillServiceInvoice_ResponseData"
            Else
                columnName = "EBillServiceInvoice_Data"
            End If
            Dim quotedIdentifiers As String() = New String(identifiers.Length - 1) {}
            For j As Integer = 0 To identifiers.Length - 1
                ' Doubles single quotes, so an identifier such as AB'12 becomes AB''12 and stays
                ' inside its SQL string literal.
                quotedIdentifiers(j) = Replace(identifiers(j), "'", "''")
            Next
            ' Builds an IN list: identifiers A1 and B2 give IN ('A1', 'B2'). The identifier column
            ' is selected too, because result rows need not follow the input order and each file
            ' name is taken from its own row.
            Dim SQL As String = "SELECT [" & columnName & "], [EBillServiceInvoice_Identifier] " & _
            " FROM [terpEBillServiceInvoices] WHERE [EBillServiceInvoice_Identifier] IN ('" + TextConverter.Join(quotedIdentifiers, "', '") + "')"
            Dim table = Portal.GetTableNoCacheUpdate(SQL)
            ' Thrown before any file is written, so the caller never reaches the Explorer call in
            ' this case.
            If table.RowCount = 0 Then
                Throw New BW2Exception("No such invoice identifier")
            End If
            For k As Integer = 0 To table.RowCount - 1
                ' A null payload comes back as Nothing and marks the export incomplete instead of
                ' stopping it.
                Dim xml As Byte() = CType(table.GetValue(k, columnName), Byte())
                If xml Is Nothing Then
                    successfullyRetrieved = False
                Else
                    Dim identifier As String = CStr(table.GetValue(k, "EBillServiceInvoice_Identifier"))
                    Dim filename As String
                    If isResponse Then
                        ' The suffix keeps both kinds apart: identifier X produces X.xml and
                        ' X_Response.xml, so both exports can share one folder.
                        filename = identifier & "_Response.xml"
                    Else
                        filename = identifier & ".xml"
                    End If
                    ' Any existing file with the same name is overwritten.
                    IO.File.WriteAllBytes(IO.Path.Combine(localPath, filename), xml)
                End If
            Next
            Return successfullyRetrieved
        End Function

        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            ' The export menu is offered only for plain data rows; grouped rows and link cells get
            ' no menu from this handler.
            If sender.Name = "TGEBillServiceInvoices" AndAlso TypeOf e Is TreeGrid.OnShowContextMenu Then
                Dim Args As TreeGrid.OnShowContextMenu = CType(e, TreeGrid.OnShowContextMenu)
                If Not Args.IsGroupedRow AndAlso Not Args.IsLink Then
                    Dim menu As New MenuBar
                    menu.Add(Menus("SaveInvoiceXml"))
                    menu.Add(Menus("SaveResponseXml"))
                    CType(sender, TreeGrid).RowContextMenu = menu
                    e.Handled = True
                End If
                Args = Nothing
            ElseIf TypeOf e Is TreeGrid.DoubleClickRow Then
                Dim entityId = CType(sender, TreeGrid).SelectedItemID
                ' An ID of 0 is treated as no selection, and the export is skipped.
                If entityId <> 0 Then
                    Dim dialog As New FolderBrowserDialog()
                    If dialog.ShowDialog() = DialogResult.OK Then
                        If dialog.SelectedPath IsNot Nothing Then
                            Dim localPath = dialog.SelectedPath
                            Dim identifiers(1) As String
                            Dim index As Integer = m_EInvoices.GetRowIndex(entityId)
                            identifiers(0) = CType(m_EInvoices.InnerTable.GetValue(index, "EBillServiceInvoice_Identifier"), String)
                            ' Double-click always saves the invoice XML, never the response. A
                            ' missing XML raises a message after the folder has been opened.
                            Dim success As Boolean = SaveInvoiceXmls(localPath, identifiers, False)
                            'open the whole folder and hope that it only contains the required files
                            Shell("Explorer.exe /e,/root,""" & localPath & """", AppWinStyle.NormalFocus)
                            If Not success Then
                                Throw New Nortavex.LocalizableException("EBillServiceFailedToSaveXML", "Some requested XMLs don't exist")
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

    End Class
End Namespace
#End Region
