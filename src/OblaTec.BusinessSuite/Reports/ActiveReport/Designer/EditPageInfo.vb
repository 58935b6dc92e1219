' Backs a designer label that shows "page X of Y" text. The label keeps its format in its Tag as a
' semicolon-separated string, which GetTagStructure reads and SetTagStructure writes. Two hidden
' text boxes in the same section compute the page number and the page count. They are linked to
' the label only by the numeric postfix of its name. Init finds or creates those boxes, and
' OnPropertyChanged keeps their bounds and group settings in step with the label. The shared
' members Remove, UpdateBounds, SetText and FindPageControls work on the same name-linked controls
' without an editor instance.
Imports GrapeCity.ActiveReports.SectionReportModel
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports

Namespace Reports.ActiveReport.Designer

  Friend Class EditPageInfo
    Inherits EditLabel

    ''' <summary>
    ''' The label being edited. The two fields below hold its hidden companions and stay Nothing
    ''' until Init finds or creates them.
    ''' </summary>
    Private m_Control As Label = Nothing
    Private m_PageNumber As TextBox = Nothing
    Private m_PageCount As TextBox = Nothing

    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()
      Properties.Add("PageNumberOnGroup", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("PageCountOnGroup", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("PageInfoPrefix", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("PageInfoPostfix", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("PageInfoBetween", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("PageShowNumber", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("PageShowCount", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
    End Sub

    ''' <summary>
    ''' Requires m_Control to be set. Boxes that already exist in the report are reused, so calling
    ''' it again from OnLayout adds no duplicates.
    ''' </summary>
    Private Sub Init()
      Dim Ctrl As Label = m_Control
      Dim PF As Integer = GetNamePostfix(Ctrl)

      Ctrl.Text = GetCaptionByKey("PageInfo")

      If m_PageNumber Is Nothing Then
        ' Companion names are a fixed prefix plus the label's postfix. For example, a label whose
        ' name ends in "_3" pairs with NamePageNumber & 3 and NamePageCount & 3.
        m_PageNumber = CType(ReportBase.FindControl(m_Designer.InnerDesigner.Report, Designer.NamePageNumber & PF), TextBox)
      End If
      If m_PageCount Is Nothing Then
        m_PageCount = CType(ReportBase.FindControl(m_Designer.InnerDesigner.Report, Designer.NamePageCount & PF), TextBox)
      End If

      ' Both new boxes take the label's bounds and go into the label's own section. This keeps all
      ' three controls stacked in one place.
      If m_PageNumber Is Nothing OrElse m_PageCount Is Nothing Then
        Dim L As Single = Ctrl.Left
        Dim T As Single = Ctrl.Top
        Dim W As Single = Ctrl.Width
        Dim H As Single = Ctrl.Height

        Dim Section As Section = ReportBase.FindSection(m_Designer.InnerDesigner.Report, Ctrl)

        If m_PageNumber Is Nothing Then
          m_PageNumber = New TextBox
          m_PageNumber.Name = Designer.NamePageNumber & PF
          m_PageNumber.Visible = False
          m_PageNumber.SummaryFunc = GrapeCity.ActiveReports.SectionReportModel.SummaryFunc.DSum
          ' The page-number box keeps a running PageCount sum (SummaryRunning.All), so it grows
          ' page by page. The page-count box below has no running mode set.
          m_PageNumber.SummaryType = SummaryType.PageCount
          m_PageNumber.SummaryRunning = SummaryRunning.All
          m_PageNumber.Left = L
          m_PageNumber.Top = T
          m_PageNumber.Width = W
          m_PageNumber.Height = H
          Section.Controls.Add(m_PageNumber)
        End If
        If m_PageCount Is Nothing Then
          m_PageCount = New TextBox
          m_PageCount.Name = Designer.NamePageCount & PF
          m_PageCount.Visible = False
          m_PageCount.SummaryFunc = GrapeCity.ActiveReports.SectionReportModel.SummaryFunc.DSum
          m_PageCount.SummaryType = SummaryType.PageCount
          m_PageCount.Left = L
          m_PageCount.Top = T
          m_PageCount.Width = W
          m_PageCount.Height = H
          Section.Controls.Add(m_PageCount)
        End If

        ' Brings the visible label back above the hidden boxes that were just added at the same
        ' position.
        Ctrl.BringToFront()
      End If
    End Sub

    ''' <summary>
    ''' Deletes only the companions that exist in the label's section, so it is harmless if either
    ''' is already gone. The label itself is not removed here.
    ''' </summary>
    Friend Overloads Shared Sub Remove(ByVal Designer As BW2ReportDesigner, ByVal Ctrl As Label)
      Dim PF As Integer = GetNamePostfix(Ctrl)
      Dim Section As GrapeCity.ActiveReports.SectionReportModel.Section = ReportBase.FindSection(Designer.Report, Ctrl)

      If ReportBase.ControlExists(Section, Global.OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer.NamePageNumber & PF) Then
        Dim TB As GrapeCity.ActiveReports.SectionReportModel.ARControl = Section.Controls(Global.OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer.NamePageNumber & PF)
        Section.Controls.Remove(TB)
      End If
      If ReportBase.ControlExists(Section, Global.OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer.NamePageCount & PF) Then
        Dim TB As GrapeCity.ActiveReports.SectionReportModel.ARControl = Section.Controls(Global.OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer.NamePageCount & PF)
        Section.Controls.Remove(TB)
      End If
    End Sub

    ''' <summary>
    ''' Applies one rectangle to both companions. Unlike Remove, it does not check that they exist.
    ''' </summary>
    Friend Overloads Shared Sub UpdateBounds(ByVal Designer As BW2ReportDesigner, ByVal Ctrl As Label, ByVal Bounds As System.Drawing.RectangleF)
      Dim PF As Integer = GetNamePostfix(Ctrl)
      Dim Section As GrapeCity.ActiveReports.SectionReportModel.Section = ReportBase.FindSection(Designer.Report, Ctrl)
      Dim TB As GrapeCity.ActiveReports.SectionReportModel.ARControl = Section.Controls(Global.OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer.NamePageNumber & PF)

      Section.Controls(TB.Name).SetBounds(Bounds)
      TB = Section.Controls(Global.OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer.NamePageCount & PF)
      Section.Controls(TB.Name).SetBounds(Bounds)
    End Sub

    Friend Overrides Sub SetControl(ByVal Control As Object)
      ' The base class is set up first, and m_Type is then overridden to mark this as a special
      ' control.
      MyBase.SetControl(Control)
      m_Type = Type.SpecialControl

      Try
        m_IgnorePropertyChange = True
        m_Control = Control

        Dim G As BW2Browser.Tools.ListItems = EditTextBox.GetGroupHeaders(m_Designer)
        Properties("PageNumberOnGroup").ListItems = G
        ' Each group property gets its own list instance: the second one is a Clone of the first.
        Properties("PageCountOnGroup").ListItems = G.Clone

        ' An empty Tag yields the default format, so a brand-new label opens with defaults instead
        ' of blanks.
        Dim TI As TagInfo = GetTagStructure(Me, m_Control.Tag)
        Properties("PageNumberOnGroup").Value = TI.PageNumberOnGroup
        Properties("PageCountOnGroup").Value = TI.PageCountOnGroup
        Properties("PageInfoPrefix").ManagedValue = TI.TextPrefix
        Properties("PageInfoPostfix").ManagedValue = TI.TextPostfix
        Properties("PageInfoBetween").ManagedValue = TI.TextBetween
        Properties("PageShowNumber").ManagedValue = TI.ShowPageNumber
        Properties("PageShowCount").ManagedValue = TI.ShowPageCount

        ' Init runs while the flag is still set, so creating the companions raises no property
        ' write-backs.
        Init()
      Finally
        m_IgnorePropertyChange = False
      End Try

    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
      If m_IgnorePropertyChange Then Exit Sub
      If m_Control Is Nothing Then Exit Sub

      Select Case sender.Name
        ' Each Tag-backed case reads the whole Tag, changes one field and writes the whole Tag
        ' back. The other fields are preserved.
        Case "PageNumberOnGroup"
          Dim TI As TagInfo = GetTagStructure(Me, m_Control.Tag)
          TI.PageNumberOnGroup = CStr(sender.Value)
          SetTagStructure(TI)
          m_PageNumber.SummaryGroup = TI.PageNumberOnGroup
          ' An empty group keeps the page number running over the whole report. A named group
          ' switches it to SummaryRunning.Group, so numbering restarts per group.
          If m_PageNumber.SummaryGroup = "" Then
            m_PageNumber.SummaryRunning = SummaryRunning.All
          Else
            m_PageNumber.SummaryRunning = SummaryRunning.Group
          End If

        Case "PageCountOnGroup"
          Dim TI As TagInfo = GetTagStructure(Me, m_Control.Tag)
          TI.PageCountOnGroup = CStr(sender.Value)
          SetTagStructure(TI)
          m_PageCount.SummaryGroup = TI.PageCountOnGroup

        ' Moving or resizing the label moves or resizes both hidden boxes by the same amount,
        ' keeping the three stacked.
        Case "Position.x"
          m_PageNumber.Left = m_Control.Left
          m_PageCount.Left = m_Control.Left
        Case "Position.y"
          m_PageNumber.Top = m_Control.Top
          m_PageCount.Top = m_Control.Top
        Case "Size.Width"
          m_PageNumber.Width = m_Control.Width
          m_PageCount.Width = m_Control.Width
        Case "Size.Height"
          m_PageNumber.Height = m_Control.Height
          m_PageCount.Height = m_Control.Height

        Case "PageShowNumber"
          Dim TI As TagInfo = GetTagStructure(Me, m_Control.Tag)
          TI.ShowPageNumber = CBool(sender.Value)
          SetTagStructure(TI)
        Case "PageShowCount"
          Dim TI As TagInfo = GetTagStructure(Me, m_Control.Tag)
          TI.ShowPageCount = CBool(sender.Value)
          SetTagStructure(TI)
        Case "PageInfoPrefix"
          Dim TI As TagInfo = GetTagStructure(Me, m_Control.Tag)
          TI.TextPrefix = CStr(sender.Value)
          SetTagStructure(TI)
        Case "PageInfoPostfix"
          Dim TI As TagInfo = GetTagStructure(Me, m_Control.Tag)
          TI.TextPostfix = CStr(sender.Value)
          SetTagStructure(TI)
        Case "PageInfoBetween"
          Dim TI As TagInfo = GetTagStructure(Me, m_Control.Tag)
          TI.TextBetween = CStr(sender.Value)
          SetTagStructure(TI)
      End Select

      MyBase.OnPropertyChanged(sender, OldValue)

    End Sub

    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()

      ' The name is locked because the companions are found through its postfix; renaming the
      ' label would break that link.
      Properties("Name").ReadOnly = True
      Init()
    End Sub

    ''' <summary>
    ''' Field order matters only in the Tag string: prefix, postfix, between, show number, show
    ''' count, number group, count group.
    ''' </summary>
    Private Structure TagInfo
      Friend ShowPageCount As Boolean
      Friend ShowPageNumber As Boolean
      Friend TextPrefix As String
      Friend TextPostfix As String
      Friend TextBetween As String
      Friend PageNumberOnGroup As String
      Friend PageCountOnGroup As String
    End Structure

    Private Shared Function GetTagStructure(ByVal BItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Tag As Object) As TagInfo
      Dim TI As New TagInfo

      ' A Tag that is not empty is parsed by position. Missing trailing fields keep their zero
      ' values, meaning False or Nothing.
      Select Case CStr(Tag)
        Case ""
          TI.ShowPageNumber = True
          TI.ShowPageCount = True
          TI.TextPrefix = "Page"
          TI.TextBetween = "PageXOfY"
        Case Else
          Dim Items() As String = Split(CStr(Tag), ";")
          ' SetTagStructure ends every field with ";", which leaves an eighth empty item after
          ' Split. Select Case ignores any index above 6.
          For Index As Integer = 0 To Items.GetUpperBound(0)
            Dim Item As String = Items(Index)
            Select Case Index
              Case 0
                TI.TextPrefix = Item
              Case 1
                TI.TextPostfix = Item
              Case 2
                TI.TextBetween = Item
              Case 3
                ' Flags are stored as CInt of a Boolean, so True is saved as "-1". Any nonzero
                ' value reads back as True.
                TI.ShowPageNumber = (CInt(Item) <> 0)
              Case 4
                TI.ShowPageCount = (CInt(Item) <> 0)
              Case 5
                TI.PageNumberOnGroup = Item
              Case 6
                TI.PageCountOnGroup = Item
            End Select
          Next
      End Select

      Return TI
    End Function

    Private Sub SetTagStructure(ByVal Info As TagInfo)
      Dim S As String = ""

      ' Semicolons are stripped from the three text fields so they cannot shift the positions of
      ' later fields. For example, default values give "Page;;PageXOfY;-1;-1;;;".
      S &= Replace(Info.TextPrefix, ";", "") & ";"
      S &= Replace(Info.TextPostfix, ";", "") & ";"
      S &= Replace(Info.TextBetween, ";", "") & ";"
      S &= CInt(Info.ShowPageNumber) & ";"
      S &= CInt(Info.ShowPageCount) & ";"
      S &= Info.PageNumberOnGroup & ";"
      S &= Info.PageCountOnGroup & ";"

      m_Control.Tag = S
    End Sub

    ''' <summary>
    ''' Matching is a case-insensitive substring search on the name, and only Label controls are
    ''' considered.
    ''' </summary>
    Friend Shared Function FindPageControls(ByVal Section As GrapeCity.ActiveReports.SectionReportModel.Section) As ArrayList
      Dim Ctrls As New ArrayList
      For Index As Integer = 0 To Section.Controls.Count - 1
        Dim Ctrl As GrapeCity.ActiveReports.SectionReportModel.ARControl = Section.Controls.Item(Index)
        If TypeOf Ctrl Is Label Then
          Dim Ctrl1 As Label = CType(Ctrl, Label)
          Select Case True
            Case InStr(Ctrl.Name, Designer.NamePageInfo, CompareMethod.Text) > 0
              Ctrls.Add(Ctrl1)
          End Select
        End If

      Next

      Return Ctrls
    End Function

    ''' <summary>
    ''' The companions must exist in the given section, because their current Text is read directly.
    ''' The three text fields are passed through GetCaptionByKey before use.
    ''' </summary>
    Friend Shared Sub SetText(ByVal BItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Section As GrapeCity.ActiveReports.SectionReportModel.Section, ByVal Control As GrapeCity.ActiveReports.SectionReportModel.Label)
      Dim T As String = ""
      Dim PF As Integer = GetNamePostfix(Control)
      Dim TBPage As String = CType(Section.Controls.Item(Designer.NamePageNumber & PF), TextBox).Text
      Dim TBCount As String = CType(Section.Controls.Item(Designer.NamePageCount & PF), TextBox).Text

      Dim TI As TagInfo = GetTagStructure(BItem, Control.Tag)
      ' Every part is joined with single spaces, and a hidden number or count leaves two spaces
      ' side by side. Replace then collapses each such pair into one space. For example, captions
      ' "Page", "of", an empty postfix, number "3" and count "5" give "Page 3 of 5 ".
      T &= BItem.GetCaptionByKey(TI.TextPrefix) & " "
      If TI.ShowPageNumber Then T &= TBPage
      T &= " " & BItem.GetCaptionByKey(TI.TextBetween) & " "
      If TI.ShowPageCount Then T &= TBCount
      T &= " " & BItem.GetCaptionByKey(TI.TextPostfix)
      Control.Text = Replace(T, "  ", " ")
    End Sub

    ''' <summary>
    ''' Takes everything after the first underscore and converts it to Integer. For example, "X_12"
    ''' has length 4 and the underscore at index 1, so Right(name, 4 - 1 - 1) gives "12", which
    ''' becomes 12. The name must contain an underscore followed by digits.
    ''' </summary>
    Friend Shared Function GetNamePostfix(ByVal Ctrl As Label) As Integer
      Return CInt(Microsoft.VisualBasic.Right(Ctrl.Name, Ctrl.Name.Length - Ctrl.Name.IndexOf("_") - 1))
    End Function
  End Class

End Namespace
