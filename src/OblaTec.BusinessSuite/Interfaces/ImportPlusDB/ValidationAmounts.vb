' Groups eight decimal amounts: totals and taxes, each under Plus and Prime suffixes and each with
' a BC counterpart. Being a Structure, it is copied on assignment.
Namespace Interfaces.ImportPlusDB
    Public Structure ValidationAmounts
        Public TotalAmountPlus As Decimal
        Public TotalAmountBCPlus As Decimal
        Public TotalAmountPrime As Decimal
        Public TotalAmountBCPrime As Decimal
        Public TaxAmountPlus As Decimal
        Public TaxAmountBCPlus As Decimal
        Public TaxAmountPrime As Decimal
        Public TaxAmountBCPrime As Decimal
    End Structure
End Namespace
