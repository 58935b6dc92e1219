Imports BwBO = OblaTec.BW2Browser.BusinessObjects

Namespace Infos
    ''' <summary> Stellt einen Zugriff auf die Browsedaten zur Verfügung, die Strukturdaten in einem allgemeinen Format. </summary>
    Public Interface IBrowseable

        ''' <summary> Lädt das Layout des Browses (Verwendung baut auf der Tatsache auf, dass BrowseInfos auch als IBrowseable Objekt zur Verfügung steht. </summary>
        Function LoadBrowseLayout() As Byte()

        ''' <summary> Resourcename, der bei Layoutänderungen korrigiert wird. </summary>
        ReadOnly Property Code As String

        ''' <summary> Datenbanktabellen, die im SQL-statement verwendet werden müssen. Wird für das Reparieren beim Merge eines Projektes verwendet. </summary>
        ReadOnly Property Tables As String

        ''' <summary> Eindeutige Erkennungsnummer eines Layout- oder Browselayoutobjektes. </summary>
        ReadOnly Property ID As Long

        ''' <summary> Eindeutige Erkennungsnummer (GUID ) </summary>
        ReadOnly Property GUID As String

        ''' <summary> Guid des Projektes. </summary>
        ReadOnly Property BusinessSolutionGUID As String
    End Interface

    ''' <summary>
    ''' Shadows hides any Guid member of IUpdatableGridColumnInfo. An implementing class must serve
    ''' both, and code typed as the base interface does not see this read-write Guid.
    ''' </summary>
    Friend Interface IInternalUpdatableGridColumnInfo
        Inherits IUpdatableGridColumnInfo
        Shadows Property Guid() As String
    End Interface

    ''' <summary> Gibt den Wert einer Action an, welcher eine logische Beziehung zum Editieren von Grid Action Objekten hat. </summary>
    Public Interface IUpdatableActionInfo
        Property PictureId() As String
        ''' <summary>
        ''' The restriction style is settable separately from the SqlRestriction text.
        ''' </summary>
        Property SqlRestrictionStyle() As ActionInfo.ActionRestrictionStyle
        Property ControlActionAvailability() As ActionInfo.ControlActionAvailability
        Property GroupStructureType() As ActionInfo.GroupStructureType
        ''' <summary>
        ''' Read-only, so parameters cannot be changed through this interface.
        ''' </summary>
        ReadOnly Property Parameters() As String
        Property SqlRestriction() As String
        ''' <summary>
        ''' Read-only, so the position of the action cannot be changed through this interface.
        ''' </summary>
        ReadOnly Property Order() As Integer
        Property MethodName() As String
        Property CreateItemGuid() As String
        Property Type() As ActionInfo.ActionType
        Property Key() As String
        Property Level() As Integer
        Property CaptionKey() As String
        Property ChildActionsData() As IReadOnlyCollection(Of ChildActionInfo)
        Property ToolTipTextKey() As String
        Property ActionTextKey() As String
        Property ShowInToolbar() As ActionInfo.ActionShowInToolbar
        Property RibbonProperties() As String
        Property SecurityEnabled() As Boolean
        Property Enabled() As Boolean
        Property ItemOpenStyle() As BwBO.BusinessItem.OpenStyle
        Property CustomString() As String
        Property ChangePropertyValues() As Tools.Table
        Property DefaultValues() As Tools.Table
        Property SecurityRoles() As Tools.Table
    End Interface

    ''' <summary>
    ''' Editable view of a grid's columns and SQL parts. Each SQL property holds a fragment for one
    ''' clause, not a complete statement.
    ''' </summary>
    Public Interface IUpdatableGridInfo

        ''' <summary> Startet die automatische Neuanpassung. </summary>
        Sub StartAutomaticCustomizationMode()

        ''' <summary> Beendet die automatische Neuanpassung. </summary>
        Sub EndAutomaticCustomizationMode()

        ''' <summary> Fügt eine automatische Spalte ein.
        ''' </summary>
        ''' <param name="columnName">Name der Spalte</param>
        ''' <param name="columnGuid">Guid der Spalte</param>
        Sub AddColumn(columnName As String, columnGuid As String)

        ''' <summary> Ermittelt das Objekt einer Spalte anhand des Guids.
        ''' </summary>
        ''' <param name="columnGuid">Guid der Spalte</param>
        ''' <returns>IUpdatableGridColumnInfo-Objekt</returns>
        Function GetColumn(columnGuid As String) As IUpdatableGridColumnInfo


        ''' <summary> SQL - Definitionen und Berechnung von Werten, aus dem FROM des SQL Statements. </summary>
        Property SqlSelect() As String

        ''' <summary> SQL - Definitionen und Berechnung von Werten, welche nachträglich in das where geschrieben werden. </summary>
        Property SqlWhere() As String

        ''' <summary> SQL - Definitionen und Berechnung von Werten, welche nachträglich in das group by von Werten geschrieben werden. </summary>
        Property SqlGroupBy() As String

        ''' <summary> SQL - Definitionen und Berechnung von Werten, welche nachträglich in having geschrieben werden. </summary>
        Property SqlHaving() As String

        ''' <summary> SQL - Definitionen und Berechnung von Werten, welche nachträglich in das order by von Werten geschrieben werden. </summary>
        Property SqlOrderBy() As String

        ''' <summary> The keys of the ribbon menus the grid shows. </summary>
        Property RibbonMenuKeys() As String

    End Interface

    ''' <summary>
    ''' Name and DataType are read-only; the other members can be changed through this interface.
    ''' </summary>
    Public Interface IUpdatablePropertyInfo

        ''' <summary> Gibt den Namen der Property zurück. </summary>
        ReadOnly Property Name As String


        ''' <summary>
        ''' The type comes from the business property data type enumeration and cannot be set here.
        ''' </summary>
        ReadOnly Property DataType As BwBO.BusinessProperty.BusinessPropertyDataTypeEnum

        ''' <summary>
        ''' Ermittelt oder Legt den zu verarbeitenden Content-Type fest.
        ''' </summary>
        Property ContentType() As PropertyInfo.ContentType

        ''' <summary>
        ''' Ermittelt oder legt fest, wie ein Autonumber Wert zusammengesetzt wird.
        ''' </summary>
        Property AutoNumberType() As PropertyInfo.AutoNumberType

        Property ValidationRuleSQL() As String
        Property ValidationRuleRecommendedSQL() As String
        Property BrowseGUID() As String
        Property RequiresValue() As Boolean
        Property AutoNumberKey() As String
        Property DefaultValue() As String
        Property MinValue() As String
        Property MaxValue() As String

    End Interface

End Namespace
