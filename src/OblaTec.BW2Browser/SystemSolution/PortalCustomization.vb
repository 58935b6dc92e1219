Imports System.Collections.Generic
Imports OblaTec.BW2Browser.BusinessObjects


Namespace SystemSolution


    Public Interface IPortalCustomization

        ReadOnly Property Name As String

        ReadOnly Property Source As String

        Function Apply(bi As BusinessItem) As IReadOnlyList(Of ApplyCustomizationResult)

    End Interface

    ''' <summary>
    ''' Numbering starts at 1, so 0 is no status and a default-initialized value matches none.
    ''' </summary>
    Public Enum ApplyCustomizationStatus

        UpToDate = 1 'Same version is already configured
        Success = 2 'It was successfully applied
        Failed = 3 'The customization failed

    End Enum


End Namespace
