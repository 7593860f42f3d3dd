Partial Public Class HSPI

    ''' <summary>
    ''' The plug-in's own enumerations. Nested in HSPI so that inside it Enums names these, while
    ''' elsewhere Enums still names HomeSeer's.
    ''' </summary>
    Public Class Enums

        Public Enum eHAI_ALARM_COMMAND
            DISARM = 1
            DAY = 2
            NIGHT = 3
            AWAY = 4
            VACATION = 5
            DAYINSTANT = 6
            NIGHTDELAYED = 7
        End Enum

        Public Enum eZoneTrigger
            NOTSET = 0
            BECOMES = 1
            TROUBLE = 2
            CHANGEFROMTO = 3
        End Enum

        ''' <summary>
        ''' The panel's zone status numbers.
        ''' </summary>
        Public Enum eZoneSensor
            NOTSET = -1
            NOTREADY = 0
            SECURE = 1
            TROUBLE = 2
        End Enum

        Public Enum eSystemZone
            NOTSET = 0
        End Enum

    End Class

End Class
