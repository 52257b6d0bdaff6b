Imports DLL_Report
Imports Xunit

Public Class PickerTests
    <Fact>
    Public Sub LocationPickerStartsWithAllRow()
        Dim dv As DataView = New clsReport("en", 0).dvLocation()
        Assert.Equal("All", dv(0)("location_name"))
        Assert.Equal("總店", dv(1)("location_name"))
    End Sub
End Class
