''' <summary>
''' Holds one server log event as public fields, filled by DeSerialisation.TreatEvent from matching
''' XML children. Fields with no matching element, or that TreatEvent never sets, keep their
''' defaults. Desc1 is Integer although it is parsed as Long.
''' </summary>
Friend Class LogRecord
    Public ID As Long
    Public mDate As DateTime
    Public Trn_Type As Integer
    Public From_Name As String
    Public Desc1 As Integer
    Public Desc2 As String
    Public Desc3 As String
    Public Reader As Long
    Public mInput As Long
    Public Controller As Long
    Public CardHolder As Long
    Public User As Long
    Public Soc As Long
    Public CH_Trans As Boolean
    Public Acknowledged As Boolean
    Public Confirmed As Boolean
    Public tmpStyle As Integer
    Public NoLogHistory As Boolean
    Public EmpPhoto As String
    Public Soc2 As Long
    Public CameraID As Long
    Public isDoorContact As Boolean
    Public isRTX As Boolean
    Public DoorName As String


End Class
