''' <summary>
''' Holds one access event as plain public fields with no logic: the time, event type, reader name,
''' transaction code, cardholder name and photo file name, one flag per denial reason, escort flags,
''' and Long db_ ids for reader, controller, cardholder, camera and log row. EventTypes fixes
''' explicit codes, so an integer cast to it names a member only for 1–4 or 61–63.
''' </summary>
Public Class AccessEventRecord
    Public EventDate As DateTime
    Public EventType As EventTypes
    Public ReaderName As String
    Public TransactionCode As Integer
    Public CardHolderName As String
    Public CardHolderPhotoFileName As String
    Public Denied_WrongFinger As Boolean
    Public Denied_WrongKeypadCode As Boolean
    Public Denied_FullorLock As Boolean
    Public Denied_Time As Boolean
    Public Denied_APB As Boolean
    Public Denied_ReaderNotAllowed As Boolean
    Public Denied_SiteCode As Boolean
    Public Denied_InhibitedCardholder As Boolean
    Public Denied_AccessGroup As Boolean
    Public isEscort As Boolean
    Public Denied_EscortTimeout As Boolean
    Public Denied_EscortNotAuthorized As Boolean
    Public db_ReaderID As Long
    Public db_ControllerID As Long
    Public db_CardHolderID As Long
    Public db_ReaderSocID As Long
    Public db_CardHolderSocID As Long
    Public db_CameraID As Long
    Public db_TableLOG_ID As Long

    Public Enum EventTypes
        AccessGranted = 1
        AccessGrantedwithDuressCode = 2
        AccessDenied = 3
        AccessDeniedTooMuchTrials = 4
        UnknownBadge = 61
        UnknownbadgeTooMuchTrials = 62
        NonAllocatedBadge = 63
    End Enum
End Class
