' Backs a dialog that shows the rows of a caller-supplied table in the grid TGColumnFilterData and
' reports which rows the user chose. The caller sets Table, and optionally Title, before the
' layout completes. OnLayoutComplete then binds the table, with its first column as row ID and the
' others as visible columns, and restores its selection. The buttons and a row double-click hide
' the dialog, after which GetButtonResult tells Cancel from OK and GetSelectedIDs reads the
' selected rows.
Imports OblaTec.BW2Browser.Configuration
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Tools

Namespace Controls.Grid.Filters
    Public Class ColumnFilterBrowser
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

        Private m_Title As String = ""
        Private m_Table As Table
        ''' <summary>
        ''' Stays OK unless Cancel is pressed or the form is closed, so ButtonNone and a
        ''' double-click also report OK.
        ''' </summary>
        Private m_ButtonResult As MessageBoxButton = MessageBoxButton.OK

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns the IDs from the given column of the rows selected in the table, or an empty
        ''' array when there is no table or no row.
        ''' </summary>
        Public Function GetSelectedIDs(ByVal IDColumn As String) As Long()
            Dim IDs As Long() = New Long() {}

            If m_Table Is Nothing OrElse m_Table.RowCount <= 0 Then
                Return IDs
            End If

            Dim arr As New ArrayList

            For i As Integer = 0 To m_Table.RowCount - 1
                If m_Table.Rows.Selected(i) Then
                    arr.Add(CLng(m_Table.GetValue(i, IDColumn)))
                End If
            Next

            ReDim IDs(arr.Count - 1)
            arr.CopyTo(IDs)

            Return IDs
        End Function

        Public Function GetButtonResult() As MessageBoxButton
            Return m_ButtonResult
        End Function

        Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            If TypeOf e Is TreeGrid.DoubleClickRow Then
                If sender.Name = "TGColumnFilterData" Then
                    e.Handled = True
                    Me.Hide()
                End If
            ElseIf e.Name = "Click" Then
                Select Case sender.Name
                    Case "ButtonNone"
                        e.Handled = True

                        ' Clearing the selection before hiding makes GetSelectedIDs return an
                        ' empty array together with an OK result.
                        m_Table.Rows.ClearSelection()

                        Me.Hide()
                    Case "ButtonOK"
                        e.Handled = True
                        Me.Hide()
                    Case "ButtonCancel"
                        e.Handled = True
                        m_ButtonResult = MessageBoxButton.Cancel
                        Me.Hide()
                End Select
            End If
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()

            ' Without a title, the text for the caption key ColumnFilterData is appended to the
            ' host caption.
            If m_Title = "" Then
                Host.CurrentCaption &= " " & Me.GetCaptionByKey("ColumnFilterData")
            Else
                Host.CurrentCaption &= " " & m_Title
            End If

            If Host.ControlNames.ContainsKey("TGColumnFilterData") Then
                Dim TG As TreeGrid = Host("TGColumnFilterData")
                Dim arr As New ArrayList
                Dim IDs As Long()

                ' The table's current selection is read from its first column before the grid is
                ' bound to the table.
                For i As Integer = 0 To m_Table.RowCount - 1
                    If m_Table.Rows.Selected(i) Then
                        arr.Add(CLng(m_Table.GetValue(i, m_Table.Columns.Column(0).Index)))
                    End If
                Next

                ' With no selection, ReDim gives an empty array whose upper bound is -1, which the
                ' check below relies on.
                ReDim IDs(arr.Count - 1)
                arr.CopyTo(IDs)

                TG.SetIDColumn(m_Table.Columns.Column(0).Name)
                TG.InnerTable = m_Table

                TG.Columns.Clear()
                For i As Integer = 1 To m_Table.Columns.Count - 1
                    TG.Columns.Add(m_Table.Columns.Column(i).Name, "", "Medium")
                Next

                TG.RefreshDataLocal()

                ' When nothing was selected, the first row is selected, so a table with rows opens
                ' with one highlighted.
                If IDs.GetUpperBound(0) < 0 Then
                    If TG.InnerTable.RowCount > 0 Then
                        TG.SetSelection(New Long() {CLng(TG.InnerTable.GetValue(0, 0))})
                    End If
                Else
                    TG.SetSelection(IDs)
                End If
                TG.ScrollToSelection()
            End If
        End Sub

        ''' <summary>
        ''' Any close through the form marks the result Cancel.
        ''' </summary>
        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            MyBase.OnClose(cancel)
            m_ButtonResult = MessageBoxButton.Cancel
        End Sub

        Public Property Title() As String
            Get
                Return m_Title
            End Get
            Set(ByVal Value As String)
                m_Title = Value
            End Set
        End Property

        Public Property Table() As Table
            Get
                Return m_Table
            End Get
            Set(ByVal value As Table)
                m_Table = value
            End Set
        End Property
    End Class
End Namespace
