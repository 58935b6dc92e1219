' Classifies report designer elements, with values numbered from one.
Namespace Reports.ActiveReport.Designer
    Friend Enum Type
        Control = 1
        Section = 2
        Mixed = 3
        SpecialControl = 4
    End Enum
End Namespace
