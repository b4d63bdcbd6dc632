''' <summary>
''' Enumerations for a tracking-file state with fixed codes and for recurrence settings: end type,
''' frequency, daily and monthly choices, nth occurrence and days.
''' </summary>
Public Enum rdUserTrackingFileState
    Ok = 0
    NewFile = 1
    BrokenFile = 2
End Enum
Public Enum EndType
    None
    EndDate
End Enum

Public Enum RecurrenceChoice
    Once
    Daily
    Weekly
    Monthly
    Never
End Enum

Public Enum DailyChoice
    EveryNthDay
    EveryWeekday
End Enum

Public Enum WeekDayType
    WeekDay
    WeekendDay
End Enum

Public Enum MonthlyChoice
    Day
    DayOfWeek
    WeekDay
End Enum

Public Enum NthOccurrence
    First
    Second
    Third
    Fourth
    Last
End Enum

''' <summary>
''' Each day is a distinct power of two, so days combine with Or: Monday Or Wednesday gives 10.
''' </summary>
Public Enum DaysOfTheWeek As Short
    Sunday = 1
    Monday = 2
    Tuesday = 4
    Wednesday = 8
    Thursday = 16
    Friday = 32
    Saturday = 64
End Enum
