Imports OblaTec.BW2Browser.Forms

Namespace Controls.Design

    ''' <summary>
    ''' Zur Verfügungstellung von Elemnten zum Bearbeiten.
    ''' </summary>
    Friend Interface IEditable

        ''' <summary>
        ''' Liefert den Guid des zu bearbeitenden Elements.
        ''' </summary>
        Function GetEditItemGUID() As String

        ''' <summary>
        ''' Erlaubt die Bestückung des PropertyGrids der Variablenbearbeitung.
        ''' Alle Properties (dazwichen Platzhalter) werden übergeben und dabei erfolgt die Zuordnung, für welches Ergeignis die Properties
        ''' zu sehen sind.
        ''' Der Property wird dann bei diesem Ereignis auch Editiert. Dabei besteht die Möglichkeit, die Variable im Editor herunterzuladen oder nicht.
        ''' </summary>
        ''' <param name="EditItem">Das Element, welches editiert wird.</param>
        Sub FillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)

        ''' <summary>
        ''' Sobald in der Variablenbearbeitung eine Property infolge Hand geändert wird, wird diese Routine aufgerufen.
        ''' </summary>
        ''' <param name="EditItem">Das Element, welches editiert wird.</param>
        ''' <param name="Name">Der Propertyname, welcher geändert wurde.</param>
        ''' <param name="NewValue">Der Inhalt der Property, auf den Wert umgestellt wurde.</param>
        Sub EditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, name As String, newValue As Object)

        ''' <summary>
        ''' Sobald ein Ereignis im Editor eine Aufforderung für eine Aktion absetzt, wird diese Routine aufgerufen.
        ''' </summary>
        ''' <param name="EditItem">Das Element, welches editiert wird.</param>
        ''' <param name="sender">Der Sender</param>
        ''' <param name="e">Die Argumente, welche der Sender vorbereitet hat.</param>
        Sub EditControlEvent(ByRef EditItem As BusinessObjects.BusinessItem, sender As Control, e As ControlEventArg)
    End Interface

End Namespace
