' Lists the twelve reminder kinds, numbered 0 through 11 with no gaps.
Namespace OMDB.DTO

Public Enum ReminderType
    REMIND_ME = 0
    REMIND_USER = 1
    RUN_APPLICATION = 2
    OPEN_WEBSITE = 3
    LOG_OFF_COMPUTER = 4
    SHUT_DOWN_COMPUTER = 5
    REBOOT_COMPUTER = 6
    MEETING = 7
    TASK = 8
    OUTPUT_TASK = 9
    LEAVE = 10
    OTHER_CALENDAR = 11
End Enum

End Namespace
