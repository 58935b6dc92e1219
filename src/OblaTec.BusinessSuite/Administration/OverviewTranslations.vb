' Hosts the translations grid and decides when its rows may be edited together. It opens the
' translation editor for one row or for a group of rows with identical captions. Open requests and
' the EditTranslation menu create the editor bound to the grid. Enable queries and context-menu
' requests both ask EditAllowed. An InvalidRows event raised by the editor after saving refreshes
' the grid.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Namespace Administration
  Public Class OverviewTranslations
    Inherits BusinessSuiteBase

    Sub New()
      MyBase.New()
    End Sub

    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()

      Menus.Add("EditTranslation", "EditTranslation", "edittranslation")
      Menus.Add("Show", "ShowItem", "edit")

    End Sub

    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()

      ' Host is checked first because the grid is looked up through it; EnableActions is switched
      ' off only while the form is visible.
      If Me.Visible AndAlso Host IsNot Nothing Then
        DirectCast(Host.Control("TGTranslations"), TreeGrid).EnableActions = False
      End If

    End Sub

    Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
      MyBase.OnControlEvent(sender,e)

      Select Case sender.Name
        Case "TGTranslations"
          Select Case e.Name
            Case "MenuItem.OpenItem"
              ' The open request is flagged as handled and routed to the translation editor
              ' instead.
              e.Handled = True

              EditTranslation(DirectCast(sender, TreeGrid))
            Case Else
              ' Select Case True tests the cases in order, so the InvalidRows name check is
              ' reached only for events of neither typed kind.
              Select Case True
                Case TypeOf e Is TreeGrid.QueryMenuItemEnabled
                  With DirectCast(e, TreeGrid.QueryMenuItemEnabled)
                    Select Case .Key
                      Case "OpenItem"
                        e.Handled = True

                        Dim TG As TreeGrid = DirectCast(sender, TreeGrid)
                        ' The OpenItem entry follows the same rule as the context menu, so both
                        ' agree on which selections are editable.
                        .Return = EditAllowed(TG, TG.GetSelectedIDs())
                    End Select
                  End With
                Case TypeOf e Is TreeGrid.OnShowContextMenu
                  With DirectCast(e, TreeGrid.OnShowContextMenu)
                    With DirectCast(sender, TreeGrid)
                      Dim ids As Int64() = .GetSelectedIDs()

                      If EditAllowed(DirectCast(sender, TreeGrid), ids) Then
                        ' An upper bound above 0 means two or more rows and selects the plural
                        ' caption; the Show entry is added only for exactly one row.
                        If ids.GetUpperBound(0) > 0 Then
                          Menus("EditTranslation").SetCaptionKey("EditTranslations")
                        Else
                          Menus("EditTranslation").SetCaptionKey("EditTranslation")
                        End If

                        Dim mb As New MenuBar()
                        mb.Add(Menus("EditTranslation"))

                        If ids.GetUpperBound(0) = 0 Then
                          mb.AddSeparator()
                          mb.Add(Menus("Show"))
                        End If

                        .RowContextMenu = mb
                      Else
                        ' Clearing the menu shows no context menu when the selected rows cannot be
                        ' edited together.
                        .RowContextMenu = Nothing
                      End If
                    End With
                  End With
                Case e.Name = "InvalidRows"
                  DirectCast(sender, TreeGrid).RefreshData()
              End Select
          End Select
      End Select
    End Sub

    Protected Overrides Sub OnMenuItemClickInternal(sender As OblaTec.BW2Browser.Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)
      MyBase.OnMenuItemClickInternal(sender, Button)

      ' Only left-button clicks act; other buttons fall through after the base handling.
      If Button = System.Windows.Forms.MouseButtons.Left Then
        Select Case sender.Key
          Case "EditTranslation"
            EditTranslation(DirectCast(Host.Control("TGTranslations"), TreeGrid))
          Case "Show"
            With DirectCast(Host.Control("TGTranslations"), TreeGrid)
              OpenItem(CLng(.InnerTable.GetValue(.IDColumn))).Show()
            End With
          Case Else
        End Select
      End If


    End Sub

    Private Sub EditTranslation(TG As TreeGrid)
      ' The created item is cast to OverviewTranslation and bound to the grid before Show, so its
      ' fields are filled from the current selection.
      With DirectCast(CreateItem("8815fe8c-ee91-4aad-8607-b4a0c7f73d39", False), OverviewTranslation)
        .SetOwnerTreeGrid(TG)
        .Show()
      End With
    End Sub

    ''' <summary>
    ''' Returns False for no selection and True for one row. For several rows, it collects the
    ''' caption and description columns whose last two characters parse to a configured caption
    ''' number; Caption_Caption03 is kept when 3 is in CaptionNumbers. Every selected row must then
    ''' match the first row in whether Description_ID is nonzero and in each collected column's
    ''' value.
    ''' </summary>
    Private Function EditAllowed(TG As TreeGrid, IDs As Int64()) As Boolean
      Select Case IDs.GetUpperBound(0)
        Case -1
          EditAllowed = False
        Case 0
          EditAllowed = True
        Case Else
          With TG.InnerTable
            Dim ColumnNames As New Generic.HashSet(Of Integer)(Portal.Translation.CaptionNumbers)
            Dim CaptionColIndexes As New Generic.List(Of Integer)

            For I As Integer = 0 To .Columns.Count - 1
              Dim ColName As String = .Columns.Column(I).Name

              If ColName.StartsWith("Caption_Caption", StringComparison.InvariantCultureIgnoreCase) OrElse
                 ColName.StartsWith("Description_Description", StringComparison.InvariantCultureIgnoreCase) Then


                Dim NumberPart As String = ColName.Substring(ColName.Length - 2)
                Dim NumberValue As Integer = -1
                If Integer.TryParse(NumberPart, NumberValue) AndAlso ColumnNames.Contains(NumberValue) Then
                  CaptionColIndexes.Add(I)
                End If
              End If
            Next

            Dim OwnProperty As Boolean = False
            Dim FirstColumnValues As New Generic.List(Of String)

            For I As Integer = 0 To IDs.GetUpperBound(0)
              Dim RowIndex As Integer = .GetRowIndex(IDs(I), TG.IDColumn)
              Dim UsesProperty As Boolean = CLng(.GetValue(RowIndex, "Description_ID")) <> 0

              If I = 0 Then
                OwnProperty = UsesProperty
                For Each CaptionColIndex As Integer In CaptionColIndexes
                  FirstColumnValues.Add(.GetValue(RowIndex, CaptionColIndex))
                Next
              Else
                If OwnProperty <> UsesProperty Then Return False

                For J As Integer = 0 To CaptionColIndexes.Count - 1
                  ' String.Compare returns 0 for equal strings; any nonzero result converts to
                  ' True and rejects the selection, and the comparison is case-sensitive.
                  If String.Compare(FirstColumnValues(J), .GetValue(RowIndex, CaptionColIndexes(J))) Then
                    Return False
                  End If
                Next
              End If
            Next

            EditAllowed = True
          End With
      End Select
    End Function
  End Class

End Namespace
