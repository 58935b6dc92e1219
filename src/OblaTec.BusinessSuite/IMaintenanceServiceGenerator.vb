''' <summary>
''' Creates maintenance services with expenses from a support request, and service orders from
''' occurrence data.
''' </summary>
Public Interface IMaintenanceServiceGenerator
    Sub CreateMaintenanceServiceAndExpenses(serviceOrder As Cases.SupportRequest)
    Sub CreateServiceOrder(serviceOccurrence As ServiceOccurrenceData)
End Interface
