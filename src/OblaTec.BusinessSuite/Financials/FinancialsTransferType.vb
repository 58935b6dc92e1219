' Kinds of document transferred to financials: debtor, creditor, expense report.
Namespace Financials
Public Enum FinancialsTransferType
    DebtorDocument
    CreditorDocument
    ExpenseReport

End Enum
End Namespace
