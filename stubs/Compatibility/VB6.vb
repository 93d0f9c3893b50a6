' Stand-in for Microsoft.VisualBasic.Compatibility (VB6.Format only), which is not on this machine.
' It hands on to Microsoft.VisualBasic.Strings.Format; .NET's Format has no week patterns, so
' DayOfWeek and WeekOfYear are taken and not used.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module FormatModule

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "",
                               Optional ByVal DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday,
                               Optional ByVal WeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As String
            Return Strings.Format(Expression, Style)
        End Function

    End Module

End Namespace
