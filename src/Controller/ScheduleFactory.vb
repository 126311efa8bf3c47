' Builds daily, weekly, monthly and interval schedule objects and converts them to and from XML
' text through ACT3Serializer. Reading XML goes one of two ways: a type resolved at run time from
' an assembly name and class name, or one of four typed factories. Each typed factory fills an
' object with defaults and swaps it for the deserialized one when the XML is non-empty and parses.
' Writing XML picks the concrete type either from a schedule type ID or from the overload that
' matches the argument's declared class. The blank-schedule path uses the typed factories with an
' empty string to get their default objects. All members are Shared and keep no state between
' calls.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities.AutomatedTasks

Namespace Controller
Public Class ScheduleFactory

    Public Shared Function CreateScheduleInstance(ByVal pScheduleDefinitionXml As String, ByVal pClassName As String, ByVal pAssemblyName As String) As BusinessEntities.AutomatedTasks.ScheduleBase

        Dim lReturn As BusinessEntities.AutomatedTasks.ScheduleBase = Nothing
        ' Assembly.Load treats pAssemblyName as the assembly's display name and throws if that
        ' assembly cannot be loaded.
        Dim lAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(pAssemblyName)
        ' The full type name is built as assembly name plus "." plus class name, so lookup only
        ' succeeds when the class's namespace equals the assembly name. For example, assembly
        ' "Acme.Tasks" and class "ScheduleDaily" give "Acme.Tasks.ScheduleDaily". Assembly.GetType
        ' returns Nothing when no type has that name.
        Dim lType As System.Type = lAssembly.GetType(pAssemblyName & "." & pClassName)
        ' There is no Try block and no default object here, unlike the typed factories, so
        ' deserialization errors reach the caller. CType throws if the result is not a
        ' ScheduleBase.
        lReturn = CType(ACT3Serializer.DeserializeDataContract(pScheduleDefinitionXml, lType), BusinessEntities.AutomatedTasks.ScheduleBase)
        Return lReturn

    End Function

    ''' <summary>
    ''' Returns the XML of a default schedule for the given type ID. An ID that matches none of the
    ''' four enum values skips every Case and returns String.Empty.
    ''' </summary>
    Public Shared Function CreateSerializedBlankScheduleInstance(ByVal pScheduleTypeID As Long) As String

        Dim lReturn As String = String.Empty
        Try
            Select Case pScheduleTypeID
                Case BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Daily ' Daily
                    ' Passing String.Empty makes the factory skip deserialization and return its
                    ' default-filled object, so the XML describes a daily schedule at 06:00.
                    lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleDaily)(CreateScheduleDailyInstance(String.Empty))
                Case BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Weekly ' Weekly
                    lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleWeekly)(CreateScheduleWeeklyInstance(String.Empty))
                Case BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Monthly ' Monthly
                    lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleMonthly)(CreateScheduleMonthlyInstance(String.Empty))
                Case BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Interval ' Interval
                    lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleInterval)(CreateScheduleIntervalInstance(String.Empty))
            End Select
        Catch ex As Exception
            Throw ex
        End Try
        Return lReturn
    End Function

    ''' <summary>
    ''' Same dispatch as the blank version, but it serializes the caller's object. The type ID alone
    ''' chooses the serializer's type argument, so the caller must pass the ID that matches the
    ''' object's concrete class. An unmatched ID returns String.Empty.
    ''' </summary>
    Public Shared Function CreateSerializedScheduleInstance(ByVal pScheduleTypeID As Long, ByVal nScheduleBase As BusinessEntities.AutomatedTasks.ScheduleBase) As String

        Dim lReturn As String = String.Empty
        Try
            Select Case pScheduleTypeID
                Case BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Daily ' Daily
                    lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleDaily)(nScheduleBase)
                Case BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Weekly ' Weekly
                    lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleWeekly)(nScheduleBase)
                Case BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Monthly ' Monthly
                    lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleMonthly)(nScheduleBase)
                Case BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Interval ' Interval
                    lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleInterval)(nScheduleBase)
            End Select
        Catch ex As Exception
            Throw ex
        End Try
        Return lReturn
    End Function

    ''' <summary>
    ''' This overload and the three that follow it choose the serializer type from the argument's
    ''' declared class, so no type ID is needed. A variable declared as ScheduleBase should go
    ''' through the ID-based overload.
    ''' </summary>
    Public Shared Function CreateSerializedScheduleInstance(ByVal nSchedule As BusinessEntities.AutomatedTasks.ScheduleDaily) As String
        Dim lReturn As String = String.Empty
        Try
            lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleDaily)(nSchedule)
        Catch ex As Exception
            Throw ex
        End Try
        Return lReturn
    End Function

    Public Shared Function CreateSerializedScheduleInstance(ByVal nSchedule As BusinessEntities.AutomatedTasks.ScheduleWeekly) As String
        Dim lReturn As String = String.Empty
        Try
            lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleWeekly)(nSchedule)
        Catch ex As Exception
            Throw ex
        End Try
        Return lReturn
    End Function

    Public Shared Function CreateSerializedScheduleInstance(ByVal nSchedule As BusinessEntities.AutomatedTasks.ScheduleMonthly) As String
        Dim lReturn As String = String.Empty
        Try
            lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleMonthly)(nSchedule)
        Catch ex As Exception
            Throw ex
        End Try
        Return lReturn
    End Function

    Public Shared Function CreateSerializedScheduleInstance(ByVal nSchedule As BusinessEntities.AutomatedTasks.ScheduleInterval) As String
        Dim lReturn As String = String.Empty
        Try
            lReturn = ACT3Serializer.SerializeObject(Of BusinessEntities.AutomatedTasks.ScheduleInterval)(nSchedule)
        Catch ex As Exception
            Throw ex
        End Try
        Return lReturn
    End Function

    ''' <summary>
    ''' Defaults are no specific days, Frequency set to Nothing and an occurrence time of 06:00. A
    ''' successfully parsed object replaces these defaults as a whole; the factory does not merge
    ''' them field by field.
    ''' </summary>
    Public Shared Function CreateScheduleDailyInstance(ByVal pScheduleDefinitionXml As String) As BusinessEntities.AutomatedTasks.ScheduleDaily
        Dim nScheduleDaily As New BusinessEntities.AutomatedTasks.ScheduleDaily
        Dim lReturn As BusinessEntities.AutomatedTasks.ScheduleDaily = Nothing
        With nScheduleDaily
            .SpecificDays = New List(Of DaysOfWeekEnum)
            .Frequency = Nothing
            .HourOccurrence = 6
            .MinuteOccurrence = 0
            .ScheduleType = BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Daily
        End With

        Try
            ' Null and empty strings both skip parsing, which is how the blank-schedule path gets
            ' the defaults.
            If Not String.IsNullOrEmpty(pScheduleDefinitionXml) Then
                lReturn = CType(ACT3Serializer.DeserializeDataContract(pScheduleDefinitionXml, GetType(BusinessEntities.AutomatedTasks.ScheduleDaily)), BusinessEntities.AutomatedTasks.ScheduleDaily)
            End If
        Catch
        End Try
        ' This also covers a deserializer that returns Nothing without throwing, so the method
        ' never returns Nothing.
        If lReturn Is Nothing Then lReturn = nScheduleDaily
        Return lReturn
    End Function

    ''' <summary>
    ''' Weekly defaults are Frequency 1, SpecificDay AllDays and 06:00. Parsing and fallback work
    ''' exactly as in the daily factory.
    ''' </summary>
    Public Shared Function CreateScheduleWeeklyInstance(ByVal pScheduleDefinitionXml As String) As BusinessEntities.AutomatedTasks.ScheduleWeekly
        Dim nScheduleWeekly As New BusinessEntities.AutomatedTasks.ScheduleWeekly
        Dim lReturn As BusinessEntities.AutomatedTasks.ScheduleWeekly = Nothing
        With nScheduleWeekly
            .Frequency = 1
            .SpecificDay = DaysOfWeekEnum.AllDays
            .HourOccurrence = 6
            .MinuteOccurrence = 0
            .ScheduleType = BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Weekly
        End With

        Try
            If Not String.IsNullOrEmpty(pScheduleDefinitionXml) Then
                lReturn = CType(ACT3Serializer.DeserializeDataContract(pScheduleDefinitionXml, GetType(BusinessEntities.AutomatedTasks.ScheduleWeekly)), BusinessEntities.AutomatedTasks.ScheduleWeekly)
            End If
        Catch
        End Try
        ' The defaults are used whenever the XML was empty, failed to parse or produced Nothing.
        If lReturn Is Nothing Then lReturn = nScheduleWeekly
        Return lReturn
    End Function

    ''' <summary>
    ''' Monthly defaults are day 1 of every month at 06:00. Parsing and fallback work as in the
    ''' other factories.
    ''' </summary>
    Public Shared Function CreateScheduleMonthlyInstance(ByVal pScheduleDefinitionXml As String) As BusinessEntities.AutomatedTasks.ScheduleMonthly
        Dim nScheduleMonthly As New BusinessEntities.AutomatedTasks.ScheduleMonthly
        Dim lReturn As BusinessEntities.AutomatedTasks.ScheduleMonthly = Nothing
        With nScheduleMonthly

            .Day = 1
            ' The list holds all twelve MonthsEnum members, so by default no month is excluded.
            .SpecificMonths = New List(Of MonthsEnum) From {MonthsEnum.January, MonthsEnum.Febryary, MonthsEnum.April, MonthsEnum.March, MonthsEnum.May, MonthsEnum.June, MonthsEnum.July, MonthsEnum.August, MonthsEnum.September, MonthsEnum.October, MonthsEnum.November, MonthsEnum.December}

            .HourOccurrence = 6
            .MinuteOccurrence = 0
            .ScheduleType = BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Monthly
        End With
        Try
            If Not String.IsNullOrEmpty(pScheduleDefinitionXml) Then
                lReturn = CType(ACT3Serializer.DeserializeDataContract(pScheduleDefinitionXml, GetType(BusinessEntities.AutomatedTasks.ScheduleMonthly)), BusinessEntities.AutomatedTasks.ScheduleMonthly)
            End If
        Catch
        End Try
        If lReturn Is Nothing Then lReturn = nScheduleMonthly
        Return lReturn
    End Function

    ''' <summary>
    ''' Interval defaults are Interval 1, IntervalType 2 and an occurrence time of 00:00. Parsing
    ''' and fallback work as in the other factories.
    ''' </summary>
    Public Shared Function CreateScheduleIntervalInstance(ByVal pScheduleDefinitionXml As String) As BusinessEntities.AutomatedTasks.ScheduleInterval
        Dim nScheduleInterval As New BusinessEntities.AutomatedTasks.ScheduleInterval
        Dim lReturn As BusinessEntities.AutomatedTasks.ScheduleInterval = Nothing
        With nScheduleInterval
            .Interval = 1
            .IntervalType = 2
            .HourOccurrence = 0
            .MinuteOccurrence = 0
            .ScheduleType = BusinessEntities.AutomatedTasks.ScheduleTypeEnum.Interval
        End With

        Try
            If Not String.IsNullOrEmpty(pScheduleDefinitionXml) Then
                lReturn = CType(ACT3Serializer.DeserializeDataContract(pScheduleDefinitionXml, GetType(BusinessEntities.AutomatedTasks.ScheduleInterval)), BusinessEntities.AutomatedTasks.ScheduleInterval)
            End If
        Catch
        End Try
        ' As in the other factories, this fallback means callers always receive a usable
        ' ScheduleInterval, even when the XML was empty or invalid.
        If lReturn Is Nothing Then lReturn = nScheduleInterval
        Return lReturn
    End Function

End Class
End Namespace
