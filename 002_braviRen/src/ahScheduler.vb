' Builds option lists for scheduling choices, each holding ListControlItem pairs of display text
' and value. Occurrence labels come from the GarlanixAdHoc resource file, and the weekday/weekend
' labels are fixed English text. Day and month names come from DateTimeFormatInfo.CurrentInfo, the
' current thread culture, while resource labels follow the UI culture.
Imports System.Globalization

<Serializable()> _
Public Class ahScheduler


#Region "Members"

    Public Shared Function CreateNthOccurrenceList() As IList
        Dim resourceManager As ahResourceManager = New ahResourceManager("GarlanixAdHoc")
        ' Values 0 to 3 are first to fourth and 4 is last; a missing resource key gives an empty
        ' label.
        Return New ArrayList(New ListControlItem() { _
            New ListControlItem(resourceManager.GetResourceObject("first"), 0), _
            New ListControlItem(resourceManager.GetResourceObject("second"), 1), _
            New ListControlItem(resourceManager.GetResourceObject("third"), 2), _
            New ListControlItem(resourceManager.GetResourceObject("fourth"), 3), _
            New ListControlItem(resourceManager.GetResourceObject("last"), 4) _
        })
    End Function

    Public Shared Function CreateWeekDayTypeList() As IList
        Return New ArrayList(New ListControlItem() { _
            New ListControlItem("weekday", 0), _
            New ListControlItem("weekend day", 1) _
        })
    End Function

    ' Return days of week, starting with Sunday
    Public Shared Function DaysOfWeek() As IList
        ' Each value is the DayOfWeek number, from Sunday 0 to Saturday 6.
        Return New ArrayList(New ListControlItem() { _
            CreateDayOfWeekItem(DayOfWeek.Sunday), _
            CreateDayOfWeekItem(DayOfWeek.Monday), _
            CreateDayOfWeekItem(DayOfWeek.Tuesday), _
            CreateDayOfWeekItem(DayOfWeek.Wednesday), _
            CreateDayOfWeekItem(DayOfWeek.Thursday), _
            CreateDayOfWeekItem(DayOfWeek.Friday), _
            CreateDayOfWeekItem(DayOfWeek.Saturday) _
        })
    End Function

    ' Return list of months
    Public Shared Function Months() As IList
        Dim list As ArrayList = New ArrayList()
        Dim month As Integer

        ' Values are month numbers 1 to 12; GetMonthName shifts them onto the zero-based
        ' MonthNames array.
        For month = 1 To 12
            list.Add(New ListControlItem(GetMonthName(month), month))
        Next

        Return list
    End Function

    Private Shared Function CreateDayOfWeekItem(ByVal day As DayOfWeek) As ListControlItem
        Return New ListControlItem(GetDayName(day), CInt(day))
    End Function

    Public Shared Function GetMonthName(ByVal month As Integer) As String
        ' MonthNames has 13 entries, so month 13 returns the thirteenth, which is empty for
        ' 12-month calendars, and 0 or 14 throws IndexOutOfRangeException.
        Return DateTimeFormatInfo.CurrentInfo.MonthNames(month - 1)
    End Function

    Public Shared Function GetDayName(ByVal dayOfWeek As DayOfWeek) As String
        ' DayNames starts with Sunday, matching the DayOfWeek numbering, so the enum value indexes
        ' it directly.
        Return DateTimeFormatInfo.CurrentInfo.DayNames(CInt(dayOfWeek))
    End Function
#End Region

End Class

''' <summary>
''' Plain pair of display text and value, both typed Object, with no behaviour beyond the two
''' properties.
''' </summary>
Public Class ListControlItem
    Private mDisplayMember As Object
    Private mValueMember As Object
    Public Sub New(ByVal displayMember As Object, ByVal valueMember As Object)
        mDisplayMember = displayMember
        mValueMember = valueMember
    End Sub
    Public Property DisplayMember() As Object
        Get
            Return mDisplayMember
        End Get
        Set(ByVal Value As Object)
            mDisplayMember = Value
        End Set
    End Property

    Public Property ValueMember() As Object
        Get
            Return mValueMember
        End Get
        Set(ByVal Value As Object)
            mValueMember = Value
        End Set
    End Property
End Class
