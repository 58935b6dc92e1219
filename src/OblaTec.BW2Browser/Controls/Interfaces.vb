Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Service

Namespace Controls

    ''' <summary>Markiert Business Items, in welchen AutoFilter zur Verfügung stehen</summary>
    Public Interface IFilterableBusinessItem

        ''' <summary>Liefert die Id/BOID-Alias-Spalte der Tabelle, um die Elemente auszufiltern.</summary>
        Function GetIDColumn(control As Control) As String

        ''' <summary>Liefert die Daten zsitändig f+r den Auto-Filter</summary>
        ''' <returns>Property&&&Namen&&&...</returns>
        Function GetFilterKeys(control As Control) As String
        ''' <summary>
        ''' Returns the filter wizard configuration key for the given control. Like the other
        ''' members, it is resolved per control, so one item can serve several controls differently.
        ''' </summary>
        Function GetFilterWizardConfigurationKey(control As Control) As String
        ''' <summary>
        ''' Tells whether this item matches the given key for the given control.
        ''' </summary>
        Function IsMatching(control As Control, key As String) As Boolean
    End Interface

    ''' <summary>Kapselt die Funktion, Menüs zur Verfügung zu stellen.</summary>
    Public Interface IMenuProvider

        ''' <summary>Ermittelt die Liste der Menüeinträge.</summary>
        Function GetMenus() As IEnumerable(Of Tools.MenuItem)

        ''' <summary>Löst die Aktualisierung der Menüeinträge aus.</summary>
        Event MenuChanged(sender As Object, args As EventArgs)

        ''' <summary>Ermittelt die Schlüssel der Menüeinträge.</summary>
        ''' <remarks>Wenn im Key ein Komma vorkommt, so bedeutet dies alternativ und weitere Keys</remarks>
        Function GetSupportedMenuKeys() As IEnumerable(Of String)

        ''' <summary>Ermittel denGuid des Business Items.</summary>
        Function GetOwnerBusinessObjectGuid() As String

    End Interface

    ''' <summary>Für Controls, die eine Zeilennummerierung definieren, ist dies eine Anforderung.</summary>
    Public Interface ISyntaxEditorControl

        ''' <summary>Springt in die entsprechende Zeile des Textes.</summary>
        Sub GoToLine(ByVal line As Integer)
    End Interface

End Namespace
