Namespace Appointments

    Partial Public Class AppointmentItem

        ''' <summary>PR_BNP_RecurrenceType values, as written from the RRULE FREQ (GetRecurPropsFromRRule).</summary>
        Public Enum RecurrenceTypes
            recurDaily = 0
            recurWeekly = 1
            recurMonthly = 2
            recurMonthlyNth = 3
            recurYearly = 5
            recurYearlyNth = 6
        End Enum

        ''' <summary>Kinds of calendar rows (X-MICROSOFT-CDO-INSTTYPE values).</summary>
        Public Enum InstanceTypes
            RecurringInstance = 2
            ModifiedInstance = 3
        End Enum

        ''' <summary>Store message classes of calendar items.</summary>
        Public Enum PR_BNP_MESSAGECLASS_ENUM
            DMP_BNP_MESSAGECLASS_PM_APPOINTMENT = StoreItem.ItemClass.ME_MSG_CLASS_CALENDAR
        End Enum

    End Class

End Namespace
