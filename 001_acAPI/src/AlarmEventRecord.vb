''' <summary>
''' Holds one alarm event as plain public fields: time, type, input and door names, flags for bus 2,
''' door contact and RTX, and Long db_ ids. EventTypes values are explicit and not in declaration
''' order: a delayed start is 9, an immediate start 10.
''' </summary>
Public Class AlarmEventRecord
    Public EventDate As DateTime
    Public EventType As EventTypes
    Public InputName As String
    Public isFromBus2 As Boolean
    Public isDoorContact As Boolean
    Public isRTX As Boolean
    Public DoorName As String
    Public db_InputID As Long
    Public db_ControllerID As Long
    Public db_SocID As Long
    Public db_CameraID As Long
    Public db_TableLOG_ID As Long

    Public Enum EventTypes
        StartOfAlarm_Immediate = 10 'EventType = 10 if it is an immediate alarm
        StartOfAlarm_Delayed = 9 'EventType = 9 if the alarm is delayed
        EndOfAlarm = 11 'EventType = 11
        LineShort = 12
        LineCut = 13
        Status1_AnalogInput = 14
        Status2_AnalogInput = 15
        Status3_AnalogInput = 16
        Status4_AnalogInput = 17
    End Enum
End Class
