''' <summary>
''' スキーマ：Schedule
''' </summary>
Public Class ScheduleInfo

    ''' <summary>
    ''' Plain holder with no logic: numbers are Long, while days, times and most descriptive fields
    ''' stay raw strings, so this class checks no format.
    ''' </summary>
    Public Property CustNo As Long
    Public Property RuleNo As Long
    Public Property ScheduleNo As Long
    Public Property ScheduleName As String
    Public Property ScheduledDay As String
    Public Property CorrespondenceDay As String
    Public Property SpecificationTime As String
    Public Property ActionNo As Long
    Public Property Memo As String
    ''' <summary>
    ''' Active is False on a new instance until it is set.
    ''' </summary>
    Public Property Active As Boolean
    Public Property Requirements As String
    Public Property ContentsUtterance As String
    Public Property CorrespondenceSchedule As String
    Public Property ContentsTransmittingHousing As String
    Public Property ScheduleRank As String
    Public Property FinishingNotice As String

End Class
