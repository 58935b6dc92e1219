Imports Nortavex
Imports Nortavex.Business.CRM.Accounts
''' <summary>
''' Cette interface sert de base à toutes les classes permettant d'importer des 
''' données d'un eShop vers BW2
''' </summary>
''' <remarks></remarks>
Public Interface IEShopImport
    ''' <summary>
    ''' ImportCustomers and ImportOrders return nothing, so all results come back through these
    ''' events.
    ''' </summary>
    Event OnProgressChanged As EventHandler(Of ProgressEventArgs)
    Event OnCompleted As EventHandler(Of CompletedEventArgs)
    ''' <summary>
    ''' Account and contact duplicates are raised as separate events, each with its own argument
    ''' type.
    ''' </summary>
    Event OnDuplicatedAccount As EventHandler(Of AccountExistsEventArgs)
    Event OnDuplicatedContact As EventHandler(Of ContactExistsEventArgs)
    Event OnOrderValidation As EventHandler(Of OrderValidationEventArgs)
    Event OnOrderError As EventHandler(Of OrderErrorEventArgs)
    ''' <summary>
    ''' Permet d'importer les clients de l'eShop 
    ''' </summary>
    ''' <remarks></remarks>
    Sub ImportCustomers()
    ''' <summary>
    ''' Permet d'importer les commandes de l'eShop
    ''' </summary>
    ''' <remarks></remarks>
    Sub ImportOrders()
    ''' <summary>
    ''' Permet d'initialiser l'import. On y indique notamment l'entité Business concernée par l'import (Supplier ou Customer)
    ''' </summary>
    ''' <remarks></remarks>
    Sub Initialize()

    ''' <summary>
    ''' All fields are ReadOnly and set only in the constructor, so handlers cannot alter them.
    ''' </summary>
    Class OrderValidationEventArgs
        Inherits EventArgs

        Public ReadOnly SalesDocumentId As Long
        Public ReadOnly SalesDocumentNumber As Integer
        Public ReadOnly TotalAmountDifference As Decimal
        Public ReadOnly TotalTaxDifference As Decimal

        Public Sub New(id As Long, number As Integer, amountDifference As Decimal, taxDifference As Decimal)
            Me.SalesDocumentId = id
            Me.SalesDocumentNumber = number
            Me.TotalAmountDifference = amountDifference
            Me.TotalTaxDifference = taxDifference
        End Sub

    End Class

    ''' <summary>
    ''' Key and Message are fixed at construction; Skip alone is writable by handlers and starts as
    ''' False.
    ''' </summary>
    Class OrderErrorEventArgs
        Inherits EventArgs
        Public ReadOnly Key As String
        Public ReadOnly Message As String
        Public Property Skip As Boolean

        Public Sub New(key As String, message As String)
            Me.Key = key
            Me.Message = message
        End Sub
    End Class
End Interface
