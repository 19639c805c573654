Public Class DateFunction

   Public Property Name
   Public Delegate Function Calcuation(ByVal d As Date) As Date
   Public Property Formula As Calcuation

End Class


Public Class DateFunctions

   Public Functions As New List(Of DateFunction)

   Sub New()
      Functions.Add(New DateFunction() With {.Name = "Hour", .Formula = Function(d) New Date(d.Year, d.Month, d.Day, d.Hour, 0, 0)})
      Functions.Add(New DateFunction() With {.Name = "Day", .Formula = Function(d) New Date(d.Year, d.Month, d.Day, 0, 0, 0)})
      Functions.Add(New DateFunction() With {.Name = "Month", .Formula = Function(d) New Date(d.Year, d.Month, 1, 0, 0, 0)})
      Functions.Add(New DateFunction() With {.Name = "Year", .Formula = Function(d) New Date(d.Year, 1, 1, 0, 0, 0)})
      Functions.Add(New DateFunction() With {.Name = "Week", .Formula = AddressOf WeekCalc})
   End Sub

   'In order for a 'week' to work correctly it must always begin on sunday ( because
   'of the xRacking code). As a result the week number for every date can not be used
   'instead we use the beginning of the week for each item so that they group
   'together in the analysis grids.
   Public Function WeekCalc(ByVal d As Date) As Date
      ' Weekday with vbSunday gives 1 for Sunday through 7 for Saturday, so stepping back w - 1
      ' days lands on Sunday; Wednesday gives 4, minus 3 days.
      Dim w = Weekday(d, vbSunday)
      ' Time of day is dropped first, so every date in a week maps to Sunday midnight.
      Return (New Date(d.Year, d.Month, d.Day)).Subtract(New TimeSpan(w - 1, 0, 0, 0))
   End Function

End Class
