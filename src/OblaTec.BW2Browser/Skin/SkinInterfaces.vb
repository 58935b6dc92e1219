' Defines the painting contract for the application's look: IControlSkin draws and measures
' controls, IFormSkin draws window chrome, and ISkin hands out both. A control skin produces a
' form skin through CreateFormSkin, and a form skin exposes a control skin through its ControlSkin
' property. Most control drawing members take the shared Drawing object plus a target rectangle
' and a ControlState. The explorer, host and dashboard border members and every IFormSkin drawing
' member paint straight onto a Graphics instead. Several measuring members take the same inputs as
' their drawing partners, so a caller can size an element with the values it will later paint it
' with.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Forms

Namespace Skin

    ''' <summary>
    ''' Values are distinct powers of two, so a returned style can be tested with And. There is no
    ''' Flags attribute, so ToString of a combined value prints a number: OnlyOneOther Or AllTheSame
    ''' gives 3. GetPageStyle returns this type.
    ''' </summary>
    Public Enum PageStyle
        OnlyOneOther = 1
        AllTheSame = 2
        AllSeparatedWhenCollapsed = 4
    End Enum
    ''' <summary>
    ''' Implementations inherit IDisposable, so the holder of a skin calls Dispose once no more
    ''' painting or measuring will go through it.
    ''' </summary>
    Public Interface IControlSkin : Inherits IDisposable
        ''' <summary>
        ''' The returned form skin is disposable in its own right and exposes a control skin again
        ''' through its ControlSkin property.
        ''' </summary>
        Function CreateFormSkin() As IFormSkin
        Sub DrawButton(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        ''' <summary>
        ''' rowCount may be omitted, and then it is 1, the single-row case.
        ''' </summary>
        Sub DrawGrip(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal isHorizontal As Boolean, ByVal toolBarSubStyle As String, Optional ByVal rowCount As Integer = 1)
        Sub DrawSeparator(ByVal draw As Drawing, ByVal startX As Integer, ByVal startY As Integer, ByVal endX As Integer, ByVal endY As Integer, ByVal subStyle As String)
        ''' <summary>
        ''' color defaults to Nothing, which for the Color structure is the empty color, so an
        ''' implementation can test color.IsEmpty to tell an omitted color from a given one.
        ''' windowState defaults to Normal. ToolBarHeight and ToolBarBorder take the same position
        ''' and border style, so the same pair can be passed when measuring.
        ''' </summary>
        Sub DrawToolBar(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal tbp As BW2Browser.Controls.ToolBarPosition, ByVal bs As BW2Browser.Controls.ToolBarBorderStyle, ByVal toolBarSubStyle As String, Optional ByVal windowState As FormWindowState = FormWindowState.Normal, Optional ByVal color As Color = Nothing)
        ''' <summary>
        ''' Unlike DrawToolBar and DrawBrowserToolBar, this takes no sub-style string and no color.
        ''' </summary>
        Sub DrawGridToolBar(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal tbp As BW2Browser.Controls.ToolBarPosition, ByVal bs As BW2Browser.Controls.ToolBarBorderStyle, Optional ByVal windowState As FormWindowState = FormWindowState.Normal)
        Sub DrawBrowserToolBar(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal tbp As BW2Browser.Controls.ToolBarPosition, ByVal bs As BW2Browser.Controls.ToolBarBorderStyle, ByVal toolBarSubStyle As String, Optional ByVal windowState As FormWindowState = FormWindowState.Normal)
        ''' <summary>
        ''' Item and drop-down backgrounds both take the item's subStyle and a defaultItemSubStyle.
        ''' GetMenuItemMeasurment and GetMenuItemAdditionalButtonWidth accept the same pair, so
        ''' measuring and drawing an item use matching inputs.
        ''' </summary>
        Sub DrawMenuItemBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState)
        Sub DrawMenuDropDownBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState)
        ''' <summary>
        ''' There are two DrawMenuItemBorder overloads. This one adds explicit start and end
        ''' coordinates besides the rectangle, while the other takes only the rectangle, and
        ''' overload resolution picks by argument count.
        ''' </summary>
        Sub DrawMenuItemBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal startX As Integer, ByVal startY As Integer, ByVal endX As Integer, ByVal endY As Integer, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState)
        Sub DrawMenuDropDownBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal startX As Integer, ByVal startY As Integer, ByVal endX As Integer, ByVal endY As Integer, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState)
        Sub DrawMenuItemBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState)
        Sub DrawMenuItemAdditionalButton(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal suBstyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState)
        Sub DrawMenuSeparator(ByVal draw As Drawing, ByVal startX As Integer, ByVal startY As Integer, ByVal width As Integer)
        Sub DrawMenuBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawMenuElement(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawMenuBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        ''' <summary>
        ''' Calls without a BorderStyle resolve to this overload, and those passing one resolve to
        ''' the next.
        ''' </summary>
        Sub DrawBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState, borderStyle As BorderStyle)
        Sub DrawProgress(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal percent As Double, ByVal text As String, ByVal state As ControlState, ByVal subStyle As String)
        ''' <summary>
        ''' type may be omitted, and then it is ControlType.Default. DrawInputControl has an
        ''' overload in which the type is required.
        ''' </summary>
        Sub DrawInput(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState, Optional ByVal type As ControlType = ControlType.Default)
        Sub DrawInputControl(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState, ByVal type As ControlType)
        ''' <summary>
        ''' This DrawInputControl overload takes a posLineY and a ControlCaption instead of a
        ''' ControlType. A call with five arguments resolves here, and one with four goes to the
        ''' ControlType overload.
        ''' </summary>
        Sub DrawInputControl(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal posLineY As Integer, ByVal state As ControlState, ByVal controlCaption As ControlCaption)
        ''' <summary>
        ''' Shares the baseRect, clipRect and offset triple with DrawFormBackground,
        ''' DrawPageBackground and IFormSkin.DrawBackground, so a caller can pass the same three
        ''' values to each. context and type add the input-specific part.
        ''' </summary>
        Sub DrawInputControlBackground(ByVal draw As Drawing, ByVal baseRect As Rectangle, ByVal clipRect As Rectangle, ByVal offset As Point, ByVal context As ControlContext, ByVal type As ControlType)
        Function PivotDrawText(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal text As String, ByVal alignment As TextAlignment) As Boolean
        ''' <summary>
        ''' textInfo may be omitted, and then Nothing is passed. The control state and the caption
        ''' state are separate inputs, both supplied by the caller.
        ''' </summary>
        Sub DrawCaption(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal text As String, ByVal controlState As ControlState, ByVal captionState As CaptionState, Optional ByVal textInfo As TextRenderInfo = Nothing)
        ''' <summary>
        ''' The three DrawText overloads differ in what steers the text: a ControlState with an
        ''' optional TextRenderInfo, a TextAlignment, or a TextAlignment with a TextCutter of None
        ''' or Points.
        ''' </summary>
        Sub DrawText(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal text As String, ByVal state As ControlState, Optional ByVal textInfo As TextRenderInfo = Nothing)
        Sub DrawText(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal text As String, ByVal alignment As TextAlignment)
        Sub DrawText(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal text As String, ByVal alignment As TextAlignment, ByVal Cutter As TextCutter)
        ''' <summary>
        ''' Takes its color and integer font size from the caller, and fontStyle defaults to
        ''' FontStyle.Regular.
        ''' </summary>
        Sub DrawTextColor(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal textColor As Color, ByVal Text As String, ByVal Alignment As TextAlignment, ByVal FontSize As Integer, Optional ByVal fontStyle As FontStyle = FontStyle.Regular)
        ''' <summary>
        ''' Every trailing parameter is optional here, so calls with four to seven arguments come to
        ''' this overload. A call passing a ControlMeasurement as its eighth argument goes to the
        ''' overload below.
        ''' </summary>
        Sub DrawTextAndImage(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState, ByVal text As String, Optional ByVal iconName As String = Nothing, Optional ByVal textInfo As TextRenderInfo = Nothing, Optional ByVal iconInfo As IconInfo = Nothing)
        Sub DrawTextAndImage(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState, ByVal text As String, ByVal iconName As String, ByVal textInfo As TextRenderInfo, ByVal iconInfo As IconInfo, ByVal cm As ControlMeasurement)
        Sub DrawHolidayTextColor(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal textColor As Color, ByVal text As String, ByVal heightCell As Integer, ByVal fontSize As Integer, ByVal clipArea As Rectangle)
        ''' <summary>
        ''' DrawTextPosition places text at a point rather than into a rectangle. Its three
        ''' overloads go from a size and font size, to a font name and color, to a PointF with a
        ''' ready Font.
        ''' </summary>
        Sub DrawTextPosition(ByVal draw As Drawing, ByVal point As Point, ByVal size As Size, ByVal text As String, ByVal fontsize As Integer, ByVal fontStyle As FontStyle)
        Sub DrawTextPosition(ByVal draw As Drawing, ByVal point As Point, ByVal size As Size, ByVal text As String, ByVal fontName As String, ByVal fontsize As Integer, ByVal fontStyle As FontStyle, ByVal fontColor As Color)
        Sub DrawTextPosition(ByVal draw As Drawing, ByVal point As PointF, ByVal text As String, ByVal font As Font)
        Sub DrawAxisText(ByVal draw As Drawing, ByVal point As PointF, ByVal text As String, ByVal angle As Single)
        ''' <summary>
        ''' Images are looked up by name, and HasImage and GetImage take the same kind of key, so a
        ''' caller can check a name before drawing it. The Point overload below draws at a position
        ''' without a state or IconInfo.
        ''' </summary>
        Sub DrawImage(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal imageName As String, ByVal state As ControlState, ByVal iconInfo As IconInfo)
        Sub DrawImage(ByVal draw As Drawing, ByVal imageName As String, ByVal p As Point)
        ''' <summary>
        ''' tabState carries TabState values, which are powers of two and may be combined with Or.
        ''' previousPageRowSize may be omitted, and then it is 0.
        ''' </summary>
        Sub DrawTab(ByVal draw As Drawing, ByVal tabRect As Rectangle, ByVal clientRect As Rectangle, ByVal text As String, ByVal index As Integer, ByVal activeIndex As Integer, ByVal endIndex As Integer, ByVal pagesInRowCount As Integer, ByVal rows As Integer, ByVal singleTab As Boolean, ByVal parent As Boolean, ByVal tabState As TabState, ByVal containerSize As Size, ByVal offset As Point, Optional ByVal previousPageRowSize As Integer = 0)
        Sub DrawContainerBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal parent As Boolean, ByVal lastChild As Boolean, ByVal hideExpander As Boolean, ByVal singleTab As Boolean)
        ''' <summary>
        ''' GetSplitterArea takes the same rectangle, state, button switches and direction, so a hit
        ''' test and the painted splitter can be given identical inputs. Its SplitterArea result
        ''' fits the sizerArea parameter here.
        ''' </summary>
        Sub DrawSplitter(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal splitterState As SplitterState, ByVal sizerArea As SplitterArea, ByVal drawMinimizeButton As Boolean, ByVal drawMaximizeButton As Boolean, ByVal splitterDirection As SplitterDirection)
        Sub DrawListBoxBackground(ByVal draw As Drawing, ByVal rect As Rectangle)
        Sub DrawListBoxElement(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawImageControlBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawImageControlItemBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawImageControlItemBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawScrollBarBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal sbState As ControlState)
        Sub DrawScrollBarBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal sbState As ControlState, ByVal isHorizontal As Boolean)
        ''' <summary>
        ''' sbButton is a plain Integer. GetScrollBarButtonRect takes the same kind of index
        ''' together with a slider position and size like those that DrawScrollBarSlider receives.
        ''' </summary>
        Sub DrawScrollBarButtons(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal buttonRect As Rectangle, ByVal buttonState As ControlState, ByVal isHorizontal As Boolean, ByVal sbButton As Integer)
        Sub DrawScrollBarSlider(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal sliderPos As Integer, ByVal sliderSize As Integer, ByVal sliderState As ControlState, ByVal isHorizontal As Boolean)
        ''' <summary>
        ''' The overload below adds a barHeight. Both follow the baseRect, clipRect and offset
        ''' pattern of the other background members.
        ''' </summary>
        Sub DrawFormBackground(ByVal draw As Drawing, ByVal baseRect As Rectangle, ByVal clipRect As Rectangle, ByVal offset As Point)
        Sub DrawFormBackground(ByVal draw As Drawing, ByVal baseRect As Rectangle, ByVal clipRect As Rectangle, ByVal offset As Point, ByVal barHeight As Integer)
        Sub DrawPageBackground(ByVal draw As Drawing, ByVal baseRect As Rectangle, ByVal clipRect As Rectangle, ByVal offset As Point)
        Sub DrawLabelBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawPictureBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawRuntimeEditorBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        ''' <summary>
        ''' levelHeader and headerSubType are required, and subStyle may be omitted.
        ''' </summary>
        Sub DrawHeaderBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState, ByVal levelHeader As Integer, ByVal headerSubType As HeaderSubType, Optional ByVal subStyle As String = "")
        Sub DrawDatePickerBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal datePickerType As DatePickerType)
        ''' <summary>
        ''' GetTagWidth takes the same text, icon names, state, sub-style and hasRemarks flag, so a
        ''' caller can size a tag before drawing it. isHoverButton appears only on this member.
        ''' GetTagCrossButtonImage and GetTagCrossHoverButtonImage supply the related pair of
        ''' images.
        ''' </summary>
        Sub DrawTag(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal text As String, ByVal iconName As String, ByVal secondIconName As String, ByVal state As ControlState, ByVal renderingSubStyle As String, Optional ByVal hasRemarks As Boolean = False, Optional ByVal isHoverButton As Boolean = False)
        Sub DrawTagBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal state As ControlState)
        ''' <summary>
        ''' Draws onto a Graphics instead of a Drawing. GetExplorerButtonSize takes the same index,
        ''' active index, count and state, but an icon name in place of the text and icon key.
        ''' </summary>
        Sub DrawExplorerButton(ByVal g As Graphics, ByVal rect As Rectangle, ByVal text As String, ByVal iconKey As String, ByVal indexButton As Integer, ByVal activeIndexButton As Integer, ByVal countButton As Integer, ByVal state As ControlState)
        Sub DrawExplorerBackground(ByVal g As Graphics, ByVal rect As Rectangle, ByVal state As ControlState)
        Sub DrawStartBarBackground(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal subStyle As String)
        
        Sub DrawStartBarBoard(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal substyle As String)
        Sub DrawStartBarItem(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal distBetweenEffect As Integer, ByVal imageKey As String, ByVal prefixName As String, ByVal effectName As String, ByVal subStyle As String, ByVal state As ControlState, ByVal isSeparator As Boolean)
        Sub DrawDashBoardTitleBar(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal text As String, ByVal iconKey As String, ByVal isButton As Boolean)
        ''' <summary>
        ''' Works alongside GetDashBoardButtonSize, GetDashBoardTitleBarHeight, GetDashBoardBorder
        ''' and CalculateDashBoardButtonPosition, which turns a rectangle into a button location.
        ''' </summary>
        Sub DrawDashBoardButton(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal buttonKey As DashBoardButtonKey, ByVal state As ControlState)
        Sub DrawHostBackGround(ByVal g As Graphics, ByVal rect As Rectangle, ByVal isEditmode As Boolean)
        Sub DrawDashBoardBorder(ByVal g As Graphics, ByVal rect As Rectangle)
        Sub DrawLineShadow(ByVal draw As Drawing, ByVal sPoint As Point, ByVal ePoint As Point, ByVal edge As Edge)
        ''' <summary>
        ''' There are three DrawLine overloads: one with an orientation flag, one with an explicit
        ''' Color and DashStyle, and a PointF one that also takes an integer width.
        ''' </summary>
        Sub DrawLine(ByVal draw As Drawing, ByVal sPoint As Point, ByVal ePoint As Point, ByVal horizontal As Boolean)
        Sub DrawLine(ByVal draw As Drawing, ByVal sPoint As Point, ByVal ePoint As Point, ByVal c As Color, ByVal style As DashStyle)
        Sub DrawLine(ByVal draw As Drawing, ByVal sPoint As PointF, ByVal ePoint As PointF, ByVal c As Color, ByVal style As DashStyle, ByVal width As Integer)
        Sub DrawRectangleBorder(ByVal Draw As Drawing, ByVal rect As Rectangle, ByVal color As Color)
        Sub DrawCell(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal baseColor As Color)
        Sub DrawCell(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal imageName As String)
        ''' <summary>
        ''' This is the one cell overload that takes a RectangleF, and it takes both a base and a
        ''' blur color plus a ColorStyle.
        ''' </summary>
        Sub DrawCell(ByVal draw As Drawing, ByVal rect As RectangleF, ByVal baseColor As Color, ByVal blurColor As Color, ByVal bgStyle As ColorStyle)
        Sub DrawLeftCell(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal baseColor As Color, ByVal borderColor As Color)
        Sub DrawTopCell(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal baseColor As Color, ByVal borderColor As Color)
        Sub DrawCenterCell(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal baseColor As Color, ByVal borderColor As Color, ByVal orient As Orientation)
        Sub DrawCellBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal baseColor As Color)
        Sub DrawCellWithBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal baseColor As Color, ByVal borderColor As Color)
        Sub DrawCellWithBorder(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal imageName As String, ByVal borderColor As Color)
        Sub DrawCellBlank(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal Color As Color, ByVal BorderColor As Color)
        Sub DrawProcessingCell(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal fillColor As Color, ByVal borderColor As Color)
        Sub DrawTriangle(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal backColor As Color, ByVal dir As DrawDirection)
        Sub DrawInfoText(ByVal draw As Drawing, ByVal rect As Rectangle, ByVal BW2Html As String)
        ''' <summary>
        ''' Font, ActiveFont and FocusFont are read-only, so callers cannot swap them through this
        ''' interface.
        ''' </summary>
        ReadOnly Property Font() As Font
        ReadOnly Property ActiveFont() As Font
        ReadOnly Property FocusFont() As Font
        ''' <summary>
        ''' This is a default, read-write indexed property, so in Visual Basic skin(state, c) reads
        ''' or assigns it directly on an instance without naming SpecialControlColor.
        ''' </summary>
        Default Property SpecialControlColor(ByVal state As ControlState, ByVal c As Color) As Color
        ReadOnly Property BaseColor() As Color
        ReadOnly Property TabDefaultBrushColor() As Color
        ReadOnly Property InputBackColor() As Color
        ReadOnly Property InputBaseColor() As Color
        ReadOnly Property InputNormalPenColor() As Color
        ReadOnly Property SplitterPressedColor() As Color
        ReadOnly Property ControlBaseHeight() As Integer
        ReadOnly Property MenuItemHeight() As Integer
        ReadOnly Property ContainerCaptionHeight() As Integer
        ''' <summary>
        ''' A parameterized read-only property, so SplitterSize(True) and SplitterSize(False) can
        ''' return different sizes for the button and non-button cases.
        ''' </summary>
        ReadOnly Property SplitterSize(ByVal isButton As Boolean) As Integer
        ReadOnly Property ScrollBarSize() As Integer
        ReadOnly Property GetExplorerHeight() As Integer
        ReadOnly Property GetToolBarDistBetweenRows() As Integer
        ReadOnly Property GetDashBoardTitleBarHeight() As Integer
        ReadOnly Property GetDashBoardButtonSize() As Size
        ReadOnly Property GetDashBoardBorder() As Padding
        ReadOnly Property GetPageStyle() As PageStyle
        ''' <summary>
        ''' A read-only property keyed by icon name. HasImage checks the same key, which lets a
        ''' caller avoid asking for a name the skin lacks.
        ''' </summary>
        ReadOnly Property GetImage(ByVal iconName As String) As Bitmap
        ReadOnly Property Zoom() As Single
        Function HasImage(ByVal iconName As String) As Boolean
        ''' <summary>
        ''' The MeasureString overloads mirror the text inputs of the drawing members: the default
        ''' font, a TextRenderInfo, or an explicit Font. Each measures against the Graphics passed
        ''' in.
        ''' </summary>
        Function MeasureString(ByVal g As Graphics, ByVal text As String) As SizeF
        Function MeasureString(ByVal g As Graphics, ByVal text As String, ByVal textInfo As TextRenderInfo) As SizeF
        Function MeasureString(ByVal g As Graphics, ByVal text As String, ByVal font As Font) As SizeF
        Function GetSplitterArea(ByVal rect As Rectangle, ByVal x As Integer, ByVal y As Integer, ByVal state As SplitterState, ByVal isMimimizeButton As Boolean, ByVal isMaxmimizeButton As Boolean, ByVal splitterDirection As SplitterDirection) As SplitterArea
        Function GetScrollBarButtonRect(ByVal b As Integer, ByVal sbSize As Size, ByVal moverPos As Integer, ByVal moverSize As Integer, ByVal isHorizontal As Boolean) As Rectangle
        Function GetMenuElementRectangle(ByVal rect As Rectangle) As Rectangle
        ''' <summary>
        ''' Takes the same ToolBarPosition and sub-style string that DrawToolBar and
        ''' DrawBrowserToolBar receive.
        ''' </summary>
        Function ToolBarHeight(ByVal tbp As BW2Browser.Controls.ToolBarPosition, ByVal toolBarSubStyle As String) As Integer
        Function ToolBarBorder(ByVal tbp As BW2Browser.Controls.ToolBarPosition, ByVal bs As BW2Browser.Controls.ToolBarBorderStyle) As ControlMeasurement
        Function GetTagWidth(ByVal g As Graphics, ByVal text As String, ByVal iconName As String, ByVal secondIconName As String, ByVal state As ControlState, ByVal renderingSubStyle As String, Optional ByVal hasRemarks As Boolean = False) As Integer
        Function GetExplorerButtonSize(ByVal g As Graphics, ByVal iconName As String, ByVal indexButton As Integer, ByVal activeIndexButton As Integer, ByVal countButton As Integer, ByVal state As ControlState) As Size
        Function GetExplorerMeasurment(ByVal index As Integer) As ControlMeasurement
        Function GetMenuItemAdditionalButtonWidth(ByVal subStyle As String, ByVal defaultItemSubStyle As String) As Integer
        Function GetMenuItemMeasurment(ByVal suBstyle As String, ByVal defaultItemSubStyle As String) As ControlMeasurement
        Function GetStartBarItemMeasure(ByVal startBarItemName As String) As Size
        ''' <summary>
        ''' Style objects come from the skin: the calendar style by CalendarIndication, and the
        ''' Gantt, pivot and chart styles without arguments.
        ''' </summary>
        Function GetCalendarStyle(ByVal indication As CalendarIndication) As CalendarStyle
        Function GetGanttStyle() As GanttStyle
        Function GetPivotStyle() As PivotStyle
        Function GetChartStyle() As ChartStyle
        ''' <summary>
        ''' Container and button measurements come back as ControlMeasurement, the same type that
        ''' the longer DrawTextAndImage overload accepts.
        ''' </summary>
        Function GetContainerMeasurement() As ControlMeasurement
        Function GetButtonMeasurment() As ControlMeasurement
        Function CalculateDashBoardButtonPosition(ByVal rect As Rectangle) As Point
        ReadOnly Property OLAPDefaultColsColorOuter() As Color
        ReadOnly Property OLAPDefaultColsColorInner() As Color
        ReadOnly Property OLAPDefaultRowsColorOuter() As Color
        ReadOnly Property OLAPDefaultRowsColorInner() As Color
        ReadOnly Property GridLineColor() As Color
        ReadOnly Property GridCellFontBrushColor() As Color
        ReadOnly Property GridHeaderFontBrushColor() As Color
        'Add Grid Disabled Toolbar back color based on form element style
        Function GetGridDisabledTBBackBrush(containerBackcolor As Color) As Color
        'add GridBackBrushColor
        ReadOnly Property GridBackBrushColor() As Color
        ''' <summary>
        ''' This function, the two after it and GetGridDisabledTBBackBrush compute their color from
        ''' the containerBackcolor passed in, whereas the grid color properties take no input.
        ''' </summary>
        Function GetGridContainerBackBrushColor(containerBackcolor As Color) As Color
        'add Grid Row Graphical Cell back ground color based on form element style
        Function GetGridRowGCBackBrushColor(containerBackcolor As Color) As Color
        'add Grid Header BackBrushColor based on form element style
        Function GetGridHeaderBackBrushColor(containerBackcolor As Color) As Color
        ''' <summary>
        ''' These are three focus colors: focused, focused with rules, and current without focus.
        ''' </summary>
        ReadOnly Property GridCurrentFocusBrushColor() As Color
        ReadOnly Property GridCurrentFocusBrushWithRulesColor() As Color
        ReadOnly Property GridCurrentNoFocusBrushColor() As Color
        ReadOnly Property GridCellFont() As Font
        ReadOnly Property GridMoveRectPenColor() As Color
        ReadOnly Property GridMoveTriangleBrushColor() As Color
        ReadOnly Property GridSortSignBrushColor() As Color
        ReadOnly Property GridHasRectangleInHeader() As Boolean
        'add GridHeaderFontFillColor
        ReadOnly Property GridHeaderFontFillColor() As Color
        'Add BarCheckedFillColor skin properties
        ReadOnly Property BarCheckedFillColor() As Color
        'enable over sizing font size for grid skin
        ReadOnly Property GridFontSizeReductionFactor() As Single
        'add CornerRadius skin properties 
        ReadOnly Property InputControlRoundedCornerRadius() As Integer
        'add GridAlternatingRowColor skin properties
        ReadOnly Property GridAlternatingRowColor() As Color
        ''' <summary>
        ''' Receives the caller's fontFillBrush and whether the row is selected, and returns the
        ''' Brush to draw cell text with.
        ''' </summary>
        Function GridDrawTextFontBrush(ByVal isRowSelected As Boolean, ByVal fontFillBrush As Brush) As Brush
        Function GetTagCrossButtonImage() As Image
        Function GetTagCrossHoverButtonImage() As Image
    End Interface

    ''' <summary>
    ''' Disposable like IControlSkin, and ControlSkin gives access to a control skin from the form
    ''' side.
    ''' </summary>
    Public Interface IFormSkin : Inherits IDisposable

        ReadOnly Property ControlSkin() As IControlSkin
        ''' <summary>
        ''' DrawTitleBar and DrawMainFormTitleBar share one signature, and TitleBarHeight separates
        ''' the same two cases through isMainForm.
        ''' </summary>
        Sub DrawTitleBar(ByVal g As Graphics, ByVal rect As Rectangle, ByVal text As String, ByVal iconKey As String, ByVal isActiveForm As Boolean, ByVal countVisibleButton As Integer, ByVal windowState As FormWindowState)
        Sub DrawMainFormTitleBar(ByVal g As Graphics, ByVal rect As Rectangle, ByVal text As String, ByVal iconKey As String, ByVal isActiveForm As Boolean, ByVal countVisibleButton As Integer, ByVal windowState As FormWindowState)
        Sub DrawBorder(ByVal g As Graphics, ByVal rect As Rectangle, ByVal isActiveForm As Boolean)
        Sub DrawButton(ByVal g As Graphics, ByVal rect As Rectangle, ByVal buttonKey As TitleBarButtonKey, ByVal buttonState As TitleBarButtonState, ByVal isActiveForm As Boolean, ByVal windowState As FormWindowState)
        Sub DrawBackground(ByVal g As Graphics, ByVal clientRect As Rectangle, ByVal clipRect As Rectangle, ByVal offset As Point)
        Sub DrawTextAndImage(ByVal g As Graphics, ByVal rect As Rectangle, ByVal text As String, ByVal iconName As String)
        Sub DrawInactiveFormEffect(ByVal g As Graphics, ByVal rect As Rectangle)
        ReadOnly Property Border() As Padding
        ''' <summary>
        ''' A default read-only property, so formSkin(True) gives the main form's height in the
        ''' Normal state, and formSkin(False, FormWindowState.Maximized) asks for another form when
        ''' maximized.
        ''' </summary>
        Default ReadOnly Property TitleBarHeight(ByVal isMainForm As Boolean, Optional ByVal windowState As FormWindowState = FormWindowState.Normal) As Integer

        ReadOnly Property IconArea() As Rectangle
        Function GetButtonSize(ByVal buttonKey As TitleBarButtonKey) As Size
        ''' <summary>
        ''' Receives both the button to place and the visible buttons as TitleBarButtonKey values,
        ''' plus the window state, so a button's position can depend on which others are shown.
        ''' GetButtonSize gives its size.
        ''' </summary>
        Function CalculateButtonPosition(ByVal rect As Rectangle, ByVal buttonKey As TitleBarButtonKey, ByVal visibleButtons As TitleBarButtonKey, ByVal windowState As FormWindowState) As Point
        ''' <summary>
        ''' Region implements IDisposable, and windowState defaults to Normal as it does for
        ''' TitleBarHeight.
        ''' </summary>
        Function GetWindowRegion(ByVal width As Integer, ByVal height As Integer, Optional ByVal windowState As FormWindowState = FormWindowState.Normal) As Region
        Function MeasureString(ByVal g As Graphics, ByVal text As String) As SizeF
        ''' <summary>
        ''' Unlike IControlSkin.BaseColor, this one is writable.
        ''' </summary>
        Property BaseColor() As Color
        ReadOnly Property DrawColor() As Color
        ReadOnly Property FocusBrushColor() As Color
        ReadOnly Property PressedFocusBrushColor() As Color
        ReadOnly Property PicNCBackColor() As Color
        ReadOnly Property RTFBoxBackColor() As Color
        ReadOnly Property RTFBoxForeColor() As Color
        ReadOnly Property BackColor() As Color
        ReadOnly Property FontBrushColor() As Color
        ReadOnly Property ForceStatusBarSize() As Integer
        ReadOnly Property IsUseFontFromSkin() As Boolean
        ReadOnly Property RibbonElementBackColor() As Color
        ReadOnly Property ToolBarItemsLocation() As ToolBarItemsLocation
    End Interface

    ''' <summary>
    ''' Bundles the two skin halves, and the form skin's own ControlSkin property offers a second
    ''' route to a control skin.
    ''' </summary>
    Public Interface ISkin
        ReadOnly Property ControlSkin() As IControlSkin
        ReadOnly Property FormSkin() As IFormSkin
    End Interface

    ''' <summary>
    ''' IconAlignment and TextAlignment use the same numbers 0, 1 and 2 for Left, Center and Right,
    ''' so CType between them keeps the meaning: IconAlignment.Right converts to
    ''' TextAlignment.Right.
    ''' </summary>
    Public Enum IconAlignment
        Left = 0
        Center = 1
        Right = 2
    End Enum

    Public Enum TextAlignment
        Left = 0
        Center = 1
        Right = 2
    End Enum

    Public Enum VerticalAlignment As Integer
        Top = 0
        Middle = 1
        Bottom = 2
    End Enum
    ''' <summary>
    ''' Values are powers of two and combine with Or: Expanded Or NoIcon is 2 + 64 = 66, and (state
    ''' And TabState.NoIcon) &lt;&gt; 0 tests one bit. Without a Flags attribute, ToString shows 66.
    ''' </summary>
    Public Enum TabState
        AltPressed = 1
        Expanded = 2
        HideExpander = 4
        TabMoving = 8
        DropAfter = 16
        DropBefore = 32
        NoIcon = 64
    End Enum
    ''' <summary>
    ''' GetSplitterArea returns these values and DrawSplitter takes one back. They are powers of
    ''' two, like TabState.
    ''' </summary>
    Public Enum SplitterArea
        SplitterHandle = 1
        Minimize = 2
        Maximize = 4
        OutSplitter = 8
    End Enum
    ''' <summary>
    ''' Center is 3, which equals Vertical Or Horizontal numerically, so an And test against
    ''' Vertical or against Horizontal also matches Center.
    ''' </summary>
    Public Enum SplitterDirection
        Vertical = 1
        Horizontal = 2
        Center = 3
    End Enum
    ''' <summary>
    ''' Marked Flags, so features combine: Minimize Or Maximize Or Move is 7, and ToString prints
    ''' Minimize, Maximize, Move. None, at 0, is the empty set.
    ''' </summary>
    <Flags()> _
    Public Enum SplitterFeature
        None = 0
        Minimize = 1
        Maximize = 2
        Move = 4
    End Enum
    ''' <summary>
    ''' Passed to the DrawText overload that takes it. None is 0, the default value of the enum.
    ''' </summary>
    Public Enum TextCutter
        None = 0
        Points = 1
    End Enum

    ''' <summary>
    ''' Returned by IFormSkin.ToolBarItemsLocation. Left is 0, so an uninitialized value reads as
    ''' Left.
    ''' </summary>
    Public Enum ToolBarItemsLocation As Integer
        Left = 0
        Center = 1
    End Enum

End Namespace
