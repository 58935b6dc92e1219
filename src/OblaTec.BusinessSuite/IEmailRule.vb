''' <summary>
''' Lets an e-mail rule move itself up or down in the rule order.
''' </summary>
Public Interface IEmailRule
    Sub ChangeOrderToUp()
    Sub ChangeOrderToDown()
End Interface
