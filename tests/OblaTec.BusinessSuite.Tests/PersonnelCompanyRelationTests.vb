Imports OblaTec.BusinessSuite.Personnels

''' <summary>
''' A new relation between an employee and a company keeps the company site the user chooses.
''' </summary>
Public Class PersonnelCompanyRelationTests

    <Fact>
    Public Sub ANewRelationKeepsTheChosenSite()
        LoggedInPortal.Begin()
        Dim relation = LoggedInPortal.OpenedItem(GetType(PersonnelCompanyRelation), 1, 0, "PersonnelCompany_CompanySite_ID", 0L)
        relation.Properties("PersonnelCompany_CompanySite_ID").Value = 7L
        Assert.Equal(7L, CLng(relation.Properties("PersonnelCompany_CompanySite_ID").Value))
    End Sub
End Class
