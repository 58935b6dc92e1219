' Defines the contract a conversion step consults to decide whether a value needs its context
' checked, either for a row index in a table read through TableAccessor or for the current or
' original values of a BusinessProperties set.
Imports OblaTec.BW2Browser.BusinessObjects


Namespace TimeZoneConversion


    Public Interface IConversionContextValidator

        Function IsRequired(t As TableAccessor, index As Integer) As Boolean

        Function IsRequired(properties As BusinessProperties, valueKind As ContextValidatorValueKind) As Boolean

    End Interface


    Public Enum ContextValidatorValueKind

        Current

        Original

    End Enum


    Public Enum PropertyConversion

        Never

        Always

        ContextDependent

    End Enum


    Public Interface TableAccessor

        Function Exists(name As String) As Boolean

        Function GetValue(index As Integer, name As String) As Object

    End Interface

End Namespace
