' This panel is used to display tables. You can fill up table with cells that can contains text, icons or links. 
' Each cell can be displayed with different font and alignment. Cell alignment can be specified for entire column.
' By default, each column in table can have different size flexibly adjusted to contents. However, you may want to set 
' size of each column explicitly. Specify ColumnStyle.AutoSize property for each column in Table.Styles collection, 
' and table will display columns with either flexible or precise size.

' When setting fine size for table cells, mind the Padding and Margin properties can consume
' space as well.

' If you want to completely override table look, use the CellBorderStyle property. It accepts a 
' member of System.Windows.Forms.TableLayoutPanelCellBorderStyle.

Namespace Panels

	''' <summary>
	''' Builds the grid from a Params object in OnFillData. The Styles list sets the column count
	''' and widths. An optional header takes row 0 and pushes every data row down by one. Each cell
	''' becomes one child control placed by column and row.
	''' </summary>
	Public Class Table
		Inherits BaseTablePanel


		''' <summary>
		''' Records which constructor filled a Cell, and so which field holds the content and which
		''' control GetCellControl creates. ImageStream holds a System.Drawing.Image, while Picture
		''' holds an Icon.
		''' </summary>
		Public Enum ContentType
			Text
			Picture
			Link
			ImageStream
		End Enum

		''' <summary>
		''' Makes the debugger show the content kind and value that ToString builds.
		''' </summary>
		<DebuggerDisplay("{ToString()}")>
		Public Class Cell

#Region "Public properties"

			''' <summary>
			''' Only the fields that match ContentType are set; the others stay Nothing. m_Id is set
			''' only for links and becomes the LinkLabel link data.
			''' </summary>
			Protected m_Id As String
			Protected m_Text As String
			Protected m_Picture As System.Drawing.Icon
			Protected m_Image As System.Drawing.Image
#End Region

#Region "ReadOnly properties"
			''' <summary>
			''' Fixed at construction, and Equals compares it before any content.
			''' </summary>
			Public ReadOnly ContentType As ContentType
#End Region

#Region "Private properties"
			''' <summary>
			''' Link data for link cells; Nothing for every other kind.
			''' </summary>
			Friend ReadOnly Property Id() As String
				Get
					Return m_Id
				End Get
			End Property

			Friend ReadOnly Property Text() As String
				Get
					Return m_Text
				End Get
			End Property

			Friend ReadOnly Property Picture() As System.Drawing.Icon
				Get
					Return m_Picture
				End Get
			End Property

			Friend ReadOnly Property Image() As System.Drawing.Image
				Get
					Return m_Image
				End Get
			End Property
#End Region

#Region "Public constructor"
			''' <summary>
			''' GetCellControl reads Text.Length, so pass a string that is not Nothing. An empty
			''' string gives a zero-size label.
			''' </summary>
			Public Sub New(text As String)
				m_Text = text
				ContentType = Panels.Table.ContentType.Text
			End Sub

			''' <summary>
			''' linkText is what is shown, and linkData is attached to the link and reported when it
			''' is clicked.
			''' </summary>
			Public Sub New(linkText As String, linkData As String)
				m_Id = linkData
				m_Text = linkText
				ContentType = Panels.Table.ContentType.Link
			End Sub

			Public Sub New(icon As System.Drawing.Icon)
				m_Picture = icon
				ContentType = Panels.Table.ContentType.Picture
			End Sub

			Public Sub New(img As System.Drawing.Image)
				m_Image = img
				ContentType = Panels.Table.ContentType.ImageStream
			End Sub

#End Region

#Region "Public methods"
			''' <summary>
			''' Two cells are equal only when their ContentType matches and then the content field
			''' for that kind matches.
			''' </summary>
			Public Overrides Function Equals(obj As Object) As Boolean
				If obj Is Nothing OrElse Not TypeOf (obj) Is Panels.Table.Cell Then
					Return False
				Else
					Dim op As Panels.Table.Cell = CType(obj, Panels.Table.Cell)
					If Me.ContentType <> op.ContentType Then
						Return False
					Else
						Select Case Me.ContentType
							Case Panels.Table.ContentType.Link
								' Link cells must match on both the link data and the shown text.
								Return m_Id.Equals(op.m_Id) AndAlso m_Text.Equals(op.m_Text)
							Case Panels.Table.ContentType.Picture
								Return m_Picture.Equals(op.m_Picture)
							Case Panels.Table.ContentType.Text
								Return m_Text.Equals(op.m_Text)
						End Select
					End If
				End If
				Return False
			End Function

			''' <summary>
			''' Feeds DebuggerDisplay. For example, New Cell("Open", "42") shows as "Link - ID: 42,
			''' Text: Open".
			''' </summary>
			Public Overrides Function ToString() As String
				Select Case Me.ContentType
					Case Panels.Table.ContentType.Text
						Return String.Format("Text: {0}", m_Text)
					Case Panels.Table.ContentType.Picture
						Return String.Format("Icon ({0}x{1})", m_Picture.Width, m_Picture.Height)
					Case Panels.Table.ContentType.Link
						Return String.Format("Link - ID: {0}, Text: {1}", m_Id, m_Text)
					Case Panels.Table.ContentType.ImageStream
						Return String.Format("Image ({0}x{1})", m_Image.Width, m_Image.Height)
				End Select
				Return ""
			End Function
#End Region

		End Class '  Cell

		''' <summary>
		''' Adds a per-cell Alignment, defaulting to MiddleCenter. OnFillHeader uses it instead of
		''' the column alignment and renders the header in a bold font.
		''' </summary>
		Public Class HeaderCell
			Inherits Cell

			Public Alignment As System.Drawing.ContentAlignment = System.Drawing.ContentAlignment.MiddleCenter

#Region "Public constructor"
			''' <summary>
			''' Makes an empty text cell, which GetCellControl renders as a 0x0 label.
			''' </summary>
			Public Sub New()
				MyBase.New("")
			End Sub

			Public Sub New(text As String)
				MyBase.New(text)
			End Sub

			Public Sub New(linkText As String, linkData As String)
				MyBase.New(linkText, linkData)
			End Sub

			Public Sub New(icon As System.Drawing.Icon)
				MyBase.New(icon)
			End Sub

			Public Sub New(img As System.Drawing.Image)
				MyBase.New(img)
			End Sub
#End Region

			''' <summary>
			''' Same as Cell.Equals, except that Alignment is also compared before the content is
			''' checked.
			''' </summary>
			Public Overrides Function Equals(obj As Object) As Boolean
				If obj Is Nothing OrElse Not TypeOf (obj) Is Panels.Table.HeaderCell Then
					Return False
				Else
					Dim op As Panels.Table.HeaderCell = CType(obj, Panels.Table.HeaderCell)
					If Me.ContentType <> op.ContentType Then
						Return False
					ElseIf Me.Alignment <> op.Alignment Then
						Return False
					Else
						Select Case Me.ContentType
							Case Panels.Table.ContentType.Link
								Return m_Id.Equals(op.m_Id) AndAlso m_Text.Equals(op.m_Text)
							Case Panels.Table.ContentType.Picture
								Return m_Picture.Equals(op.m_Picture)
							Case Panels.Table.ContentType.Text
								Return m_Text.Equals(op.m_Text)
						End Select
					End If
				End If
				Return False
			End Function

		End Class

		''' <summary>
		''' Per-column settings. LoadStyles reads Width, and OnFillData reads Alignment, Font and
		''' AutoSize.
		''' </summary>
		Public Class ColumnStyle
			Implements ICloneable

			''' <summary>
			''' When False, the column keeps its Width as an absolute size, unless
			''' Params.AutoSizeColumns is True, which autosizes every column.
			''' </summary>
			Public AutoSize As Boolean = True
			''' <summary>
			''' Pixel width that LoadStyles applies as an Absolute column width.
			''' </summary>
			Public Width As Integer
			Public Alignment As System.Drawing.ContentAlignment = System.Drawing.ContentAlignment.TopLeft
			''' <summary>
			''' When Nothing, cells in this column keep the inherited font.
			''' </summary>
			Public Font As System.Drawing.Font
			Public Caption As String

			''' <summary>
			''' MemberwiseClone is shallow, so the clone shares the same Font object as the
			''' original.
			''' </summary>
			Public Function Clone() As Object Implements ICloneable.Clone
				Return MemberwiseClone()
			End Function

			Public Overrides Function Equals(obj As Object) As Boolean
				If obj Is Nothing OrElse Not TypeOf (obj) Is Panels.Table.ColumnStyle Then
					Return False
				Else
					Dim op As Panels.Table.ColumnStyle = CType(obj, Panels.Table.ColumnStyle)

					' True when both fonts are Nothing, or when this Font is set and equals the
					' other. If only this Font is Nothing, the result is False.
					Dim FontEqual As Boolean = (Me.Font Is Nothing AndAlso op.Font Is Nothing) OrElse (Me.Font IsNot Nothing AndAlso Me.Font.Equals(op.Font))

					Return Me.AutoSize = op.AutoSize AndAlso _
					  Me.Width = op.Width AndAlso _
					  Me.Alignment = op.Alignment AndAlso _
					  Me.Caption = op.Caption AndAlso _
					  FontEqual
				End If
			End Function

		End Class ' ColumnStyle

		''' <summary>
		''' The outer list holds rows and each inner list holds that row's cells by column. A short
		''' row is padded with empty labels, and cells past the Styles count are never placed.
		''' </summary>
		Public Class CellsCollection
			Inherits List(Of List(Of Cell))
		End Class

#Region "Params"
		''' <summary>
		''' Everything OnFillData needs. Data and Styles must be set; Header may be Nothing, meaning
		''' no header row.
		''' </summary>
		Public Class Params
			Inherits BaseParams

			Public CellBorderStyle As System.Windows.Forms.TableLayoutPanelCellBorderStyle
			Public CellPadding As System.Windows.Forms.Padding

			Public Styles As List(Of ColumnStyle)
			Public Data As CellsCollection
			Public Header As List(Of HeaderCell)
			Public AutoSizeColumns As Boolean = True

			''' <summary>
			''' Only Data is set here. Styles must be assigned before OnFillData, because LoadStyles
			''' reads styles.Count.
			''' </summary>
			Public Sub New(data As CellsCollection)
				Me.Data = data
			End Sub

			''' <summary>
			''' Compares in order: base Padding, border style, cell padding and the autosize flag,
			''' then Styles, Data and Header element by element. It returns False at the first
			''' difference.
			''' </summary>
			Public Overrides Function Equals(obj As Object) As Boolean
				If Not TypeOf (obj) Is Panels.Table.Params Then
					Return False
				Else
					Dim op As Panels.Table.Params = CType(obj, Panels.Table.Params)

					If Not MyBase.Equals(obj) OrElse _
						Not Me.CellBorderStyle.Equals(op.CellBorderStyle) OrElse _
						Not Me.CellPadding.Equals(op.CellPadding) OrElse _
						Not Me.AutoSizeColumns.Equals(op.AutoSizeColumns) Then

						Return False
					End If

					If Me.Styles.Count <> op.Styles.Count Then
						Return False
					Else
						For i As Integer = 0 To Me.Styles.Count - 1
							If Not Me.Styles(i).Equals(op.Styles(i)) Then
								Return False
							End If
						Next
					End If
					If Me.Data.Count <> op.Data.Count Then
						Return False
					Else
						For i As Integer = 0 To Me.Data.Count - 1
							Dim d1 As List(Of Cell) = Me.Data(i)
							Dim d2 As List(Of Cell) = op.Data(i)

							If d1.Count <> d2.Count Then
								Return False
							End If

							For j As Integer = 0 To d1.Count - 1
								Dim c1 As Cell = d1(j)
								Dim c2 As Cell = d2(j)

								If Not c1.Equals(c2) Then
									Return False
								End If
							Next
						Next
					End If
					' If exactly one header is Nothing, the params differ. If both are Nothing,
					' they are equal, because every earlier check has already passed.
					If (Me.Header Is Nothing Xor op.Header Is Nothing) Then
						Return False
					ElseIf (Me.Header Is Nothing AndAlso op.Header Is Nothing) Then
						Return True
					Else
						If Me.Header.Count <> op.Header.Count Then
							Return False
						End If
						For i As Integer = 0 To Me.Header.Count - 1
							If Not Me.Header(i).Equals(op.Header(i)) Then
								Return False
							End If
						Next
						Return True
					End If

				End If
			End Function

		End Class

#End Region

#Region "Private fields"

		''' <summary>
		''' Set by LoadStyles to the same list object as Params.Styles, and read for the column
		''' count by every fill step.
		''' </summary>
		Private m_Columns As List(Of ColumnStyle)
		''' <summary>
		''' Bold font owned by this panel and disposed in Dispose. m_HeaderFontSource records the
		''' panel Font it came from, so it is rebuilt when that Font changes.
		''' </summary>
		Private m_HeaderFont As System.Drawing.Font
		Private m_HeaderFontSource As System.Drawing.Font
#End Region

#Region "Public properties"
		''' <summary>
		''' Used as the Margin of every cell control. OnFillData overwrites it from the params; the
		''' default is 1 pixel on each side.
		''' </summary>
		Public CellPadding As New System.Windows.Forms.Padding(1)
		Public AutoSizeColumns As Boolean = True
#End Region

#Region "Constructor"
		Public Sub New(tooltip As Tooltip)
			MyBase.New(tooltip)
		End Sub

		''' <summary>
		''' The header font is disposed only on a managed dispose, after the base class has been
		''' disposed.
		''' </summary>
		Protected Overrides Sub Dispose(disposing As Boolean)
			MyBase.Dispose(disposing)
			If disposing AndAlso m_HeaderFont IsNot Nothing Then
				m_HeaderFont.Dispose()
				m_HeaderFont = Nothing
			End If
		End Sub
#End Region

#Region "Private methods"
		''' <summary>
		''' Sets ColumnCount to the number of styles and replaces all column styles with Absolute
		''' widths. For example, widths 40, 0 and 80 give three columns of 40, 0 and 80 pixels.
		''' OnFillData may later switch them to AutoSize.
		''' </summary>
		Private Sub LoadStyles(styles As List(Of ColumnStyle))
			Me.ColumnCount = styles.Count
			m_Columns = styles
			ColumnStyles.Clear()
			For i As Integer = 0 To m_Columns.Count - 1
				Dim s As New System.Windows.Forms.ColumnStyle()
				s.SizeType = System.Windows.Forms.SizeType.Absolute
				s.Width = m_Columns(i).Width
				Me.ColumnStyles.Add(s)
			Next
		End Sub

		''' <summary>
		''' Creates the control for one cell's content kind. The caller then sets Margin, Padding,
		''' Font and Dock, overriding anything set here.
		''' </summary>
		Private Function GetCellControl(cell As Panels.Table.Cell, alignment As System.Drawing.ContentAlignment) As System.Windows.Forms.Control
			Select Case cell.ContentType
				Case Panels.Table.ContentType.Link
					Dim linkLabel As System.Windows.Forms.LinkLabel = New System.Windows.Forms.LinkLabel()
					' Empty text leaves AutoSize off with a 0x0 size, so the cell adds only its
					' margin to the width tally.
					If cell.Text.Length > 0 Then
						linkLabel.Text = cell.Text
						' The whole text becomes one link whose LinkData is the cell's Id, and
						' clicks go to the tooltip's handler.
						linkLabel.Links.Add(0, linkLabel.Text.Length, cell.Id)
						linkLabel.TextAlign = alignment
						linkLabel.AutoSize = True
					Else
						linkLabel.Width = 0
						linkLabel.Height = 0
					End If
					' Shows '&' literally instead of turning it into an access-key underline.
					linkLabel.UseMnemonic = False
					AddHandler linkLabel.LinkClicked, AddressOf Me.Tooltip.OnLinkLabelClicked
					Return linkLabel


				Case Panels.Table.ContentType.Picture
					Dim iconPanel As New IconPanel(cell.Picture)
					iconPanel.Alignment = alignment
					Return iconPanel

				' The 5-pixel Margin and Padding set here are replaced by the caller with
				' CellPadding and 0.
				Case Panels.Table.ContentType.ImageStream
					Dim pictureBox As New System.Windows.Forms.PictureBox()
					pictureBox.Image = cell.Image
					pictureBox.Size = cell.Image.Size
					pictureBox.Margin = New System.Windows.Forms.Padding(5)
					pictureBox.Padding = New System.Windows.Forms.Padding(5)
					Return pictureBox

				Case Panels.Table.ContentType.Text
					Dim label As System.Windows.Forms.Label = New System.Windows.Forms.Label()
					If cell.Text.Length > 0 Then
						label.Text = cell.Text
						label.AutoSize = True
						label.TextAlign = alignment
					Else
						label.Width = 0
						label.Height = 0
					End If
					label.UseMnemonic = False
					Return label

				' Any unrecognised kind renders as a placeholder label rather than failing.
				Case Else
					Return New System.Windows.Forms.Label() With {.Text = "Unknown ContentType"}
			End Select
		End Function

		''' <summary>
		''' Fills row 0 with one control per column in bold. Columns beyond the header count get
		''' empty labels. Each widths(i) is raised to the widest control measured.
		''' </summary>
		Private Sub OnFillHeader(header As List(Of HeaderCell), ByRef widths As Integer())
			' Rebuilds the bold font when none exists yet or when the panel Font is no longer the
			' one it was built from.
			If m_HeaderFont Is Nothing OrElse Not Me.Font.Equals(m_HeaderFontSource) Then
				m_HeaderFont = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)
				m_HeaderFontSource = Me.Font
			End If
			Dim headerFont As System.Drawing.Font = m_HeaderFont
			For i = 0 To m_Columns.Count - 1
				Dim ctrl As System.Windows.Forms.Control = Nothing
				If i < header.Count Then
					ctrl = GetCellControl(header(i), header(i).Alignment)
				Else
					ctrl = New System.Windows.Forms.Label()
				End If
				ctrl.Margin = Me.CellPadding
				ctrl.Padding = New Padding(0)
				ctrl.Font = headerFont
				ctrl.Dock = System.Windows.Forms.DockStyle.Fill
				' Measures width plus horizontal padding plus margin. For example, a 60-pixel
				' label with CellPadding 1 counts as 60 + 0 + 2 = 62.
				Dim size As Integer = ctrl.Width + ctrl.Padding.Horizontal + ctrl.Margin.Horizontal
				If (size > widths(i)) Then
					widths(i) = size
				End If
				Me.Controls.Add(ctrl, i, 0)
			Next i
		End Sub

#End Region

#Region "Public methods"
		''' <summary>
		''' The order matters: the settings are copied first, then LoadStyles sets the column count,
		''' which sizes widths. The header and data are placed after that, and the column size types
		''' last. Passing anything other than Table.Params fails at the cast.
		''' </summary>
		Public Overrides Sub OnFillData(params As Object)
			Dim p As Panels.Table.Params = CType(params, Panels.Table.Params)

			Me.CellBorderStyle = p.CellBorderStyle
			Me.CellPadding = p.CellPadding
			Me.AutoSizeColumns = p.AutoSizeColumns

			LoadStyles(p.Styles)

			' Sets a 500x500 working size before any cell controls are added.
			Me.Size = New System.Drawing.Size(500, 500)

			' One entry per column, starting at zero and holding the widest measured cell.
			Dim widths As Integer() = New Integer(m_Columns.Count - 1) {}

			If p.Header IsNot Nothing Then
				OnFillHeader(p.Header, widths)
			End If

			' Data row i goes into grid row i, or i + 1 when there is a header. The inner loop
			' runs only to the column count, so extra cells are ignored.
			For i As Integer = 0 To p.Data.Count - 1
				Dim row As List(Of Cell) = p.Data(i)

				For j = 0 To m_Columns.Count - 1
					Dim style As ColumnStyle = m_Columns(j)
					Dim ctrl As System.Windows.Forms.Control = Nothing
					If j < row.Count Then
						ctrl = GetCellControl(row(j), style.Alignment)
					Else
						ctrl = New System.Windows.Forms.Label()
					End If
					ctrl.Margin = Me.CellPadding
					ctrl.Padding = New Padding(0)

					' A column font is applied only when one is set; otherwise the control keeps
					' the inherited font.
					If style.Font IsNot Nothing Then
						ctrl.Font = style.Font
					End If
					Dim rowIndex As Integer = i
					If p.Header IsNot Nothing Then
						rowIndex += 1
					End If
					Me.Controls.Add(ctrl, j, rowIndex)
					Dim size As Integer = ctrl.Width + ctrl.Padding.Horizontal + ctrl.Margin.Horizontal
					If (size > widths(j)) Then
						widths(j) = size
					End If

					ctrl.Dock = System.Windows.Forms.DockStyle.Fill

				Next
			Next

			' A column stays Absolute only when both the table-wide flag and its own AutoSize are
			' False. For example, with both False and Width 80, the column is fixed at 80 pixels.
			For i As Integer = 0 To m_Columns.Count - 1
				If Me.AutoSizeColumns OrElse m_Columns(i).AutoSize Then
					Me.ColumnStyles(i).SizeType = System.Windows.Forms.SizeType.AutoSize
				Else
					Me.ColumnStyles(i).SizeType = System.Windows.Forms.SizeType.Absolute
				End If
			Next

		End Sub
#End Region

	End Class

End Namespace
