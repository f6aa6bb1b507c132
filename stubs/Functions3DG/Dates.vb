' Stands in for the maker's library Functions3DG (not available here); written from the project's callers in src/.
Imports System.Globalization

Namespace Functions3DG
    Public NotInheritable Class Dates
        Private Sub New()
        End Sub

        ''' <summary>How DateDisplay shows a date (stored as an Integer, e.g. tbl_Activity_Settings.DateDisplay).</summary>
        Public Enum tDisplayType As Integer
            DateTime = 0
            ToDate = 1
            WeekdayWithDateAndYear = 2
            TimeCalendarPeriod = 3
        End Enum

        ''' <summary>Day and month names of the current culture.</summary>
        Public Class DateNames
            ''' <summary>Day follows DayOfWeek (0 = Sunday).</summary>
            Public Function GetDayName(ByVal Day As Integer, Optional ByVal [Short] As Boolean = False) As String
                Dim f As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
                Return If([Short], f.AbbreviatedDayNames, f.DayNames)(((Day Mod 7) + 7) Mod 7)
            End Function

            ''' <summary>Month 1 to 12.</summary>
            Public Function GetMonthName(ByVal Month As Integer, Optional ByVal [Short] As Boolean = False) As String
                Dim f As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
                Return If([Short], f.AbbreviatedMonthNames, f.MonthNames)(Month - 1)
            End Function
        End Class

        ''' <summary>Date text in the given style; AtText (e.g. "at", "kl.") stands between date and time.
        ''' DateTime: short date + time; ToDate: short date; WeekdayWithDateAndYear: "weekday d month yyyy" + time;
        ''' TimeCalendarPeriod: "d month yyyy" + time. Unknown values show as DateTime.</summary>
        Public Shared Function DateDisplay(ByVal Value As Date, ByVal DisplayType As tDisplayType, Optional ByVal AtText As String = "", Optional ByVal Culture As CultureInfo = Nothing) As String
            Dim c As CultureInfo = If(Culture, CultureInfo.CurrentCulture)
            Dim datePart As String
            Select Case DisplayType
                Case tDisplayType.ToDate
                    Return Value.ToString("d", c)
                Case tDisplayType.WeekdayWithDateAndYear
                    datePart = Value.ToString("dddd d MMMM yyyy", c)
                Case tDisplayType.TimeCalendarPeriod
                    datePart = Value.ToString("d MMMM yyyy", c)
                Case Else
                    datePart = Value.ToString("d", c)
            End Select
            Return datePart & " " & If(String.IsNullOrEmpty(AtText), "", AtText & " ") & GetTimeString(Value)
        End Function

        ''' <summary>Time of day, "HH:mm" (or "HH:mm:ss" WithSeconds) unless a Format is given.</summary>
        Public Shared Function GetTimeString(ByVal Value As Date, Optional ByVal Format As String = "", Optional ByVal WithSeconds As Boolean = False) As String
            If String.IsNullOrEmpty(Format) Then Format = If(WithSeconds, "HH:mm:ss", "HH:mm")
            Return Value.ToString(Format, CultureInfo.InvariantCulture)
        End Function

        Public Shared Function GetFirstDayOfMonth(ByVal Value As Date) As Date
            Return New Date(Value.Year, Value.Month, 1)
        End Function

        Public Shared Function GetLastDayOfMonth(ByVal Value As Date) As Date
            Return New Date(Value.Year, Value.Month, Date.DaysInMonth(Value.Year, Value.Month))
        End Function

        ''' <summary>The standard-text id of the name of Month (1 to 12).</summary>
        Public Shared Function MonthNameTextEnum(ByVal Month As Integer) As TextsStandardEnum.Standard
            If Month < 1 OrElse Month > 12 Then Throw New ArgumentOutOfRangeException("Month")
            Return CType(TextsStandardEnum.Standard.January + Month - 1, TextsStandardEnum.Standard)
        End Function
    End Class
End Namespace
