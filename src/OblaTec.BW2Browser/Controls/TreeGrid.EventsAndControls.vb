' Declares the tree grid's public events and the child controls, toolbars, menu items and business
' item it holds as WithEvents fields, so that Handles clauses elsewhere in the class can bind to
' their events. It also lets callers swap or clear the brush used for alternating rows.
Imports System.Drawing
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Controls
Partial Public Class TreeGrid
    Inherits Forms.Control
    Implements Forms.IScrollable, IFilterable, Infos.IUpdatableGridInfo

#Region "Events"

    Public Event ShowPopupMenu As ShowPopupMenuEventHandler
    Public Event RestoreLayoutComplete As RestoreLayoutCompleteEventHandler
    Public Event AfterQueryMenuItemEnabled As AfterQueryMenuItemEnabledEventHandler
    Public Event OnNewItem As OnNewItemEventHandler

#End Region

#Region "Private Members"

#Region "Controls"

    Private WithEvents m_Views As Forms.Views

    'Filters
    Private WithEvents m_ListFilterControls As Tools.List
    Private WithEvents m_ListRules As Tools.List

    'Move filters
    Private WithEvents m_MoveBox As PictureBox

    'Input control
    Private WithEvents m_EditControl As InputControl

    'Table
    Private WithEvents m_Table As Tools.Table

    'Application & portal events

    Private WithEvents m_FilterTop_List As Tools.ListItems
    ''' <summary>
    ''' Created by the field initializer, so this timer already exists once the grid is constructed,
    ''' before any other setup runs.
    ''' </summary>
    Private WithEvents m_AutoScrolling As New System.Windows.Forms.Timer

    ' Our tool bar
    Private WithEvents m_TB_Standard As ToolBar
    Private WithEvents m_TB_FilterBar As FilterToolbar
    Private WithEvents m_InputSearchText As Tools.InputMenuItem

    ' Our menu item
    Private WithEvents m_ChartMItem As Tools.MenuItem

#End Region       ' Controls

    Private WithEvents m_Item As BusinessItem

#End Region       ' Members

    Public Sub SetAlternatingRowBrushColor(color As Color)
        ' The old brush is disposed and cleared first, so a call with Color.Empty leaves the field
        ' Nothing rather than holding a disposed brush.
        If m_AlternatingRowBrush IsNot Nothing Then
            m_AlternatingRowBrush.Dispose()
            m_AlternatingRowBrush = Nothing
        End If
        ' Only Color.Empty itself skips the new brush; a fully transparent color built with
        ' FromArgb is not equal to Empty and still gets a brush.
        If color <> System.Drawing.Color.Empty Then
            m_AlternatingRowBrush = New SolidBrush(color)
        End If
    End Sub

End Class
End Namespace
