Imports System.Data.SqlClient
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos


Namespace Skin

    ''' <summary>Ausrichtung des Rahmens</summary>
    Public Enum BorderAlignment
        ''' <summary>
        ''' Left is 0, so an unset alignment means left.
        ''' </summary>
        Left = 0
        Right = 1
        Top = 2
        Bottom = 3
    End Enum

    ''' <summary>Rahmenarten</summary>
    Public Enum BorderStyle
        ''' <summary>
        ''' Values start at 1, so 0, the value of an unset field, is not a defined border style.
        ''' </summary>
        BorderNone = 1
        Border3D = 2
        BorderSingle = 3
        BorderProtected = 4
        BorderHeader = 5
        SingleLine = 6
    End Enum

    ''' <summary>
    ''' Kalender
    ''' </summary>
    <Flags()> Public Enum CalendarIndication
        ''' <summary>Defaultanzeige, wenn nichts Spezielles gilt</summary>
        [Default] = &H0
        ''' <summary>Anzeige des gewählten Bereiches</summary>
        Selected = &H1
        ''' <summary>Anzeige der Feierzeitbereiche</summary>
        Holidays = &H2
        ''' <summary>Anzeige der normalen Arbeitszeit</summary>
        WorkTime = &H4
        ''' <summary>Anzeige des heutigen Tages</summary>
        Today = &H8
        ''' <summary>Anzeige eines leeren Datums (keine große Nummer)</summary>
        Blank = &H10
        ''' <summary>Aktives Datum (großes Datum wird angezeigt)</summary>
        Processing = &H20
        ''' <summary>Elementdatum (über irgendein Item wird berichtet</summary>
        Item = &H40
        ''' <summary>Tagesgenaues Ereignis wird angezeigt (das aber keine Uhrzeit hat)</summary>
        AllDay = &H80
        ''' <summary>Anzeigebereich für Indikatoren</summary>
        Indicators = &H100
        ''' <summary>Es stehen keine Informationen zum Tag zur Verfügung</summary>
        InActive = &H400
    End Enum

    ''' <summary>Layout Status der Captions</summary>
    Public Enum CaptionState
        ''' <summary>Darstellung des Falls, dass etwas ausgefüllt werden muss</summary>
        Required = 1
        ''' <summary>Darstellung des Falls, dass etwas ausgefüllt werden sollte</summary>
        Recommended = 2
        ''' <summary>Darstellung des Falls, dass etwas ausgefüllt werden kann</summary>
        Comment = 4
    End Enum



    ''' <summary>Art der Umsetzung von Farben zu Bilddaten</summary>
    Public Enum ColorStyle
        ''' <summary>Wechsel horizontal</summary>
        LinearGradient_Horizontal = 0
        ''' <summary>Wechsel Vertikal</summary>
        LinearGradient_Vertical = 1
        ''' <summary>Diagonal Rückwärts</summary>
        LinearGradient_BackwardDiagonal = 2
        ''' <summary>Diagonal vorwärts</summary>
        LinearGradient_ForwardDiagonal = 3
        ''' <summary>Normale Farbe</summary>
        Normal = 4
    End Enum

    ''' <summary>Ketegorisierung der abgerundeten Formen</summary>
    Public Enum Edge
        ''' <summary>
        ''' Values differ from BorderAlignment: left is 1 here but Left is 0 there, and right is 3
        ''' here but Right is 1 there. Casting between the two enums therefore yields the wrong
        ''' side. A value of 0 names no edge.
        ''' </summary>
        left = 1
        top = 2
        right = 3
        bottom = 4
    End Enum

    ''' <summary>Größe des Rechecks</summary>
    Public Enum ControlCaption
        ''' <summary>Auswahl die Größe der Beschriftung der Felder</summary>
        WindowsWrapperControl = 1
        ''' <summary>
        ''' Values start at 1, so 0 is not a defined member.
        ''' </summary>
        RichtextControl = 2
        RuntimeEditor = 3
    End Enum


    ''' <summary>Formelemente, die in Formen zur Verfügung stehen</summary>
    Public Enum ControlContext As Integer
        ''' <summary>Ist als Container ausgebildet, Kann andere Controls enthalten. </summary>
        Container = 1
        ''' <summary>Ist ein Formelement</summary>
        Form = 2
        ''' <summary>Ist als ToolBar (bei der Zonengestaltung) vorhanden</summary>
        ToolBar = 3
    End Enum

    ''' <summary>Maße eines Controls</summary>
    Public Structure ControlMeasurement
        ''' <summary>Maß für Innenverwendung, um nicht virlisierte Grenzen zu liefern.</summary>
        Public Padding As System.Windows.Forms.Padding
    End Structure

    ''' <summary>Status der Controls</summary>
    <Flags()> Public Enum ControlState
        ''' <summary>Kein besonderer Status</summary>
        Normal = 0
        ''' <summary>Einrasten der Maustaste</summary>
        Pressed = 1
        ''' <summary>Deaktiviert</summary>
        Disabled = 2
        ''' <summary>Maus darüber gefahren</summary>
        Hover = 4
        ''' <summary>Hintergrundinformation (&nglish=inactive)</summary>
        Inactive = 8
        ''' <summary>Feld ist read-only</summary>
        ROnly = 16
        ''' <summary>Maustaste gedrückt</summary>
        Pressing = 32
        ''' <summary>Monent Fokus</summary>
        Focus = 64
        ''' <summary>Übersetzung checked=True</summary>
        Checked = 128
        ''' <summary>Control ist änderbar</summary>
        Enabled = 256
        ''' <summary>Das Feld ist fehlerhaft</summary>
        RequiresCorrection = 512
    End Enum

    ''' <summary>Bedienelemente</summary>
    Public Enum ControlType
        ''' <summary>
        ''' Default is 0, the value of an unset field. The other members follow as 1 to 4.
        ''' </summary>
        [Default]
        CheckBox
        DropDown
        Browse
        [Date]
    End Enum

    ''' <summary>Zustand der DashBoard-Schaltfläche</summary>
    Public Enum DashBoardButtonKey
        ''' <summary>
        ''' Values start at 1, so 0 means neither collapsed nor expanded.
        ''' </summary>
        Collapsed = 1
        Expanded = 2
    End Enum

    ''' <summary>
    ''' Default is 0 and PopUp is 1.
    ''' </summary>
    Public Enum DatePickerType
        [Default] = 0
        PopUp
    End Enum

    ''' <summary>Untertyp des Header Elements</summary>
    Public Enum HeaderSubType
        ''' <summary>
        ''' Default is 0, the value of an unset field.
        ''' </summary>
        [Default] = 0
        Gantt
        Grid
        DatePicker
        Calendar
        Pivot
    End Enum

End Namespace
