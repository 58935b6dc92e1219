Namespace Infos
    ''' <summary> Editable view of one grid column, as customizations change it. </summary>
    Public Interface IUpdatableGridColumnInfo

        ''' <summary> Eindeutige Erkennung der Spalte. </summary>
        ReadOnly Property Guid() As String

        ''' <summary> Schlüssel der Übersetzung der Spaltenüberschrift. </summary>
        Property CaptionKey() As String

        ''' <summary> Name des Feldes, das die Spalte zeigt. </summary>
        Property FieldName() As String

        ''' <summary> Format der Werte; with Origin the configured format itself. </summary>
        Property ValueFormat(Optional ByVal Origin As Boolean = False) As String

        Property TranslateFormat() As String

        Property Link() As Boolean

    End Interface
End Namespace
