Imports System.Runtime.CompilerServices

Namespace Forms

    ''' <summary>Daten der Standarddialoge</summary>
    Public Enum MessageBoxButton
        ''' <summary>Bestätigung der Info/Anzeige - wird als Default verwendet.</summary>
        OK
        ''' <summary>Abbrechen der Prozedur</summary>
        Cancel
        ''' <summary>Zustimmung zur Option.</summary>
        Yes
        ''' <summary>Ablehnung der Option.</summary>
        No
        ''' <summary>Zustimmung zur Option, auch für alle späteren Prozesse.</summary>
        YesToAll
        ''' <summary>Ablehnung der Option, auch für alle späteren Prozesse.</summary>
        NoToAll
    End Enum

    ''' <summary>Welche Buttons werden angegeben</summary>
    Public Enum MessageBoxButtonStyle
        ''' <summary>Bestätigung der Info/Anzeige</summary>
        OKOnly
        ''' <summary>Bestätigung der Nachricht oder aber Abbruchverhalten</summary>
        OKCancel
        ''' <summary>Bestätigung oder Ablehnung der Nnachricht</summary>
        YesNo
        ''' <summary>Bestätigung, oder Ablehnung oder aber Abbruchverhalten (wichtig Optionen wie Abbruch eines Prozesses oder Rollback)</summary>
        YesNoCancel
        ''' <summary>Bestätigung, oder Ablehnung oder aber Abbruchverhalten (wichtig Optionen wie Abbruch eines Prozesses oder Rollback), Alles Akzeptieren, Alles Ablehen</summary>
        YesNoCancelYesToAllNoToAll
        ''' <summary>Bestätigung der Nachricht oder aber Abbruchverhalten, Abbreen ist Default Option</summary>
        OkCancel_DefaultCancel
        ''' <summary>Bestätigung oder Ablehnung der Nnachricht, Ablehnen ist Default Option</summary>
        YesNoCancel_DefaultNo
    End Enum

    ''' <summary>Art des Dialoges</summary>
    Public Enum MessageBoxStyle
        ''' <summary>
        ''' Information is 0, the value of an unset field.
        ''' </summary>
        Information
        Exclamation
        Question
        Critical
    End Enum

    ''' <summary> Position des Ausschnitts </summary>
    Public Enum SplitterState
        ''' <summary>
        ''' Values are powers of two but there is no Flags attribute. Combined values such as
        ''' Maximized Or Pressed (12) print as a plain number.
        ''' </summary>
        Normal = 1
        Minimized = 2
        Maximized = 4
        Pressed = 8
    End Enum

    '''<summary>All TitleBar buttonkeys</summary>
    Public Enum TitleBarButtonKey
        ''' <summary>
        ''' Values are powers of two, so keys can be combined, for example Cross Or Pin = 18.
        ''' </summary>
        Cascade = 1
        Cross = 2
        Maximize = 4
        Minimize = 8
        Pin = 16
    End Enum

    ''' <summary>
    ''' Values are powers of two, so states can be combined, for example Hover Or Checked = 12.
    ''' </summary>
    Public Enum TitleBarButtonState
        Normal = 1
        Pressed = 2
        Hover = 4
        Checked = 8
    End Enum

    '''<summary>welches Element wird als Button gedrückt.</summary>
    Friend Enum ButtonState
        none
        mouseOver
        pressed
    End Enum

    '''<summary>Initialisierungszustand eines Controls</summary>
    Public Enum ControlInitState
        ''' <summary>
        ''' Values rise along the lifecycle, so phases can be compared by value. For example, a
        ''' state of at least LayoutComplete (20) holds for every later phase, including Disposing
        ''' (99). Appearing is 49, just below Appeared.
        ''' </summary>
        Created = 0
        LoadingLayout = 10
        LayoutComplete = 20
        DataLoading = 30
        DataComplete = 40
        Appearing = 49
        Appeared = 50
        Disposing = 99
        Disposed = 100
    End Enum

    ''' <summary>Winkelbereich der Angabe</summary>
    Public Enum DrawDirection
        ''' <summary>
        ''' none is 0, the value of an unset field.
        ''' </summary>
        none
        Left
        Up
        Right
        Down
        RightUp
    End Enum
End Namespace
