''' <summary>
''' Plain data record for a user action such as a login or record change: date, numeric EventTypes
''' code, user, workstation, screen, details and database ids.
''' </summary>
Public Class UserEventRecord
    Public EventDate As Date
    Public EventType As EventTypes
    Public UserName As String
    Public WorkStationName As String
    Public RecordScreen As String
    Public RecordDetails As String
    Public db_UserID As Long
    Public db_SocID As Long
    Public db_TableLOG_ID As Long

    Public Enum EventTypes
        NewRecord = 70
        SaveRecord = 71
        DeleteRecord = 72
        Login = 81
        Logout = 82
    End Enum
End Class
