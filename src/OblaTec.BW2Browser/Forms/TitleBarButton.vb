Namespace Forms
	''' <summary>
	''' Data holder for one title bar button. It is hidden by default, and HitTestCode is -1 until
	''' assigned.
	''' </summary>
	Public Class TitleBarButton
        ''' <summary>
        ''' Rectangle is a structure, so the Bounds getter returns a copy. Changing that copy's
        ''' fields leaves the stored rectangle as it was; assign Bounds again to apply a change.
        ''' </summary>
        Private m_Bounds As Rectangle
        Private m_State As TitleBarButtonState
        Private m_Key As TitleBarButtonKey
        Private m_Visible As Boolean = False
        Private m_HitTestCode As Integer = -1

		Public Property State() As TitleBarButtonState
			Get
				Return m_State
			End Get
			Set(ByVal value As TitleBarButtonState)
				m_State = value
			End Set
		End Property

        Public Property Bounds() As Rectangle
            Get
                Return m_Bounds
            End Get
            Set(ByVal value As Rectangle)
                m_Bounds = value
            End Set
        End Property

		Public Property Key() As TitleBarButtonKey
			Get
				Return m_Key
			End Get
			Set(ByVal value As TitleBarButtonKey)
				m_Key = value
			End Set
		End Property

        Public Property HitTestCode() As Integer
            Get
                Return m_HitTestCode
            End Get
            Set(ByVal value As Integer)
                ' VB names are not case-sensitive, so Value here is the setter's own value
                ' parameter.
                m_HitTestCode = Value
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return m_Visible
            End Get
            Set(ByVal value As Boolean)
                ' This only stores the flag. Nothing is redrawn or raised here, so callers must
                ' refresh the title bar themselves.
                m_Visible = value
            End Set
        End Property

	End Class

	''' <summary>
	''' Reads the shared BW2Form key flags on every access and keeps no copy.
	''' </summary>
	Public Class States
		''' <summary>
		''' The constructor is Friend, so only code in this assembly can create a States object.
		''' </summary>
		Friend Sub New()
		End Sub
		Public ReadOnly Property ControlPressed() As Boolean
			Get
				' ControlPressed is read from a shared member, so every States instance reports
				' the same value at the same moment.
				Return BW2Form.ControlPressed
			End Get
		End Property

		Public ReadOnly Property ShiftPressed() As Boolean
			Get
				Return BW2Form.ShiftPressed
			End Get
		End Property
	End Class

	
	''' <summary>
	''' Keeps the font settings, and owns one Metrics and one Colors object that the constructor
	''' creates for each Style.
	''' </summary>
	Public Class Style

		''' <summary>
		''' Defaults used until a setter changes them.
		''' </summary>
		Dim m_FontName As String = "Tahoma"
		Dim m_FontSize As Single = 8.25
        Dim m_App As Application
        Dim m_Metrics As Metrics
        Dim m_Colors As Colors
		''' <summary>
		''' Regular is the starting style for the active font, and it stays Regular until
		''' FontStyleActive is set.
		''' </summary>
		Dim m_FontStyleActive As System.Drawing.FontStyle = FontStyle.Regular

		''' <summary>
		''' App is stored without a check. The Portal property, and through it every setter, reads
		''' App later, so a Nothing App fails only at that point.
		''' </summary>
		Friend Sub New(App As Application)
			m_App = App
			m_Metrics = new Metrics
			' Colors is built after Metrics and is handed this Style, so it is tied to this
			' instance and is not shared with other Style objects.
			m_Colors = new Colors(Me)
		End Sub
		Public ReadOnly Property Portal() As Portal
			Get
				Return m_App.Portal
			End Get
		End Property

		Public ReadOnly Property Metrics() As Metrics
			Get
				Return m_Metrics
			End Get
		End Property

		Public ReadOnly Property Colors() As Colors
			Get
				Return m_Colors
			End Get
		End Property

		Public Property FontName() As String
			Get
				Return m_FontName
			End Get
			Set(value As String)
				' Each setter raises DesignStyleChanged even when the value is unchanged. The
				' setters reach Portal through the application, so it must be available whenever a
				' setter runs.
				m_FontName = value
				Me.Portal.RaiseDesignStyleChanged()
			End Set
		End Property

		Public Property FontSize() As Single
			Get
				Return m_FontSize
			End Get
			Set(value As Single)
				m_FontSize = value
				Me.Portal.RaiseDesignStyleChanged()
			End Set
		End Property

		Public Property FontStyleActive() As System.Drawing.FontStyle
			Get
				Return m_FontStyleActive
			End Get
			Set(value As System.Drawing.FontStyle)
				m_FontStyleActive = value
				Me.Portal.RaiseDesignStyleChanged()
			End Set
		End Property
	End Class

	''' <summary>
	''' Fixed layout sizes. There are no setters, so every instance returns these same values.
	''' </summary>
	Public Class Metrics
        ''' <summary>
        ''' NCHeight and BarHeight are both 22 pixels. Their values can only be changed by editing
        ''' these initializers.
        ''' </summary>
        Dim m_NCHeight As Integer = 22
        Dim m_BarHeight As Integer = 22
		Dim m_ScrollBarSize As Integer = 16
		Dim m_ButtonHeight As Integer = 16
		Dim m_ContainerCaptionHeight As Integer = 16
		Dim m_MoverSize As Integer = 6
		Dim m_MinControlSize As Integer = 10

		''' <summary>
		''' The constructor is Friend, so code outside this assembly gets Metrics only through
		''' Style.Metrics.
		''' </summary>
		Friend Sub New()
		End Sub
        Public ReadOnly Property NCHeight() As Integer
            Get
                Return m_NCHeight
            End Get
        End Property
		Public ReadOnly Property BarHeight() As Integer
			Get
				Return m_BarHeight
			End Get
		End Property

		Public ReadOnly Property ScrollBarSize() As Integer
			Get
				Return m_ScrollBarSize
			End Get
		End Property

		Public ReadOnly Property ButtonHeight() As Integer
			Get
				Return m_ButtonHeight
			End Get
		End Property

		Public ReadOnly Property ContainerCaptionHeight() As Integer
			Get
				Return m_ContainerCaptionHeight
			End Get
		End Property

		Public ReadOnly Property MoverSize() As Integer
			Get
				Return m_MoverSize
			End Get
		End Property

		''' <summary>
		''' The smallest control size is 10 pixels. It is larger than MoverSize (6), so a control at
		''' this minimum still has room beyond one mover.
		''' </summary>
		Public ReadOnly Property MinControlSize() As Integer
			Get
				Return m_MinControlSize
			End Get
		End Property
	End Class

End Namespace
