Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing

Namespace Controls.Grid.Formatting
''' <summary>
''' Holds one layer's font settings and rebuilds the Font on every effective change. Bold, Italic,
''' Underline and Strikeout count in a multi-layer FormatRenderer only when the matching Is*Defined
''' flag is True; setting a value never sets its flag.
''' </summary>
Friend Class FontFormat
	Implements IDisposable
		
		
		Private m_TG As TreeGrid
		Private m_Name As String = Nothing 'Global name for the font. Use the SetFont method to change the font
		Private m_Size As Single = 8 'Global size for the font. Use the SetFont method to change the font
		Private m_Bold As Boolean
		Private m_Italic As Boolean
		Private m_Underline As Boolean
		Private m_Strikeout As Boolean
		Private m_IsBoldDefined As Boolean = False 'has the the Bold setting a value-> defined. If not then the cell formatting has not set the option so we can use another level of fonts
		Private m_IsItalicDefined As Boolean = False 'has the the Italic setting a value-> defined. If not then the cell formatting has not set the option so we can use another level of fonts
		Private m_IsUnderlineDefined As Boolean = False 'has the the Underline setting a value-> defined. If not then the cell formatting has not set the option so we can use another level of fonts
		Private m_IsStrikeoutDefined As Boolean = False 'has the the Strikeout setting a value-> defined. If not then the cell formatting has not set the option so we can use another level of fonts
		Private m_Fill As FillFormat
		
		Friend m_Font As Font
		
		Public Sub New(ByVal TG As TreeGrid)
			m_TG = TG
			
			m_Name = m_TG.Skin.ControlSkin.Font.Name
			' Example: a 9-point skin font with a factor of 0.9 gives 8.1 points, replacing the
			' initial 8.
			m_Size = m_TG.Skin.ControlSkin.Font.SizeInPoints * TG.Skin.ControlSkin.GridFontSizeReductionFactor
			
			m_Fill = New FillFormat(m_TG)
			m_Fill.Color1 = Color.Black  'Standardfarbe Schwarz
			
			SetFont()
		End Sub
		
		Public Sub Dispose() Implements IDisposable.Dispose
			m_TG = Nothing
			m_Name = Nothing
			m_Size = 0.0F
			m_Font.Dispose()
			m_Font = Nothing
			m_Fill.Dispose()
			m_Fill = Nothing
		End Sub
		
		Private Sub SetFont()
			' The previous font is disposed. Anything still holding it, such as a single-layer
			' FormatRenderer, must take the new m_Font instead.
			If m_Font IsNot Nothing Then
				m_Font.Dispose()
				m_Font = Nothing
			End If
			
			Dim Style As FontStyle = System.Drawing.FontStyle.Regular
			
			If m_Bold Then Style = Style Or FontStyle.Bold
			If m_Italic Then Style = Style Or FontStyle.Italic
			If m_Underline Then Style = Style Or FontStyle.Underline
			If m_Strikeout Then Style = Style Or FontStyle.Strikeout
			
			m_Font = New Font(m_Name, m_Size, Style)
		End Sub
		
		Public ReadOnly Property ToDraw() As Boolean
			Get
				' The font counts as drawable only when its fill draws and a Font exists.
				Return (m_Fill.ToDraw AndAlso m_Font IsNot Nothing)
			End Get
		End Property
		
		Public ReadOnly Property Fill() As FillFormat
			Get
				Return m_Fill
			End Get
		End Property
		
		Public Property FontName() As String
			Get
				Return m_Name
			End Get
			Set(ByVal value As String)
				If m_Name <> value Then
					m_Name = value
					SetFont()
				End If
			End Set
		End Property
		
		Public Property Size() As Single
			Get
				Return m_Size
			End Get
			Set(ByVal Value As Single)
				If m_Size <> Value Then
					m_Size = Value
					SetFont()
				End If
			End Set
		End Property
		
		Public Property IsBoldDefined() As Boolean
			Get
				Return m_IsBoldDefined
			End Get
			Set(ByVal value As Boolean)
				m_IsBoldDefined = value
			End Set
		End Property
		
		Public Property IsItalicDefined() As Boolean
			Get
				Return m_IsItalicDefined
			End Get
			Set(ByVal value As Boolean)
				m_IsItalicDefined = value
			End Set
		End Property
		
		Public Property IsUnderlineDefined() As Boolean
			Get
				Return m_IsUnderlineDefined
			End Get
			Set(ByVal value As Boolean)
				m_IsUnderlineDefined = value
			End Set
		End Property
		
		Public Property IsStrikeoutDefined() As Boolean
			Get
				Return m_IsStrikeoutDefined
			End Get
			Set(ByVal value As Boolean)
				m_IsStrikeoutDefined = value
			End Set
		End Property
		
		Public Property Bold() As Boolean
			Get
				Return m_Bold
			End Get
			Set(ByVal Value As Boolean)
				If m_Bold <> Value Then
					m_Bold = Value
					SetFont()
				End If
			End Set
		End Property
		
		Public Property Italic() As Boolean
			Get
				Return m_Italic
			End Get
			Set(ByVal Value As Boolean)
				If m_Italic <> Value Then
					m_Italic = Value
					SetFont()
				End If
			End Set
		End Property
		
		Public Property Underline() As Boolean
			Get
				Return m_Underline
			End Get
			Set(ByVal Value As Boolean)
				If m_Underline <> Value Then
					m_Underline = Value
					SetFont()
				End If
			End Set
		End Property
		
		Public Property Strikeout() As Boolean
			Get
				Return m_Strikeout
			End Get
			Set(ByVal Value As Boolean)
				If m_Strikeout <> Value Then
					m_Strikeout = Value
					SetFont()
				End If
			End Set
		End Property
		
		''' <summary>
		''' Always rebuilds the font and leaves the Is*Defined flags unchanged.
		''' </summary>
		Public Sub SetStyle(ByVal Name As String, ByVal Size As Single, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underline As Boolean, ByVal Strikeout As Boolean)
			m_Name = Name
			m_Size = Size
			m_Bold = Bold
			m_Italic = Italic
			m_Underline = Underline
			m_Strikeout = Strikeout
			
			SetFont()
		End Sub
		
		Public Function GetHeight(ByVal g As Graphics) As Integer 'GDI
			' CInt rounds half to even; for example, 12.5 gives 12.
			Dim FontHeight As Integer = CInt(g.MeasureString("ABCqgfhj/&", m_Font).Height)
			Return FontHeight
		End Function

End Class
End Namespace
