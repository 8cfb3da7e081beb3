Imports System.Data.OleDb
Imports System.Web
Imports acAPI.API
Namespace orm
Public Class QueueMsg

    Public Shared Function queueMsg(ByVal cmd As String, ByVal msg As String) As Boolean
        ' Adds a row with Status 0, a yyyy-MM-dd HH:mm:ss timestamp and this machine's name.
        ' Single quotes in cmd and msg are doubled.
        Dim sql As String = _
        "INSERT INTO QueueMsgAPI ([DateCreated],[ServerName],[Cmd],[Msg],[Status]) values('" _
            & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") _
            & "','" _
            & My.Computer.Name _
            & "','" _
            & Replace(cmd, "'", "''") _
            & "','" _
            & Replace(msg, "'", "''") _
            & "',0)"
        ' Succeeds only when exactly one row was inserted.
        Return (ORM.nonQuery(sql) = 1)
    End Function

    Public Shared Function executeProcess(ByRef id As Integer) As Boolean
        ' The message XML is built by concatenation; id is an Integer, so no escaping is needed.
        Dim msg As String = "<query><pID>" & id.ToString & "</pID></query>"
        Return queueMsg("ExecuteProcess", msg)
    End Function

    Public Shared Function executeAction(ByRef id As Integer) As Boolean
        Dim msg As String = "<query><pID>" & id.ToString & "</pID></query>"
        Return queueMsg("ExecuteAction", msg)
    End Function

    Public Shared Function setRelayState(ByRef relayID As Integer, ByRef relayState As Integer _
                                         , Optional ByRef delay As Integer = 3) As Boolean
        ' Only the Delay state sends ActivateRelay with the delay value (default 3). Any other
        ' state sends OutputAction with the numeric state, for example relay 5 and state 1 give
        ' <query><OutputID>5</OutputID><Action>1</Action></query>.
        If (relayState = acAPI.API.RelayStates.Delay) Then
            Dim msg As String = "<query><OutputID>" & relayID.ToString & "</OutputID>" _
                & "<Delay>" & delay.ToString & "</Delay></query>"
            Return queueMsg("ActivateRelay", msg)
        Else
            Dim msg As String = "<query><OutputID>" & relayID.ToString & "</OutputID>" _
                & "<Action>" & relayState.ToString & "</Action></query>"
            Return queueMsg("OutputAction", msg)
        End If
    End Function
    Public Shared Function setInputGroupState(ByRef InputGroupID As Integer, ByRef inputGroupState As acAPI.API.InputGroupStates _
                                         , Optional ByRef delay As Integer = 30) As Boolean
        ' Calling ToString on the enum writes the member name, not its number, into
        ' InputGroupMode. The delay defaults to 30.
        Dim msg As String = "<query><InputGroupID>" & InputGroupID.ToString & "</InputGroupID>" _
                & "<InputGroupMode>" & inputGroupState.ToString & "</InputGroupMode><Delay>" & delay.ToString & "</Delay></query>"
        Return queueMsg("ActiveDeactiveInputGroup", msg)
    End Function

End Class
End Namespace
