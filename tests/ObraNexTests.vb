Imports Xunit

Public Class ObraNexTests

    <Fact>
    Public Sub AddsDecimalStrings()
        Dim calc As New ObraNex.ObraNex
        Assert.Equal("3.75", calc.cal_足算("1.25", "2.5", 2))
    End Sub

End Class
