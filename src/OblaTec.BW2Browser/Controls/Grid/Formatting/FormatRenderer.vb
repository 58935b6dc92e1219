Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Collections
Imports OblaTec.BW2Browser.Forms

Namespace Controls.Grid.Formatting
	
	
	''' <summary>
	''' Collects the ContentFormat layers that apply to a cell, merges their fonts and draws the
	''' cell. Call Add for every layer and then Combine before drawing or measuring.
	''' </summary>
	Friend Class FormatRenderer
		Implements IDisposable
		
		
		'Private Variables
		'-----------------
		Private m_TG As TreeGrid 'The treegrid object
		Private m_Font As Font 'This font is used during rendering
		Private m_FontFill As FillFormat
		Friend m_FontHolder As ContentFormat 'This is the ContentFormat object which holds the font that is copied in m_Font. So it is m_Font.Font
		''' <summary>
		''' True only when Combine built m_Font itself; a single-layer renderer borrows the layer's
		''' font and must not dispose it.
		''' </summary>
		Private m_myFont As Boolean
		''' <summary>
		''' Index 0 has the highest priority: it wins the font choices in Combine and is painted
		''' last, and so on top, by DrawBG and DrawBorder.
		''' </summary>
		Private m_Elements As ArrayList = New ArrayList 'All ContentFormat objects are stored here
		Public m_AlternatingRowBrush As Brush = Nothing 'If this brush is set, it is used as a solid background fill for even row numbers
		'-----------------
				
		Public Sub New(ByVal TG As TreeGrid)
			m_TG = TG
		End Sub
		
		''' <summary>
		''' Dispose frees m_Font only when this renderer owns it. The layers are cleared, not
		''' disposed.
		''' </summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			If m_myFont Then
				m_Font.Dispose()
				m_Font = Nothing
			End If
			
			Me.m_Elements.Clear()
		End Sub
		
		
		Public ReadOnly Property Font() As Font
			Get
				Return m_Font
			End Get
		End Property
		
		''' <summary>
		''' Valid only after Combine has found a drawable font; otherwise m_FontFill is Nothing and
		''' reading this throws a NullReferenceException.
		''' </summary>
		Public ReadOnly Property FontBrush() As Brush
			Get
				Return m_FontFill.m_Brush
			End Get
		End Property
		
		Public Sub Add(ByVal CF As ContentFormat)
			m_Elements.Add(CF)
		End Sub
		
		
		''' <summary>
		''' indicates that all formats are collected --> the effective render objects has to be prepared
		''' </summary>
		''' <remarks></remarks>
		Public Sub Combine()
			' With no layers, m_Font and m_FontFill stay Nothing; DrawText then draws no text, and
			' GetHeight and GetWidth return 18.
			If m_Elements.Count < 1 Then Exit Sub
			
			Dim bFoundFont As Boolean = False
			
			'Special case counter of m_Elements = 1
			If m_Elements.Count = 1 Then
				'just take out the only format and put it into temp registers
				With CType(m_Elements.Item(0), ContentFormat)
					' A single layer is used as it is. Its font object is shared, not copied, and
					' its Is*Defined flags play no part. m_myFont stays False so Dispose leaves
					' that font alone.
					With .Font
						m_Font = .m_Font
						m_FontFill = .Fill
					End With
					m_FontHolder = CType(m_Elements.Item(0), ContentFormat)
					
					m_myFont = False
				End With
			Else
				
				Dim FontStyle As FontStyle = System.Drawing.FontStyle.Regular
				Dim bFontBoldFound As Boolean = False
				Dim bFontItalicFound As Boolean = False
				Dim bFontUnderlineFound As Boolean = False
				Dim bFontStrikeoutFound As Boolean = False
				
				
				' Layers are read in the order they were added. The first layer whose font draws
				' supplies the font and fill, and each style flag comes from the first layer that
				' defines it. Example: the cell defines nothing, the column defines Bold=True, and
				' the grid defines Bold=False and Italic=True; the result is Bold|Italic, and the
				' grid's Bold is ignored.
				For Iterator As Integer = 0 To m_Elements.Count - 1
					Dim CF As ContentFormat = CType(m_Elements.Item(Iterator), ContentFormat)
					With CF
						'font to draw
						If .Font.ToDraw AndAlso m_Font Is Nothing Then
							' m_Font Is Nothing means no drawable font has been chosen yet; if no
							' layer draws one, it stays Nothing.
							bFoundFont = True
							m_Font = .Font.m_Font
							m_FontHolder = CF
							m_FontFill = .Font.Fill
						End If
						'font bold
						If Not bFontBoldFound AndAlso .Font.IsBoldDefined Then
							'set the bold setting for the font
							If .Font.Bold Then
								FontStyle = FontStyle Or FontStyle.Bold
							End If
							'and remember finding a defined option for bold
							bFontBoldFound = True
						End If
						'font italic
						If Not bFontItalicFound AndAlso .Font.IsItalicDefined Then
							'set the italic setting for the font
							If .Font.Italic Then
								FontStyle = FontStyle Or FontStyle.Italic
							End If
							'and remember finding a defined option for italic
							bFontItalicFound = True
						End If
						'font underline
						If Not bFontUnderlineFound AndAlso .Font.IsUnderlineDefined Then
							'set the underline setting for the font
							If .Font.Underline Then
								FontStyle = FontStyle Or FontStyle.Underline
							End If
							'and remember finding a defined option for underline
							bFontUnderlineFound = True
						End If
						'font strikeout
						If Not bFontStrikeoutFound AndAlso .Font.IsStrikeoutDefined Then
							'set the strikeout setting for the font
							If .Font.Strikeout Then
								FontStyle = FontStyle Or FontStyle.Strikeout
							End If
							'and remember finding a defined option for strikeout
							bFontStrikeoutFound = True
						End If
					End With
				Next
				
				'if a font is to draw add the font style format options
				If bFoundFont Then
					'create a new font if necessary
					m_Font = New Font(m_Font, FontStyle)
					' The new font replaces the chosen layer's style entirely, so a Bold that
					' layer's font carries is lost unless some layer has IsBoldDefined set. This
					' renderer owns the new font, and Dispose frees it.
					m_myFont = True
				End If
			End If
		End Sub
		
		
		''' <summary>
		''' CellFormat supplies the font and fill, so a postfix can be drawn in another renderer's
		''' format while the skin comes from this one. Draw.Font is left set to CellFormat's font;
		''' callers restore it.
		''' </summary>
		Private Sub DrawText(ByVal Draw As Drawing, ByVal CellFormat As FormatRenderer, ByVal Clip As System.Drawing.Rectangle, ByVal Text As String, ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal TextMarginRight As Integer, Optional ByVal PostFixText As String = "", Optional isRowSelected As Boolean = False)
			
			If Text = "" Then Exit Sub
			
			If CellFormat.m_Font Is Nothing Then Exit Sub
			
			If CellFormat.m_FontFill Is Nothing Then Exit Sub
			If Not CellFormat.m_FontFill.ToDraw Then Exit Sub
			
			' Restored in Finally, so the brush returned by the skin is never left on Draw after
			' this call.
			Dim PreviousFontBrush As Brush = Draw.FontBrush
			
			Try
				
				' This must come before every GetTextWidth below, because those measure with
				' Draw.Font.
				Draw.Font = CellFormat.m_Font
				
				Dim FontBrush As Brush = CellFormat.m_FontFill.GetBrush(Clip)
				
				Draw.FontBrush = m_TG.Skin.ControlSkin.GridDrawTextFontBrush(isRowSelected, FontBrush)
				
				'Korrekturfaktor für den Text um Text-Versatz aufgrund der Schriftgröße zu kompensieren
				Dim TextOffset As Point = CellFormat.m_TG.m_TextOffset
				
				'Clip-Rectangle für Textausgabe erstellen
				Dim TextX As Integer = Clip.Left + XOffset
				Dim TextY As Integer = Clip.Top + YOffset + TextOffset.Y
				' Example: Clip width 100, XOffset 4 and TextMarginRight 2 give a TextWidth of 94.
				Dim TextWidth As Integer = Clip.Width - XOffset - TextMarginRight
				Dim CalcedTextWidth As Integer = TextWidth
				
				' The postfix width only shifts centered and right-aligned text to the left;
				' TextClip still reaches the right margin.
				If PostFixText <> "" Then
					' Measured in CellFormat's font, which was set above.
					CalcedTextWidth -= CInt(Draw.GetTextWidth(PostFixText))
				End If
				
				' The bottom edge stays at Clip.Bottom.
				Dim TextHeight As Integer = Clip.Height - YOffset - TextOffset.Y
				' TextClip's right edge is always Clip.Right - TextMarginRight; XOffset and
				' TextOffset.X only move its left edge.
				Dim TextClip As New Rectangle(TextX + TextOffset.X, TextY, TextWidth - TextOffset.X, TextHeight)
				
				Dim NewClip As Rectangle
				
				Select Case Alignment
					' Example: TextWidth 94 and a text width of 51 give CInt(21.5) = 22, since
					' CInt rounds half to even. Text wider than the space gets offset 0 and is cut
					' at the right, as left-aligned text is.
					Case TextAlignment.Center
						'Text ist zentriert
						Dim TextLeftOffset As Integer = Math.Max(CInt((CalcedTextWidth - CInt(Draw.GetTextWidth(Text))) / 2), 0)
						
						' Intersecting with TextClip trims the right edge back to the margin.
						NewClip = Rectangle.Intersect( _
							New Rectangle( _
							  TextX + TextLeftOffset, _
							  TextY, _
							  TextWidth - TextLeftOffset + TextOffset.X, _
							  TextHeight _
							), _
							TextClip)
						
					' Example: TextWidth 94, no postfix, TextOffset.X 0 and a 50-pixel text make
					' the text start at 44 and end at the right margin.
					Case TextAlignment.Right
						'Text ist rechtsbündig
						Dim TextLeftOffset As Integer = Math.Max(CalcedTextWidth - CInt(Draw.GetTextWidth(Text)) - TextOffset.X, 0)
						
						NewClip = Rectangle.Intersect( _
							New Rectangle( _
							  TextX + TextLeftOffset, _
							  TextY, _
							  TextWidth - TextLeftOffset + TextOffset.X, _
							  TextHeight _
							), TextClip)
						
					Case Else
						'Text ist linksbündig
						NewClip = TextClip
				End Select
				
				'Text zeichnen
				Draw.DrawString(NewClip, Text)
				
				'Temporäres Brush löschen
				If CellFormat.m_FontFill.Type <> FillFormat.FillType.Solid Then
					' Only non-Fix brushes are disposed here; a Fix fill's brush is left to its
					' FillFormat.
					FontBrush.Dispose()
					FontBrush = Nothing
				End If
				
			Finally
				Draw.FontBrush = PreviousFontBrush
			End Try
		End Sub
		
		
		''' <summary>
		''' Draws text within the cell
		''' </summary>
		''' <param name="Draw"></param>
		''' <param name="Clip">Text area (will be reduced by the text offset)</param>
		''' <param name="Text"></param>
		''' <param name="Alignment"></param>
		''' <param name="XOffset"></param>
		''' <param name="YOffset"></param>
		''' <param name="TextMarginRight">Text margin to the right</param>
		''' <remarks>While printing using the <see cref="TGPrintPageEventArgs.XOffset">TGPrintPageEventArgs.XOffset</see>
		''' method, this one will be called instead DrawText Table.
		''' XOffset and YOffset is used to position the text;
		''' TextWidth is the total width of the text, already cut if its too long.
		''' <para>Example how to realize a method like DrawText Table in the TGPrintPageEventArgs</para>
		''' <code>
		''' m_TG.Graphics.DrawString(Text, Column.Format.Font.Font, Column.Format.Font.Fill.GetBrush(rctClipDraw), rctClipDraw, sf)
		''' </code>
		''' end of example<para></para>
		''' Passes to TGCellDrawTextEventArgs.DrawText the Clip, Text, YOffset, XOffset, TextWidth and TextMarginRight parameter.</remarks>
		Public Sub DrawText(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing,
							ByVal Clip As System.Drawing.Rectangle, ByVal Text As String, ByVal Alignment As TextAlignment,
							ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal TextMarginRight As Integer,
							Optional PostFixText As String = "",
							Optional isRowSelected As Boolean = False)
			
			Me.DrawText(Draw, Me, Clip, Text, Alignment, XOffset, YOffset, TextMarginRight, PostFixText, isRowSelected)
		End Sub
		
		
		''' <summary>
		''' Without PicSize the picture is always placed as 16x16, whatever the bitmap's own size.
		''' </summary>
		Private Sub DrawPicture(ByVal Draw As Drawing, ByVal Clip As System.Drawing.Rectangle, ByVal Picture As Bitmap, _
								ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer,
								Optional PostFixText As String = "", Optional TextOffset As Integer = 0)
			
			DrawPicture(Draw, Clip, Picture, New Size(16, 16), Alignment, XOffset, YOffset, PostFixText, TextOffset)
		End Sub
		
		
		Private Sub DrawPicture(ByVal Draw As Drawing, ByVal Clip As Rectangle, ByVal Picture As Bitmap, ByVal PicSize As Size, _
								ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer,
								Optional PostFixText As String = "", Optional TextOffset As Integer = 0)
			
			' A missing picture draws nothing.
			If Picture Is Nothing Then Return
			
			'Clip-Rectangle für Bildausgabe erstellen
			Dim PicX As Integer = Clip.Left + XOffset
			' YOffset is applied first and vertical centering adds to it. For example, a cell
			' height of 24 and a picture height of 16 add 4.
			Dim PicY As Integer = Clip.Top + YOffset
			
			'center picture if cell is higher than picture
			If Clip.Height > PicSize.Height Then PicY += (Clip.Height - PicSize.Height) \ 2
			
			Dim PicWidth As Integer = Clip.Width - XOffset
			
			' When the cell also shows text, its width and TextOffset are taken off before
			' aligning, so the picture leaves room for the text. Example: width 100, XOffset 0,
			' text width 40 and TextOffset 7 give PicWidth 53; a 16-pixel picture goes to 37 when
			' right-aligned and to CInt(18.5) = 18 when centered.
			If PostFixText <> "" Then
				PicWidth -= CInt(Draw.GetTextWidth(PostFixText))
				PicWidth -= TextOffset
			End If
			
			Select Case Alignment
				Case TextAlignment.Center
					Dim PicXOffset As Integer = Math.Max(CInt((PicWidth - PicSize.Width) / 2), 0)
					PicX += PicXOffset
				Case TextAlignment.Right
					Dim PicXOffset As Integer = Math.Max(PicWidth - PicSize.Width, 0)
					PicX += PicXOffset
			End Select
			
			Draw.DrawPicture(New System.Drawing.Point(PicX, PicY), PicSize, CType(Picture, Image))
			
		End Sub
		
		''' <summary>
		''' Layers are painted from last to first, so layer 0 ends on top. A layer without its own
		''' background color fills the rectangle with m_AlternatingRowBrush when that is set,
		''' covering whatever later layers painted before it.
		''' </summary>
		Private Sub DrawBG(ByVal Draw As Drawing, ByVal Rect As Rectangle, ByVal PosHori As BorderFormat.BorderDrawPos) 'GDI Gr As Graphics
			For Iterator As Integer = m_Elements.Count - 1 To 0 Step -1
				With CType(m_Elements.Item(Iterator), ContentFormat)
					If .BackgroundFill.ToDraw Then 'Hintergrund ändert sich
						If Not .BackgroundFill.Color1.IsEmpty Then
							.DrawBackground(Draw, Rect)
							Continue For
						End If
					End If
					
					If m_AlternatingRowBrush IsNot Nothing Then
						'Alternating Backcolor anzeigen
						Draw.GetGraphics.FillRectangle(m_AlternatingRowBrush, Rect)
					End If
				End With
			Next
		End Sub
		
		''' <summary>
		''' Like DrawBG, but without alternating rows; each part gets a brush made from its own
		''' rectangle.
		''' </summary>
		Private Sub DrawBGOLAP(ByVal Draw As Drawing, ByVal Rect As Rectangle, ByVal LowerRect As Rectangle, ByVal ToDrawLowerPart As Boolean, _
							   ByVal PosHori As BorderFormat.BorderDrawPos) ' GDI Gr As Graphics
			Dim BgBrush As Brush
			
			For Iterator As Integer = m_Elements.Count - 1 To 0 Step -1
				With CType(m_Elements.Item(Iterator), ContentFormat)
					
					If .BackgroundFill.ToDraw Then 'Hintergrund ändert sich
						If Not .BackgroundFill.Color1.IsEmpty Then
							' Width and height shrink by 1 to leave the right column and bottom
							' row unfilled. Example: Rect (0,0,100,20) fills (0,0,99,19).
							Dim FillRect As Rectangle = New Rectangle(Rect.X, Rect.Y, Rect.Width - 1, Rect.Height - 1)
							BgBrush = .BackgroundFill.GetBrush(FillRect)
							Draw.GetGraphics.FillRectangle(BgBrush, FillRect)
							
							If .BackgroundFill.Type <> FillFormat.FillType.Solid Then
								BgBrush.Dispose()
								BgBrush = Nothing
							End If
							
							If ToDrawLowerPart Then
								' Starts one pixel higher to cover the bottom row the upper fill
								' left empty, so the two parts meet without a gap. Example:
								' LowerRect at Y 20 is filled from Y 19.
								Dim LowerFillRect As Rectangle = New Rectangle(LowerRect.X, LowerRect.Y - 1, LowerRect.Width - 1, LowerRect.Height)
								BgBrush = .BackgroundFill.GetBrush(LowerFillRect)
								Draw.GetGraphics.FillRectangle(BgBrush, LowerFillRect)
								If .BackgroundFill.Type <> FillFormat.FillType.Solid Then
									BgBrush.Dispose()
									BgBrush = Nothing
								End If
							End If
						End If
					End If
					
				End With
			Next
			
		End Sub
		
		
		''' <summary>
		''' The row brush is drawn first, then the column brush, each over the whole clip; either
		''' may be Nothing.
		''' </summary>
		Private Sub DrawSelection(ByVal Draw As Drawing, ByVal Clip As Rectangle, ByVal RowSelectionBrush As Brush, ByVal ColSelectionBrush As Brush)
			If RowSelectionBrush IsNot Nothing Then
				Draw.GetGraphics.FillRectangle(RowSelectionBrush, Clip)
			End If
			
			If ColSelectionBrush IsNot Nothing Then
				Draw.GetGraphics.FillRectangle(ColSelectionBrush, Clip)
			End If
		End Sub
		
		
		''' <summary>
		''' Borders are drawn from last to first, so layer 0's border ends on top. An empty Color1
		''' means that layer draws no border.
		''' </summary>
		Private Sub DrawBorder(ByVal Draw As Drawing, ByVal Rect As Rectangle, ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos) 'GDI Gr As Graphics
			For Iterator As Integer = m_Elements.Count - 1 To 0 Step -1
				With CType(m_Elements.Item(Iterator), ContentFormat)
					Dim CellBorder As BorderFormat = .Border
					If CellBorder.ToDraw Then
						If CellBorder.Fill.Color1.IsEmpty Then
							'colour is maching the backcolor, no drawing is done
						Else
							CellBorder.Draw(Draw, Rect, PosHori, PosVert)
						End If
					End If
				End With
			Next
		End Sub
		
		''' <summary>
		''' Uses the same layer order as DrawBorder; the lower part is passed to BorderFormat.Draw.
		''' </summary>
		Private Sub DrawBorderOLAP(ByVal Draw As Drawing, ByVal Rect As Rectangle, ByVal LowerRect As Rectangle, ByVal ToDrawLowerPart As Boolean, _
								   ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos) 'GDI Gr As Graphics
			
			For Iterator As Integer = m_Elements.Count - 1 To 0 Step -1
				With CType(m_Elements.Item(Iterator), ContentFormat)
					Dim CellBorder As BorderFormat = .Border
					If CellBorder.ToDraw Then
						If CellBorder.Fill.Color1.IsEmpty Then
							'Colour is maching the backcolor, no drawing is done
						Else
							CellBorder.Draw(Draw, Rect, LowerRect, ToDrawLowerPart, PosHori, PosVert)
						End If
					End If
				End With
			Next
		End Sub
		
		
		''' <summary>
		''' draws only background and selection
		''' </summary>
		''' <param name="Draw"></param>
		''' <param name="Rect"></param>
		''' <param name="RowSelectionBrush"></param>
		''' <param name="PosHori">horizontal relation of the cell to other cells</param>
		''' <remarks></remarks>
		Friend Sub DrawEmpty(ByVal Draw As Drawing, ByVal Rect As Rectangle, _
							 ByVal RowSelectionBrush As Brush, _
							 ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos)  ' GDI Gr As Graphics
			
			'Checking for empty format
			If m_Elements.Count < 1 Then Return
			
			'Needs to be done in this order
			'Background, Selektion (so text and celldrawtext are drawn in the selectioncolor) and Border
			'-----------------------------------------------------------------------------------------
			
			'creating a temporary clip-Region
			Dim myClip As Region = New Region
			Dim Rememberfont As Font = Draw.Font
			
			Try
				
				'set graphics clipping region
				myClip.MakeInfinite()
				' The clip is the cell rectangle alone; no caller clip is combined in.
				myClip.Intersect(Rect)
				' This replaces any clip already set on Draw, and the Finally calls ResetClip
				' rather than restoring the previous clip; only DrawOLAP restores it.
				Draw.SetClip(myClip)
				
				DrawBG(Draw, Rect, PosHori)
				' DrawEmpty never draws the column selection, only the row selection.
				DrawSelection(Draw, Rect, RowSelectionBrush, Nothing)
				DrawBorder(Draw, Rect, PosHori, PosVert)
			Finally
				
				'reset the graphics clipping region
				Draw.ResetClip()
				myClip.Dispose()
				Draw.Font = Rememberfont
			End Try
		End Sub
		
		''' <summary>
		''' Draws a picture-only cell: background, selection, border, then the picture at 16x16. No
		''' text is drawn, and Alignment positions only the picture.
		''' </summary>
		Public Sub Draw(ByVal Draw As Drawing, ByVal Rect As Rectangle, ByVal Pic As Bitmap, ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal RowSelectionBrush As Brush, ByVal ColSelectionBrush As Brush, ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos, Optional ByVal Clip As Region = Nothing) 'GDI Gr As Graphics
			
			'Checking for empty format
			If m_Elements.Count < 1 Then Exit Sub
			
			'Needs to be done in this order
			'Background, Selektion (so Text und CellDrawText in Selection-Farben), Border, Text, DrawCell
			'-----------------------------------------------------------------------------------------
			
			'creating a temporary clip-Region
			Dim myClip As Region = New Region
			Dim Rememberfont As Font = Draw.Font
			
			Try
				'set graphics clipping region
				myClip.MakeInfinite()
				
				' The caller's clip, when given, further limits the cell rectangle.
				If Clip IsNot Nothing Then
					myClip.Intersect(Clip)
				End If
				
				myClip.Intersect(Rect)
				Draw.SetClip(myClip)
				
				DrawBG(Draw, Rect, PosHori)
				
				DrawSelection(Draw, Rect, RowSelectionBrush, ColSelectionBrush)
				
				DrawBorder(Draw, Rect, PosHori, PosVert)
				
				DrawPicture(Draw, Rect, Pic, Alignment, XOffset, YOffset)
				
			Finally
				'reset the graphics clipping region
				Draw.ResetClip()
				myClip.Dispose()
				Draw.Font = Rememberfont
			End Try
		End Sub
		
		
		''' <summary>
		''' Same as the overload above, but the picture is drawn at PicSize.
		''' </summary>
		Public Sub Draw(ByVal Draw As Drawing, ByVal Rect As Rectangle, ByVal Pic As Bitmap, ByVal PicSize As System.Drawing.Size, _
						ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer,
						ByVal RowSelectionBrush As Brush, ByVal ColSelectionBrush As Brush,
						ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos,
						Optional ByVal Clip As Region = Nothing) 'GDI Gr As Graphics
			'Checking for empty format
			If m_Elements.Count < 1 Then Exit Sub
			
			'Needs to be done in this order
			'Background, Selektion (so Text und CellDrawText in Selection-Farben), Border, Text, DrawCell
			'-----------------------------------------------------------------------------------------
			
			'creating a temporary clip-Region
			Dim myClip As Region = New Region
			Dim Rememberfont As Font = Draw.Font
			
			Try
				'set graphics clipping region
				myClip.MakeInfinite()
				
				If Clip IsNot Nothing Then
					myClip.Intersect(Clip)
				End If
				
				myClip.Intersect(Rect)
				Draw.SetClip(myClip)
				
				DrawBG(Draw, Rect, PosHori)
				
				DrawSelection(Draw, Rect, RowSelectionBrush, ColSelectionBrush)
				
				DrawBorder(Draw, Rect, PosHori, PosVert)
				
				DrawPicture(Draw, Rect, Pic, PicSize, Alignment, XOffset, YOffset)
				
			Finally
				'reset the graphics clipping region
				Draw.ResetClip()
				myClip.Dispose()
				Draw.Font = Rememberfont
			End Try
		End Sub
		
		''' <summary>
		''' Draws the background (and row or column selection), text and border
		''' </summary>
		''' <param name="Draw">Graphics object to draw to</param>
		''' <param name="Rect">The cell's rectangle (or merged cell's rectangle)</param>
		''' <param name="Text">The text to draw</param>
		''' <param name="Alignment">The aligment of the text</param>
		''' <param name="XOffset">Indents the text at the left</param>
		''' <param name="YOffset">Indents the text at the top</param>
		''' <param name="RowSelectionBrush">Brush for the background while the row is selected</param>
		''' <param name="ColSelectionBrush">Brush for the background while the cell is selected</param>
		''' <param name="PosHori">The position of the cell depending to the cell on its left (or right)</param>
		''' <param name="PosVert">The position of the cell depending to the cell on its top</param>
		''' <param name="Clip">The clipping area</param>
		Public Sub Draw(ByVal Draw As Drawing,
						ByVal Rect As Rectangle, ByVal Text As String,
						ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer,
						ByVal RowSelectionBrush As Brush, ByVal ColSelectionBrush As Brush,
						ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos,
						Optional ByVal Clip As Region = Nothing,
						Optional ByVal TextMarginRight As Integer = -1)
			
			'Checking for empty format
			If m_Elements.Count < 1 Then Exit Sub
			
			'What TextMarginRight should be used?
			If TextMarginRight < 0 Then TextMarginRight = 2
			
			'Needs to be done in this order
			'Background, Selektion (so Text und CellDrawText in Selection-Farben), Border, Text, DrawCell
			'-----------------------------------------------------------------------------------------
			
			'creating a temporary clip-Region
			Dim myClip As Region = New Region
			' By this point TextMarginRight has been mapped: any negative value, including the
			' default -1, became 2. The other overloads default to 0.
			Dim Rememberfont As Font = Draw.Font
			
			Try
				'set graphics clipping region
				myClip.MakeInfinite()
				
				If Clip IsNot Nothing Then
					myClip.Intersect(Clip)
				End If
				
				myClip.Intersect(Rect)
				Draw.SetClip(myClip)
				
				DrawBG(Draw, Rect, PosHori)
				
				DrawSelection(Draw, Rect, RowSelectionBrush, ColSelectionBrush)
				
				' Text is drawn before the border, so the border stays visible over text that
				' reaches the edge. The row-selection state comes from whether a row brush was
				' passed.
				DrawText(Draw, Rect, Text, Alignment, XOffset, YOffset, TextMarginRight, isRowSelected:=(RowSelectionBrush IsNot Nothing))
				
				DrawBorder(Draw, Rect, PosHori, PosVert)
				
			Finally
				'reset the graphics clipping region
				Draw.ResetClip()
				myClip.Dispose()
				Draw.Font = Rememberfont
			End Try
		End Sub
		
		''' <summary>
		''' Draw background, picture, text and border
		''' </summary>
		''' <param name="Draw">Graphics to draw to </param>
		''' <param name="Rect">Cellular area</param>
		''' <param name="PrefixPic">Picturebitmap</param>
		''' <param name="Text">Text</param>
		''' <param name="Alignment"></param>
		''' <param name="XOffset"></param>
		''' <param name="YOffset"></param>
		''' <param name="RowSelectionBrush"></param>
		''' <param name="ColSelectionBrush"></param>
		''' <param name="PosHori"></param>
		''' <param name="PosVert"></param>
		''' <param name="Clip">Current clipping area</param>
		''' <param name="TextMarginRight">Right distance for the text to the cell's border</param>
		''' <remarks></remarks>
		Public Sub Draw(ByVal Draw As Drawing, ByVal Rect As Rectangle, ByVal PrefixPic As Bitmap, ByVal Text As String, ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal RowSelectionBrush As Brush, ByVal ColSelectionBrush As Brush, ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos, Optional ByVal Clip As Region = Nothing, Optional ByVal TextMarginRight As Integer = 0) 'GDI Gr As Graphics
			'Checking for empty format
			If m_Elements.Count < 1 Then Exit Sub
			
			'Needs to be done in this order
			'Background, Selektion (so Text und CellDrawText in Selection-Farben), Border, Text, DrawCell
			'-----------------------------------------------------------------------------------------
			
			'creating a temporary clip-Region
			Dim myClip As Region = New Region
			Dim Rememberfont As Font = Draw.Font
			
			Try
				'set graphics clipping region
				myClip.MakeInfinite()
				
				If Clip IsNot Nothing Then
					myClip.Intersect(Clip)
				End If
				
				myClip.Intersect(Rect)
				Draw.SetClip(myClip)
				
				DrawBG(Draw, Rect, PosHori)
				
				DrawSelection(Draw, Rect, RowSelectionBrush, ColSelectionBrush)
				
				DrawBorder(Draw, Rect, PosHori, PosVert)
				
				' Passing Text and TextOffset.X + 5 reserves room for the text when the picture is
				' centered or right-aligned.
				If m_Font IsNot Nothing Then Draw.Font = m_Font
				DrawPicture(Draw, Rect, PrefixPic, Alignment, XOffset, YOffset, Text, m_TG.m_TextOffset.X + 5)
				
				' PrefixPic must not be Nothing here. Text starts after the bitmap's own width
				' plus a 5-pixel gap; for example, XOffset 2 and a 16-pixel bitmap give 23.
				XOffset += PrefixPic.Width + 5
				
				DrawText(Draw, Rect, Text, Alignment, XOffset, YOffset, TextMarginRight, isRowSelected:=(RowSelectionBrush IsNot Nothing))
				
			Finally
				'reset the graphics clipping region
				Draw.ResetClip()
				myClip.Dispose()
				Draw.Font = Rememberfont
			End Try
		End Sub
		
		''' <summary>
		''' Draw background, picture, text + postfix and border
		''' </summary>
		''' <param name="Draw">Graphics to draw to </param>
		''' <param name="Rect">Cellular area</param>
		''' <param name="PrefixPic">Picturebitmap</param>
		''' <param name="Text">Main text</param>
		''' <param name="PostfixText">Text at the right edge of the cell, which is not cut</param>
		''' <param name="PostfixCellFormat">Formatting of the postfix text</param>
		''' <param name="Alignment"></param>
		''' <param name="XOffset"></param>
		''' <param name="YOffset"></param>
		''' <param name="RowSelectionBrush"></param>
		''' <param name="ColSelectionBrush"></param>
		''' <param name="PosHori"></param>
		''' <param name="PosVert"></param>
		''' <param name="Clip">Current clipping area</param>
		''' <param name="TextMarginRight">Right distance for the text to the cell's border</param>
		''' <remarks></remarks>
		Public Sub Draw(ByVal Draw As Drawing, ByVal Rect As System.Drawing.Rectangle, ByVal PrefixPic As Bitmap, ByVal Text As String, ByVal PostfixText As String, ByVal PostfixCellFormat As OblaTec.BW2Browser.Controls.Grid.Formatting.FormatRenderer, ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal RowSelectionBrush As System.Drawing.Brush, ByVal ColSelectionBrush As System.Drawing.Brush, ByVal PosHori As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos, ByVal PosVert As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos, Optional ByVal Clip As System.Drawing.Region = Nothing, Optional ByVal TextMarginRight As Integer = 0)
			'Checking for empty format
			If m_Elements.Count < 1 Then Exit Sub
			
			'Needs to be done in this order
			'Background, Selektion (so Text und CellDrawText in Selection-Farben), Border, Text, DrawCell
			'-----------------------------------------------------------------------------------------
			
			'creating a temporary clip-Region
			Dim myClip As Region = New Region
			Dim Rememberfont As Font = Draw.Font
			
			Try
				'set graphics clipping region
				myClip.MakeInfinite()
				
				If Clip IsNot Nothing Then
					myClip.Intersect(Clip)
				End If
				
				myClip.Intersect(Rect)
				Draw.SetClip(myClip)
				
				DrawBG(Draw, Rect, PosHori)
				
				DrawSelection(Draw, Rect, RowSelectionBrush, ColSelectionBrush)
				
				DrawBorder(Draw, Rect, PosHori, PosVert)
				
				' The reserved width covers the main text, a space and the postfix, plus both
				' renderers' text offsets, 5 pixels and the right margin.
				If m_Font IsNot Nothing Then Draw.Font = m_Font
				DrawPicture(Draw, Rect, PrefixPic, Alignment, XOffset, YOffset, Text & " " & PostfixText, m_TG.m_TextOffset.X + PostfixCellFormat.m_TG.m_TextOffset.X + 5 + TextMarginRight)
				
				XOffset += PrefixPic.Width + 5
				
				Dim isRowSelected As Boolean = (RowSelectionBrush IsNot Nothing)
				
				' Passing PostfixText makes right-aligned main text end where the postfix begins.
				DrawText(Draw, Rect, Text, Alignment, XOffset, YOffset, TextMarginRight, PostfixText, isRowSelected)
				
				' Measured after DrawText, so Draw.Font is still this renderer's font and the
				' width matches the drawn main text.
				XOffset += CInt(Draw.GetTextWidth(Text))
				
				' The postfix starts right after the main text and uses PostfixCellFormat's font
				' and fill.
				DrawText(Draw, PostfixCellFormat, Rect, PostfixText, Alignment, XOffset, YOffset, TextMarginRight, isRowSelected:=(isRowSelected))
				
			Finally
				'reset the graphics clipping region
				Draw.ResetClip()
				myClip.Dispose()
				Draw.Font = Rememberfont
			End Try
		End Sub
		
		''' <summary>
		''' Draw background, text + postfix (not cut) and border
		''' </summary>
		''' <param name="Draw">Graphics to draw to </param>
		''' <param name="Rect">Cellular area</param>
		''' <param name="Text">Main text</param>
		''' <param name="PostfixText">Text at the right edge of the cell, which is not cut</param>
		''' <param name="PostfixCellFormat">Formatting of the postfix text</param>
		''' <param name="Alignment"></param>
		''' <param name="XOffset">X-Offset of the</param>
		''' <param name="YOffset"></param>
		''' <param name="RowSelectionBrush"></param>
		''' <param name="ColSelectionBrush"></param>
		''' <param name="PosHori"></param>
		''' <param name="PosVert"></param>
		''' <param name="Clip">Current clipping area</param>
		''' <param name="TextMarginRight">Right distance for the text to the cell's border</param>
		''' <remarks></remarks>
		Public Sub Draw(ByVal Draw As Drawing, ByVal Rect As Rectangle, ByVal Text As String, ByVal PostfixText As String, ByVal PostfixCellFormat As FormatRenderer, ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal RowSelectionBrush As Brush, ByVal ColSelectionBrush As Brush, ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos, Optional ByVal Clip As Region = Nothing, Optional ByVal TextMarginRight As Integer = 0) 'GDI Gr As Graphics
			'Checking for empty format
			If m_Elements.Count < 1 Then Exit Sub
			
			'Needs to be done in this order
			'Background, Selektion (so Text und CellDrawText in Selection-Farben), Border, Text, DrawCell
			'-----------------------------------------------------------------------------------------
			
			'creating a temporary clip-Region
			Dim myClip As Region = New Region
			Dim Rememberfont As Font = Draw.Font
			
			Try
				'set graphics clipping region
				myClip.MakeInfinite()
				
				If Clip IsNot Nothing Then
					myClip.Intersect(Clip)
				End If
				
				myClip.Intersect(Rect)
				Draw.SetClip(myClip)
				
				DrawBG(Draw, Rect, PosHori)
				
				DrawSelection(Draw, Rect, RowSelectionBrush, ColSelectionBrush)
				
				' Here the main text always uses isRowSelected False; only the postfix follows the
				' row selection.
				DrawText(Draw, Rect, Text, Alignment, XOffset, YOffset, TextMarginRight, PostfixText, isRowSelected:=False)
				
				' As above, this is measured after DrawText so that it uses this renderer's font.
				XOffset += CInt(Draw.GetTextWidth(Text))
				
				DrawText(Draw, PostfixCellFormat, Rect, PostfixText, Alignment, XOffset, YOffset, TextMarginRight, isRowSelected:=(RowSelectionBrush IsNot Nothing))
				
				DrawBorder(Draw, Rect, PosHori, PosVert)
				
			Finally
				'reset the graphics clipping region
				Draw.ResetClip()
				myClip.Dispose()
				Draw.Font = Rememberfont
			End Try
		End Sub
		
		Public Sub DrawVertical(ByVal Draw As Drawing, ByVal Rect As Rectangle, ByVal Picture As Bitmap, ByVal PicSize As Size, ByVal Text As String, ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal RowSelectionBrush As Brush, ByVal ColSelectionBrush As Brush, ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos, Optional ByVal Clip As Region = Nothing, Optional ByVal TextMarginRight As Integer = 0) 'GDI Gr As Graphics
			'Checking for empty format
			If m_Elements.Count < 1 Then Exit Sub
			
			'Needs to be done in this order
			'Background, Selektion (so Text und CellDrawText in Selection-Farben), Border, Text, DrawCell
			'-----------------------------------------------------------------------------------------
			
			'creating a temporary clip-Region
			Dim myClip As Region = New Region
			Dim Rememberfont As Font = Draw.Font
			
			Try
				'set graphics clipping region
				myClip.MakeInfinite()
				
				If Clip IsNot Nothing Then
					myClip.Intersect(Clip)
				End If
				
				myClip.Intersect(Rect)
				Draw.SetClip(myClip)
				
				DrawBG(Draw, Rect, PosHori)
				
				DrawSelection(Draw, Rect, RowSelectionBrush, ColSelectionBrush)
				
				DrawBorder(Draw, Rect, PosHori, PosVert)
				
				' The picture goes above the text, with 1 pixel of padding before it and 1 after.
				' Example: YOffset 0 and PicSize height 16 place the picture at 1 and the text at
				' 18.
				YOffset += 1
				DrawPicture(Draw, New Rectangle(Rect.X, Rect.Y, Rect.Width, PicSize.Height), Picture, PicSize, Alignment, XOffset, YOffset)
				
				YOffset += PicSize.Height + 1
				DrawText(Draw, Rect, Text, Alignment, XOffset, YOffset, TextMarginRight, isRowSelected:=False)
				
			Finally
				'reset the graphics clipping region
				Draw.ResetClip()
				myClip.Dispose()
				Draw.Font = Rememberfont
			End Try
		End Sub
		
		''' <summary>
		''' Draws an OLAP header as an upper rectangle plus a lower part. The order is background,
		''' then text with no right margin, then border.
		''' </summary>
		Public Sub DrawOLAP(ByVal Rect As Rectangle, ByVal LowerRect As Rectangle, ByVal Draw As Drawing, ByVal Header As TGHeaders.TGHeader, ByVal Text As String, ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos) 'GDI Gr As Graphics, 
			'Checking for empty format
			If m_Elements.Count < 1 Then Exit Sub
			
			'Remember range which must be cleared
			Dim Rememberclip As Region = Draw.GetGraphics.Clip
			Dim Rememberfont As Font = Draw.Font
			Dim myClip As Region = New Region
			
			Try
				' The lower part is painted only for an expanded node with children.
				Dim ToDrawLower As Boolean = (Header.m_Node.ChildCount > 0) AndAlso (Header.m_Node.Expanded)
				
				'set graphics clipping region
				myClip.MakeInfinite()
				' Clipping covers both parts but stays inside the caller's existing clip, which is
				' restored in Finally rather than reset.
				myClip.Intersect(Rectangle.Union(Rect, LowerRect))
				myClip.Intersect(Rememberclip)
				Draw.SetClip(myClip)

				DrawBGOLAP(Draw, Rect, LowerRect, ToDrawLower, PosHori)
				
				DrawText(Draw, Rect, Text, Alignment, XOffset, YOffset, 0, isRowSelected:=False)
				
				DrawBorderOLAP(Draw, Rect, LowerRect, ToDrawLower, PosHori, PosVert)
				
			Finally
				'reset the graphics clipping region
				Draw.SetClip(Rememberclip)
				Rememberclip.Dispose()
				myClip.Dispose()
				Draw.Font = Rememberfont
			End Try
		End Sub
		
		Public Sub DrawOLAPCol(ByVal Draw As Drawing, ByVal Header As TGHeaders.TGHeader, ByVal Text As String, ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos, ByVal Bottom As Integer) 'GDI Gr As Graphics, 
			'upper Rectangle
			Dim Rect As Rectangle = Header.m_Rect
			If (Header.m_Node.ChildCount > 0) AndAlso (Header.m_Node.Expanded) Then
				' Expanded column headers widen over their children. Example: m_Rect (100,0,80,20)
				' with ChildrenSize 160 gives (100,0,240,20).
				Rect.Width += Header.m_Node.ChildrenSize
			End If
			
			'lower rectangle
			Dim LowerRect As Rectangle = Header.m_Rect
			' The lower strip has the header's width and runs from its bottom to Bottom; for
			' example, Bottom 300 gives (100,20,80,280). It is built even when the header is
			' collapsed but is painted only when expanded.
			LowerRect.Y = Header.m_Rect.Bottom
			LowerRect.Height = Bottom - LowerRect.Y
			
			Me.DrawOLAP(Rect, LowerRect, Draw, Header, Text, Alignment, XOffset, YOffset, PosHori, PosVert)
		End Sub
		
		Public Sub DrawOLAPRow(ByVal Draw As Drawing, ByVal Header As TGHeaders.TGHeader, ByVal Text As String, ByVal Alignment As TextAlignment, ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos) 'GDI Gr As Graphics, 
			'upper Rectangle
			Dim Rect As Rectangle = Header.m_Rect
			Dim LowerRect As Rectangle = Header.m_Rect
			If (Header.m_Node.ChildCount > 0) AndAlso (Header.m_Node.Expanded) Then
				' For expanded rows the lower part is an 18-pixel-wide strip from the header's top
				' down past its children. Example: m_Rect (0,40,120,20) with ChildrenSize 60 gives
				' (0,40,18,80).
				LowerRect.Width = 18
				LowerRect.Height += Header.m_Node.ChildrenSize
			End If
			
			Me.DrawOLAP(Rect, LowerRect, Draw, Header, Text, Alignment, XOffset, YOffset, PosHori, PosVert)
		End Sub
		
		Public Function GetHeight(ByVal g As Graphics) As Single 'GDI
			
			' 18 is the fallback height when no font is drawn or there are no layers.
			If (m_Font Is Nothing OrElse m_FontFill Is Nothing) OrElse (Not m_FontFill.ToDraw OrElse m_Elements.Count < 1) Then
				Return 18
			End If
			
			Dim MaxBorderUp As Integer = 0
			Dim MaxBorderDown As Integer = 0
			For Iterator As Integer = 0 To m_Elements.Count - 1
				Dim CF As ContentFormat = CType(m_Elements.Item(Iterator), ContentFormat)
				If CF.Border.ToDraw Then
					If CF.Border.Draw3D Then
						MaxBorderUp = Math.Max(MaxBorderUp, 1)
						MaxBorderDown = Math.Max(MaxBorderDown, 1)
					Else
						'Maximize the values for the upper and lower HBorder
						MaxBorderUp = Math.Max(MaxBorderUp, CF.Border.UpperBorderSize)
						MaxBorderDown = Math.Max(MaxBorderDown, CF.Border.LowerBorderSize)
					End If
				End If
			Next
			
			' The sample string spans ascenders and descenders, so the height does not depend on
			' the cell's text. The thickest upper and lower borders are added, and a 3D border
			' counts as 1 on each side. Example: a measured 15.2 with borders of 2 up and 1 down
			' gives 18.2.
			Return g.MeasureString("ABCqgfhj/&", m_Font).Height + (MaxBorderUp + MaxBorderDown)
		End Function
		
		Public Function GetWidth(ByVal g As Graphics, ByVal Text As String) As Single 'GDI
			'If there is no format given (by the user), take the standard formatting
			If (m_Font Is Nothing OrElse m_FontFill Is Nothing) OrElse (g Is Nothing) Then
				Return 18
			ElseIf (Not m_FontFill.ToDraw OrElse m_Elements.Count < 1) Then
				Return 18
			End If
			
			Dim MaxBorderLeft As Integer = 0
			Dim MaxBorderRight As Integer = 0
			For Iterator As Integer = 0 To m_Elements.Count - 1
				With CType(m_Elements.Item(Iterator), ContentFormat)
					If .Border.ToDraw Then
						If .Border.Draw3D Then
							MaxBorderRight = Math.Max(MaxBorderRight, 1)
							MaxBorderLeft = Math.Max(MaxBorderLeft, 1)
						Else
							'Maximize the values of the left and right side vertical border
							MaxBorderRight = Math.Max(MaxBorderRight, .Border.RightBorderSize)
							MaxBorderLeft = Math.Max(MaxBorderLeft, .Border.LeftBorderSize)
						End If
					End If
				End With
			Next
			
			' Example: a measured 40.5 with a left border of 1 and a right border of 2 gives 43.5.
			Return g.MeasureString(Text, m_Font).Width + (MaxBorderRight + MaxBorderLeft)
		End Function
		
	End Class
End Namespace
