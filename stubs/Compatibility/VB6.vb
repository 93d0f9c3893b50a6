' Stand-in for Microsoft.VisualBasic.Compatibility (VB6.Format only), which is not on this machine.
' It hands on to Microsoft.VisualBasic.Strings.Format; .NET's Format has no week patterns, so
' DayOfWeek and WeekOfYear are taken and not used.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module FormatModule

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "",
                               Optional ByVal DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday,
                               Optional ByVal WeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As String
            ' Like VB6, text that reads as a number or a date is formatted as one.
            If TypeOf Expression Is String AndAlso IsNumeric(Expression) Then Expression = CDbl(Expression)
            If TypeOf Expression Is String AndAlso IsDate(Expression) Then Expression = CDate(Expression)
            Return Strings.Format(Expression, Style)
        End Function

    End Module

End Namespace
