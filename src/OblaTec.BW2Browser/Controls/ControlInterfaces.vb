' Declares the day-selection modes and the contract a control implements to be filtered, exposing
' its filter keys, filter toolbar, matching test and id column.
Namespace Controls

    Public Enum DaySelection
        [Single] = 0
        Timespan = 1
        Week = 2
    End Enum

    Public Interface IFilterable
        Function FilterKeys() As String
        Function FilterWizardConfigurationKey() As String
        Function IsMatching(ByVal Key As String) As Boolean
        ReadOnly Property FilterToolbar As FilterToolbar
        Function IDColumn() As String
    End Interface

End Namespace
