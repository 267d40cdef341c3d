' Defines the reminder kinds as an enum nested inside the partial Reminder class.
Namespace OMEN
Partial Public Class Reminder

    ''' <summary>
    ''' Values run from zero in declaration order, so reordering members shifts their numbers.
    ''' </summary>
    Public Enum ReminderType
        REMIND_ME
        REMIND_USER
        RUN_APPLICATION
        OPEN_WEBSITE
        LOG_OFF_COMPUTER
        SHUT_DOWN_COMPUTER
        REBOOT_COMPUTER
        MEETING
        TASK
        OUTPUT_TASK
        LEAVE
        OTHER_CALENDAR
    End Enum

End Class
End Namespace
