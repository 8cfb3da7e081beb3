''' <summary>
''' Plain data record for a technical event: its date, its kind as a fixed numeric code from
''' EventTypes, the controller and reader names, and the database ids linked to it.
''' </summary>
Public Class TechnicalEventRecord
    Public EventDate As Date
    Public EventType As EventTypes
    Public ControllerName As String
    Public ReaderName As String
    Public db_ReaderID As Long
    Public db_ControllerID As Long
    Public db_SocID As Long
    Public db_TableLOG_ID As Long

    Public Enum EventTypes
        TableError = 22
        LowBattery = 23
        PowerDown = 24
        PowerUp = 25
        SatelliteAlarm = 33
        PowerSupplyFailure = 26
        PowerSupplyOK = 27
        BoxOpened = 28
        BoxClosed = 29
        ReaderDisconnected = 34
        ReaderConnected = 35
    End Enum
End Class
