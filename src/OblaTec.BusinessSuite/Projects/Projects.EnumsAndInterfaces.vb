' Declares the three-state loading flag for budget values and the periodic project invoicing
' contract, which reports progress through OnProgressChanged.
Imports Nortavex

Namespace Projects
#Region "Enumerations"

    Public Enum BudgetValueLoadState
        DoNotLoad
        NotLoaded
        Loaded
    End Enum

#End Region

#Region "Interfaces"

    Public Interface IProjectInvoicing
        Event OnProgressChanged As EventHandler(Of Nortavex.ProgressEventArgs)

        Sub ExecutePeriodicalInvoicing(pr As ProjectBase)

    End Interface

#End Region

End Namespace
