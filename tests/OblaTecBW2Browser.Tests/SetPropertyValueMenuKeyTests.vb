''' <summary>
''' Checks that TryParse returns False for a key made of the prefix alone.
''' </summary>
Public Class SetPropertyValueMenuKeyTests

    <Fact>
    Public Sub TryParse_PrefixAlone_ReturnsFalse()
        Dim key As SetPropertyValueMenuKey
        Assert.False(SetPropertyValueMenuKey.TryParse(SetPropertyValueMenuKey.Prefix, key))
    End Sub

End Class
