Imports System.Reflection
Imports OblaTec.BusinessSuite.Attributes
Imports OblaTec.BW2Browser.BusinessObjects

''' <summary>
''' An attribute's form: its data type list opens with one entry per stored code, and choosing
''' Characteristic stores 6, the code the attribute readers (AttributeManager, AttributeValue) know.
''' </summary>
Public Class AttributeTests

    <Fact>
    Public Sub TheTypeListOpensAndACharacteristicIsStoredAs6()
        LoggedInPortal.Begin()
        Dim attribute = LoggedInPortal.OpenedItem(GetType(AttributeBase), 1, 0, "Attribute_Datatype", 0L)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(AttributeBase).GetMethod("OnCreate", flags, Nothing, Type.EmptyTypes, Nothing).Invoke(attribute, Nothing)
        GetType(AttributeBase).GetMethod("OnLayout", flags).Invoke(attribute, Nothing)
        Dim types = attribute.Properties("Runtime_DataType").ListItems
        Assert.Equal({1, 2, 3, 5, 6}, Enumerable.Range(0, types.Count).Select(Function(i) CInt(types(i).Key)))
        attribute.Properties("Runtime_DataType").Value = BusinessProperty.BusinessPropertyDataTypeEnum.Characteristic
        Assert.Equal(6L, CLng(attribute.Properties("Attribute_Datatype").Value))
    End Sub
End Class
