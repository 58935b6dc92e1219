Imports System.Reflection
Imports OblaTec.BW2Browser.BusinessObjects

Public Class BusinessItemTests

    ''' <summary>
    ''' An item filled from the server's answer (as the portal opens it) takes the answer's
    ''' attachments; a stream value of a stream the item does not have is left out.
    ''' </summary>
    <Fact>
    Public Sub AnOpenedItemHoldsTheAttachmentsOfTheAnswer()
        Dim request As New BusinessItemConstructor(CType(Nothing, Portal))
        request.m_Attachments = {New BusinessItem.AttachmentStruct With {.ID = 5, .Name = "offer", .Extension = "pdf"}}
        request.m_Values = {New BusinessItemConstructor.ValueStructure With {.Name = "Stream_Stream0", .Value = New Byte() {1}}}
        BusinessItemConstructor.m_constructors(Threading.Thread.CurrentThread) = request
        Try
            Dim bi As New BusinessItem()
            bi.m_Properties = New BusinessProperties(Nothing, bi)
            GetType(BusinessItem).GetMethod("FillFromRequest", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bi, {request, New Hashtable()})
            Assert.Equal(1, bi.Attachments.Count)
        Finally
            BusinessItemConstructor.m_constructors.Remove(Threading.Thread.CurrentThread)
        End Try
    End Sub

    ''' <summary>
    ''' An item opened read-only is still being created while its class adds properties by code
    ''' (the e-shop's connector settings do so): such a property takes its value.
    ''' </summary>
    <Fact>
    Public Sub APropertyAddedByCodeWhileAReadOnlyItemIsCreatedTakesItsValue()
        Dim request As New BusinessItemConstructor(LoggedInPortal.Portal())
        request.m_ReadOnly = True
        BusinessItemConstructor.m_constructors(Threading.Thread.CurrentThread) = request
        Try
            Dim bi As New BusinessItem()
            bi.m_Portal = request.Portal
            bi.m_ReadOnly = request.m_ReadOnly
            bi.m_Properties = New BusinessProperties(Nothing, bi)
            Dim added = bi.Properties.Add("Runtime_ExternalConnectorUser_Password", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            added.Value = "secret"
            Assert.Equal("secret", added.Value)
        Finally
            BusinessItemConstructor.m_constructors.Remove(Threading.Thread.CurrentThread)
        End Try
    End Sub

    ''' <summary>
    ''' A copy is filled from the item's straight table, which holds a colour as the text
    ''' "alpha,red,green,blue" that the copy reads back.
    ''' </summary>
    <Fact>
    Public Sub TheTableACopyIsFilledFromHoldsTheColour()
        LoggedInPortal.Begin()
        Dim bi = LoggedInPortal.OpenedItem(17100, 5)
        Dim colour = bi.Properties.Add("Task_Colour", BusinessProperty.BusinessPropertyDataTypeEnum.tColor)
        colour.m_AddedByCode = False
        colour.m_Value = Color.FromArgb(255, 10, 20, 30)
        Dim t = CType(GetType(BusinessItem).GetMethod("WriteStraightToTable", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bi, Nothing), Tools.Table)
        Assert.Equal("255,10,20,30", CStr(t.GetValue(0, "Task_Colour")))
    End Sub

    ''' <summary>
    ''' A placeholder resolved from the item cache goes into SQL text with its quote doubled, so a
    ''' cached name like O'Neil stays one SQL literal.
    ''' </summary>
    <Fact>
    Public Sub ReplaceSQL_DoublesTheQuoteOfACachedValue()
        LoggedInPortal.Begin()
        LoggedInPortal.Cached("b7e5a0c2-0048-4e11-9d1f-000000017201", 17201, 4801, "b7e5a0c2-0048-4e11-9d1f-000000004801", "Customer_Name", "O'Neil")
        Dim bi = LoggedInPortal.OpenedItem(17100, 5)
        Dim replacements As New Hashtable From {{"Item_ID", 4801L}}
        Assert.Equal("WHERE Name = 'O''Neil'", bi.ReplaceSQL("WHERE Name = '[{Customer_Name}]'", True, replacements))
    End Sub

End Class
