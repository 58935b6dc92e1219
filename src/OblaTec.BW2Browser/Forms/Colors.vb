' Builds and serves a named palette of colors for a style. Setting a base color rebuilds a
' Hashtable of entries: a few are derived from that base, and most are fixed. Typed read-only
' properties read single entries back through GetColor. After each rebuild, every action in the
' shared list filled by RegisterColorAction receives the base color and the new table, so outside
' code can add or replace entries. Then the owning style's portal, when present, is told that the
' design style changed.
Imports OblaTec.Framework.Data

Namespace Forms

  Public Class Colors

    ''' <summary>
    ''' Name-to-Color table. Each rebuild creates a new Hashtable instead of clearing this one, so a
    ''' table handed to an action during an earlier rebuild keeps its old entries.
    ''' </summary>
    Private m_Colors As Hashtable

    ''' <summary>
    ''' Last base color applied. It starts as the default Color until the constructor sets it, and
    ''' SetBaseColor compares against it to skip rebuilds that would change nothing.
    ''' </summary>
    Private m_basecolor As Color

    ''' <summary>
    ''' Owning style. Each rebuild reads its Portal, so it is assigned in the constructor before the
    ''' first rebuild runs.
    ''' </summary>
    Private m_Style As Style

    ''' <summary>
    ''' Shared by every instance of the class, so one registration affects all palettes rebuilt
    ''' afterwards.
    ''' </summary>
    Private Shared m_ColorsActions As ICollection(Of Action(Of Color, Hashtable)) = New List(Of Action(Of Color, System.Collections.Hashtable))

    ''' <summary>
    ''' Only appends to the list. The action is not run against tables that already exist; it first
    ''' applies on an instance's next base-color change or when a new instance is constructed.
    ''' Registering the same delegate twice makes it run twice per rebuild.
    ''' </summary>
    Public Shared Sub RegisterColorAction(action As Action(Of Color, Hashtable))
      m_ColorsActions.Add(action)
    End Sub

    Friend Sub New(st As Style)
      ' Must come before SetBaseColor, which dereferences m_Style to reach Portal; a Nothing style
      ' would make that access throw.
      Me.m_Style = st
      ' The default base is opaque (130,160,186). It differs from the field's initial default
      ' Color, so the equality check passes and the first table is always built here.
      SetBaseColor(Color.FromArgb(255, 130, 160, 186))
    End Sub

    ''' <summary>
    ''' Rebuilds the whole table from c. Names are added in a fixed order, then registered actions
    ''' run, then the portal is notified. An exception thrown by an action is not caught, so it
    ''' leaves this method before the portal call.
    ''' </summary>
    Private Sub SetBaseColor(c As Color)
      ' System.Drawing.Color equality also compares name state, so a named color and an ARGB color
      ' with the same channels count as different and trigger a rebuild.
      If m_basecolor = c Then Return
      m_basecolor = c
      ' Hashtable.Add throws ArgumentException on a duplicate key. So each name may be added only
      ' once below, and actions must use the indexer to replace an entry that already exists.
      m_Colors = New Hashtable()

      'neutral background-----------------------------------------
      m_Colors.Add("Surface", c) 'backcolor
      ' Title, SelectedTitle and ContainerBorder come from ColorAndStyle.Darken with different
      ' factors, so changing the base color moves all of them.
      Dim dark As Color = ColorAndStyle.Darken(c, 1.05F)
      m_Colors.Add("Title", dark)

      dark = ColorAndStyle.Darken(c, 0.75F)
      m_Colors.Add("SelectedTitle", dark)

      dark = Color.WhiteSmoke
      m_Colors.Add("TitleCaption", dark)

      ' Raises red and green by 30, clamped at 255, and keeps blue and alpha. The default base
      ' (130,160,186) gives (160,190,186); a red channel of 240 would clamp to 255 rather than
      ' overflow the FromArgb range.
      dark = Color.FromArgb(c.A, Math.Min(255, c.R + 30), Math.Min(255, c.G + 30), c.B)

      m_Colors.Add("Container", dark)      'backcolor of Container

      dark = ColorAndStyle.Darken(c, 0.6F)
      m_Colors.Add("ContainerBorder", dark)
      m_Colors.Add("ExpandedContainerCaption", Color.Black)
      m_Colors.Add("CollapsedContainerCaption", Color.Black)

      ' From here to MenuBackGround the colors are constants and do not follow the base color.
      dark = Color.FromArgb(255, 255, 255, 128)
      m_Colors.Add("Focus", dark)

      dark = Color.FromArgb(255, 150, 150, 150)
      m_Colors.Add("Sizer", dark)

      dark = Color.Red
      m_Colors.Add("Mover", dark)

      m_Colors.Add("Onlay", Color.White)

      dark = Color.FromArgb(255, 220, 235, 255)

      m_Colors.Add("Inlay", dark)
      'background for icon and color of the items-----------------
      dark = ColorAndStyle.Darken(c, 1.05F)
      m_Colors.Add("MenuBackGround", dark)
      ' Darkens the MenuBackGround value just computed rather than c itself, so the icon
      ' background is two Darken steps away from the base.
      dark = ColorAndStyle.Darken(dark, 0.85F)
      m_Colors.Add("MenuPictureBackGround", dark) 'backcolor of popupmenus icon
      dark = Color.Black
      m_Colors.Add("MenuText", dark)

      dark = Color.WhiteSmoke
      m_Colors.Add("MenuFocus", dark)
      'background for helpBox
      dark = Color.FromArgb(255, 255, 255, 200)
      m_Colors.Add("HelpFormBackGround", dark)
      dark = Color.Black
      m_Colors.Add("HelpFormBorder", dark)

      ' Reads the Inlay entry added above, so both GroupLevel lines must stay after the Inlay Add.
      ' They blend the base with Inlay using weights 170 and 100.
      m_Colors.Add("GroupLevel2", ColorAndStyle.Blend(c, CType(m_Colors("Inlay"), Color), 170))
      m_Colors.Add("GroupLevel3", ColorAndStyle.Blend(c, CType(m_Colors("Inlay"), Color), 100))

      ' The Skin entries are fixed values, independent of c. SkinInitedBaseColor1 keeps
      ' (130,160,186) even after BaseColor is changed.
      m_Colors.Add("SkinInitedBaseColor1", Color.FromArgb(130, 160, 186))
      m_Colors.Add("SkinContainerCaptionColor", Color.Black)
      m_Colors.Add("SkinFontColor", Color.Black)
      m_Colors.Add("SkinDisabledFontBrushColor", Color.FromArgb(87, 107, 124))
      m_Colors.Add("SkinCommentFontBrushColor", Color.FromArgb(87, 107, 124))
      m_Colors.Add("SkinInputBackColor", Color.FromArgb(255, 255, 128))
      m_Colors.Add("SkinInputBaseColor", Color.FromArgb(220, 235, 255))
      m_Colors.Add("SkinCheckBoxBackBrushColor", Color.White)
      m_Colors.Add("SkinBarBrushBackColor", Color.White)
      m_Colors.Add("SkinBarFocusPenColor", Color.LightBlue)
      m_Colors.Add("SkinBarCheckedBrushColor", Color.LightBlue)
      m_Colors.Add("SkinMenuFocusPenColor", Color.WhiteSmoke)
      m_Colors.Add("SkinInitedBaseColor2", Color.FromArgb(130, 160, 186))
      m_Colors.Add("SkinInitedBackColor", Color.FromArgb(130, 160, 186))
      m_Colors.Add("SkinSplitterPressedColor", Color.FromArgb(150, 150, 150))

      m_Colors.Add("SkinImageControlBackgroundBrushColor", Color.White)
      m_Colors.Add("SkinImageControlItemBackgroundBrushColor", Color.White)
      m_Colors.Add("SkinImageControlItemHoverBackgroundBrushColor", Color.FromArgb(222, 222, 222))
      m_Colors.Add("SkinImageControlItemPressedBackgroundBrushColor", Color.FromArgb(200, 200, 200))
      m_Colors.Add("SkinImageControlItemSelectedBackgroundBrushColor", Color.FromArgb(200, 200, 200))
      m_Colors.Add("SkinImageControlPenColor", Color.Transparent)
      m_Colors.Add("SkinImageControlHoverPenColor", Color.DarkGray)
      m_Colors.Add("SkinImageControlCheckedPenColor", Color.Gray)

      m_Colors.Add("SkinListBoxBackgroundBrushColor", Color.White)
      m_Colors.Add("SkinListBoxSelectedBrushColor", Color.FromArgb(255, 255, 128))
      m_Colors.Add("SkinListBoxHoverPenColor", Color.FromArgb(255, 255, 128))

      m_Colors.Add("SkinBorderProtectedColor", Color.White)
      ' Derived from a fixed color through Drawing.GetShadowColor, so it also stays the same when
      ' the base changes.
      m_Colors.Add("SkinHeaderSeparatorPenColor", Drawing.GetShadowColor(Color.FromArgb(220, 235, 255)))

      m_Colors.Add("SkinTagInputPenColor", Color.FromArgb(187, 216, 251))
      m_Colors.Add("SkinTagInputBrushColor", Color.FromArgb(243, 247, 253))
      m_Colors.Add("SkinTagInputSelectedPenColor", Color.FromArgb(131, 170, 218))
      m_Colors.Add("SkinTagInputSelectedBrushColor", Color.FromArgb(221, 236, 254))
      m_Colors.Add("SkinTagInputHoverPenColor", Color.FromArgb(164, 195, 230))
      m_Colors.Add("SkinTagInputHoverBrushColor", Color.FromArgb(232, 242, 254))
      m_Colors.Add("SkinCalendarAllDaySelectedColor", Color.White)
      m_Colors.Add("SkinBrushDaysBGColor", Color.FromArgb(255, 220, 235, 255))
      m_Colors.Add("SkinBrushPopUpDaysBGColor", Color.White)
      m_Colors.Add("SkinTextInfoBackgroundColor", Color.FromArgb(255, 255, 225))
      m_Colors.Add("GridCellFontBrushColor", Color.Black)

      m_Colors.Add("GridHeaderFontBrushColor", Color.Black)
      m_Colors.Add("GridMoveRectPenColor", Color.Red)
      m_Colors.Add("GridMoveTriangleBrushColor", Color.Red)
      m_Colors.Add("GridSortSignBrushColor", Color.Black)
      m_Colors.Add("GridHeaderFontFillColor", Color.Black)

      m_Colors.Add("FormSkinDrawColor", Color.LightYellow)
      m_Colors.Add("FormSkinPicNCBackColor", Color.LightYellow)
      m_Colors.Add("FormSkinRTFBoxBackColor", Color.LightYellow)
      m_Colors.Add("FormSkinRTFBoxForeColor", Color.Black)
      m_Colors.Add("FormSkinBackColor", Color.LightYellow)
      m_Colors.Add("FormSkinFontBrushColor", Color.Black)

      ' Runs after every default is in the table, so actions can read any entry or override it
      ' through the indexer. They run in registration order, and a later action sees the edits of
      ' an earlier one.
      If Not m_ColorsActions.Count = 0 Then
        For Each action As Action(Of Color, Hashtable) In m_ColorsActions
          action(c, m_Colors)
        Next
      End If

      ' Portal may be Nothing, in which case no notification is raised. The empty Catch discards
      ' any exception from the notification; the new table is already in place by then.
      If Not Me.m_Style.Portal Is Nothing Then
        Try
          Me.m_Style.Portal.RaiseDesignStyleChanged()
        Catch
        End Try
      End If

    End Sub

    ''' <summary>
    ''' The getter returns the stored base. The setter rebuilds the table and notifies listeners
    ''' unless the value equals the current base.
    ''' </summary>
    Public Property BaseColor() As Color
      Get
        Return m_basecolor
      End Get
      Set(value As Color)
        SetBaseColor(value)
      End Set
    End Property

    ''' <summary>
    ''' Looks a name up in the current table. A Nothing name makes Hashtable.ContainsKey throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Function [GetColor](Name As String) As Color
      ' Nothing for a Color structure is the default Color (Color.Empty), so callers get Empty for
      ' unknown names, including entries that an action removed.
      If Not Me.m_Colors.ContainsKey(Name) Then Return Nothing
      ' Names ending in "Brush" also yield Empty even when present. None of the names added in
      ' SetBaseColor end that way, so this only affects names added by actions.
      If Name.EndsWith("Brush") Then Return Nothing
      Return CType(m_Colors(Name), Color)
    End Function

    ''' <summary>
    ''' Like the properties below, this is a fixed-key read through GetColor; it returns Empty only
    ''' if an action removed the entry.
    ''' </summary>
    Public ReadOnly Property SkinInitedBaseColor1() As Color

      Get
        Return GetColor("SkinInitedBaseColor1")
      End Get
    End Property

    Public ReadOnly Property SkinInitedBaseColor2() As Color

      Get
        Return GetColor("SkinInitedBaseColor2")
      End Get
    End Property

    Public ReadOnly Property SkinInitedBackColor() As Color

      Get
        Return GetColor("SkinInitedBackColor")
      End Get
    End Property


    Public ReadOnly Property SkinContainerCaptionColor() As Color

      Get
        Return GetColor("SkinContainerCaptionColor")
      End Get
    End Property

    Public ReadOnly Property SkinFontColor() As Color

      Get
        Return GetColor("SkinFontColor")
      End Get
    End Property


    ''' <summary>
    ''' The name contains "Brush" but ends in "Color", so GetColor's suffix check does not filter
    ''' it.
    ''' </summary>
    Public ReadOnly Property SkinDisabledFontBrushColor() As Color

      Get
        Return GetColor("SkinDisabledFontBrushColor")
      End Get
    End Property


    Public ReadOnly Property SkinCommentFontBrushColor() As Color
      Get
        Return GetColor("SkinCommentFontBrushColor")
      End Get
    End Property


    Public ReadOnly Property SkinInputBackColor() As Color

      Get
        Return GetColor("SkinInputBackColor")
      End Get
    End Property


    Public ReadOnly Property SkinInputBaseColor() As Color

      Get
        Return GetColor("SkinInputBaseColor")
      End Get
    End Property


    Public ReadOnly Property SkinCheckBoxBackBrushColor() As Color

      Get
        Return GetColor("SkinCheckBoxBackBrushColor")
      End Get
    End Property


    Public ReadOnly Property SkinBarBrushBackColor() As Color

      Get
        Return GetColor("SkinBarBrushBackColor")
      End Get
    End Property

    Public ReadOnly Property SkinBarFocusPenColor() As Color

      Get
        Return GetColor("SkinBarFocusPenColor")
      End Get
    End Property

    Public ReadOnly Property SkinBarCheckedBrushColor() As Color

      Get
        Return GetColor("SkinBarCheckedBrushColor")
      End Get
    End Property

    Public ReadOnly Property SkinMenuFocusPenColor() As Color

      Get
        Return GetColor("SkinMenuFocusPenColor")
      End Get
    End Property

    Public ReadOnly Property SkinSplitterPressedColor() As Color

      Get
        Return GetColor("SkinSplitterPressedColor")
      End Get
    End Property

    Public ReadOnly Property SkinImageControlBackgroundBrushColor() As Color

      Get
        Return GetColor("SkinImageControlBackgroundBrushColor")
      End Get
    End Property

    Public ReadOnly Property SkinImageControlItemBackgroundBrushColor() As Color

      Get
        Return GetColor("SkinImageControlItemBackgroundBrushColor")
      End Get
    End Property


    Public ReadOnly Property SkinImageControlItemHoverBackgroundBrushColor() As Color

      Get
        Return GetColor("SkinImageControlItemHoverBackgroundBrushColor")
      End Get
    End Property


    Public ReadOnly Property SkinImageControlItemPressedBackgroundBrushColor() As Color

      Get
        Return GetColor("SkinImageControlItemPressedBackgroundBrushColor")
      End Get
    End Property

    Public ReadOnly Property SkinImageControlItemSelectedBackgroundBrushColor() As Color

      Get
        Return GetColor("SkinImageControlItemSelectedBackgroundBrushColor")
      End Get
    End Property

    Public ReadOnly Property SkinImageControlPenColor() As Color

      Get
        Return GetColor("SkinImageControlPenColor")
      End Get
    End Property

    Public ReadOnly Property SkinImageControlHoverPenColor() As Color

      Get
        Return GetColor("SkinImageControlHoverPenColor")
      End Get
    End Property

    Public ReadOnly Property SkinImageControlCheckedPenColor() As Color

      Get
        Return GetColor("SkinImageControlCheckedPenColor")
      End Get
    End Property

    Public ReadOnly Property SkinListBoxBackgroundBrushColor() As Color

      Get
        Return GetColor("SkinListBoxBackgroundBrushColor")
      End Get
    End Property


    Public ReadOnly Property SkinListBoxSelectedBrushColor() As Color

      Get
        Return GetColor("SkinListBoxSelectedBrushColor")
      End Get
    End Property


    Public ReadOnly Property SkinListBoxHoverPenColor() As Color

      Get
        Return GetColor("SkinListBoxHoverPenColor")
      End Get
    End Property

    Public ReadOnly Property SkinBorderProtectedColor() As Color

      Get
        Return GetColor("SkinBorderProtectedColor")
      End Get
    End Property


    ''' <summary>
    ''' Comes from GetShadowColor applied to (220,235,255) during the rebuild, not computed on each
    ''' read.
    ''' </summary>
    Public ReadOnly Property SkinHeaderSeparatorPenColor() As Color

      Get
        Return GetColor("SkinHeaderSeparatorPenColor")
      End Get
    End Property


    Public ReadOnly Property SkinTagInputPenColor() As Color

      Get
        Return GetColor("SkinTagInputPenColor")
      End Get
    End Property


    Public ReadOnly Property SkinTagInputBrushColor() As Color

      Get
        Return GetColor("SkinTagInputBrushColor")
      End Get
    End Property


    Public ReadOnly Property SkinTagInputSelectedPenColor() As Color

      Get
        Return GetColor("SkinTagInputSelectedPenColor")
      End Get
    End Property

    Public ReadOnly Property SkinTagInputSelectedBrushColor() As Color

      Get
        Return GetColor("SkinTagInputSelectedBrushColor")
      End Get
    End Property

    Public ReadOnly Property SkinTagInputHoverPenColor() As Color

      Get
        Return GetColor("SkinTagInputHoverPenColor")
      End Get
    End Property

    Public ReadOnly Property SkinTagInputHoverBrushColor() As Color

      Get
        Return GetColor("SkinTagInputHoverBrushColor")
      End Get
    End Property

    Public ReadOnly Property SkinCalendarAllDaySelectedColor() As Color

      Get
        Return GetColor("SkinCalendarAllDaySelectedColor")
      End Get
    End Property

    Public ReadOnly Property SkinBrushDaysBGColor() As Color

      Get
        Return GetColor("SkinBrushDaysBGColor")
      End Get
    End Property


    Public ReadOnly Property SkinBrushPopUpDaysBGColor() As Color

      Get
        Return GetColor("SkinBrushPopUpDaysBGColor")
      End Get
    End Property


    Public ReadOnly Property SkinTextInfoBackgroundColor() As Color

      Get
        Return GetColor("SkinTextInfoBackgroundColor")
      End Get
    End Property

    ''' <summary>
    ''' The Grid properties read constants (black or red) that do not depend on the base color.
    ''' </summary>
    Public ReadOnly Property GridCellFontBrushColor() As Color

      Get
        Return GetColor("GridCellFontBrushColor")
      End Get
    End Property


    Public ReadOnly Property GridHeaderFontBrushColor() As Color

      Get
        Return GetColor("GridHeaderFontBrushColor")
      End Get
    End Property


    Public ReadOnly Property GridMoveRectPenColor() As Color

      Get
        Return GetColor("GridMoveRectPenColor")
      End Get
    End Property


    Public ReadOnly Property GridMoveTriangleBrushColor() As Color

      Get
        Return GetColor("GridMoveTriangleBrushColor")
      End Get
    End Property


    Public ReadOnly Property GridSortSignBrushColor() As Color

      Get
        Return GetColor("GridSortSignBrushColor")
      End Get
    End Property

    Public ReadOnly Property GridHeaderFontFillColor() As Color

      Get
        Return GetColor("GridHeaderFontFillColor")
      End Get
    End Property

    ''' <summary>
    ''' The FormSkin properties read fixed LightYellow or Black entries unless an action replaced
    ''' them.
    ''' </summary>
    Public ReadOnly Property FormSkinDrawColor() As Color

      Get
        Return GetColor("FormSkinDrawColor")
      End Get
    End Property

    Public ReadOnly Property FormSkinPicNCBackColor() As Color

      Get
        Return GetColor("FormSkinPicNCBackColor")
      End Get
    End Property

    Public ReadOnly Property FormSkinRTFBoxBackColor() As Color

      Get
        Return GetColor("FormSkinRTFBoxBackColor")
      End Get
    End Property


    Public ReadOnly Property FormSkinRTFBoxForeColor() As Color

      Get
        Return GetColor("FormSkinRTFBoxForeColor")
      End Get
    End Property

    Public ReadOnly Property FormSkinBackColor() As Color

      Get
        Return GetColor("FormSkinBackColor")
      End Get
    End Property

    Public ReadOnly Property FormSkinFontBrushColor() As Color

      Get
        Return GetColor("FormSkinFontBrushColor")
      End Get
    End Property

    ''' <summary>
    ''' Returns the base color as stored under "Surface" during the last rebuild; an action may have
    ''' overwritten it, so it can differ from BaseColor.
    ''' </summary>
    Public ReadOnly Property Surface() As Color

      Get
        Return GetColor("Surface")
      End Get
    End Property

    ''' <summary>
    ''' The base with red and green raised by 30. For the default base this is (160,190,186).
    ''' </summary>
    Public ReadOnly Property Container() As Color

      Get
        Return GetColor("Container")
      End Get
    End Property
    ''' <summary>
    ''' A fixed (220,235,255). It is also the blend partner for GroupLevel2 and GroupLevel3.
    ''' </summary>
    Public ReadOnly Property Inlay() As Color
      Get
        Return GetColor("Inlay")
      End Get
    End Property

  End Class

End Namespace
