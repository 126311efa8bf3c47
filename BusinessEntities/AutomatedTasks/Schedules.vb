Namespace AutomatedTasks
    ''' <summary>
    ''' A schedule of an automated task, stored DataContract-serialized in
    ''' AutomatedTaskPerCompany.ScheduleDefinitionXml.
    ''' </summary>
    <DataContract>
    Public MustInherit Class ScheduleBase
        <DataMember> Public Property ScheduleType As ScheduleTypeEnum
        <DataMember> Public Property HourOccurrence As Integer
        <DataMember> Public Property MinuteOccurrence As Integer

        Public Overridable Function GetScheduleDescription() As String
            Throw New NotImplementedException()
        End Function

        Public Overridable Function CanCalculateNextRunDate(task As AutomatedTaskPerCompanyDto) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Overridable Function GetNextOccurrence(start As Date, current As Date) As Date
            Throw New NotImplementedException()
        End Function
    End Class

    <DataContract>
    Public Class ScheduleDaily
        Inherits ScheduleBase
        <DataMember> Public Property SpecificDays As List(Of DaysOfWeekEnum)
        <DataMember> Public Property Frequency As Integer?
    End Class

    <DataContract>
    Public Class ScheduleWeekly
        Inherits ScheduleBase
        <DataMember> Public Property Frequency As Integer
        <DataMember> Public Property SpecificDay As DaysOfWeekEnum
    End Class

    <DataContract>
    Public Class ScheduleMonthly
        Inherits ScheduleBase
        <DataMember> Public Property Day As Integer
        <DataMember> Public Property SpecificMonths As List(Of MonthsEnum)
    End Class

    <DataContract>
    Public Class ScheduleInterval
        Inherits ScheduleBase
        <DataMember> Public Property Interval As Integer
        <DataMember> Public Property IntervalType As Integer
    End Class
End Namespace
