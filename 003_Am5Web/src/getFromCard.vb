Imports System.Web.UI
Imports System.Globalization

#Region " Code de récupération  (en json) des derniers scan de cartes "
''' <summary>
''' Class permettant de s'abonner en ajax aux enregistrements
''' de la table log ay fin de valider l'arrivée des badge
''' </summary>
''' <remarks></remarks>
Public Class getFromCard
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Types numériques
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared numeric() As Type = {GetType(Byte), GetType(Decimal), GetType(Double), GetType(Short), GetType(Integer), _
            GetType(SByte), GetType(Single), GetType(UShort), GetType(UInteger), GetType(ULong)}

    ''' <summary>
    ''' timestamp unix
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared EpochTicks As Long
    ''' <summary>
    ''' EpochTicks holds the tick count of DateTime(1970, 1, 1), which is 621355968000000000.
    ''' </summary>
    Shared Sub New()
        Dim epoch As DateTime = New DateTime(1970, 1, 1)
        EpochTicks = epoch.Ticks
    End Sub

    ''' <summary>
    ''' Traitement de la requête.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Récupération de la date ou le lastLogId de la dernière lecture de badge.
        If Request.Params("q").Equals("lastLogID") Then
            ' Writes the ID of the newest log record, or 0 when there is none or the query fails.
            Response.Write(GetLastLogID())
        ElseIf Request.Params("q").Equals("getLastCardReadings")
            ' Integer.Parse throws when lastLogId is missing or not a whole number.
            Dim lastLogID As Integer = Integer.Parse(Request.Params("lastLogId"))
            Response.Write(GetLastCardReadings(lastLogID))
        End If
    End Sub

    ''' <summary>
    ''' Returns the rows as a JSON array of objects, one property per column.
    ''' </summary>
    Public Function GetLastCardReadings(lastLogID As Integer) As String
        ' Récupère les enregistrement supérieurs à lastLogin dans la table
        
        ' Récupère la datatable
        Dim dt As DataTable = orm.ORM.getFromCard(lastLogID)

        ' Le retourner sous forme json
        Return FromDataTable(dt)
    End Function


    ''' <summary>
    ''' Failures are logged, not thrown, so the caller always gets a number.
    ''' </summary>
    Public Function GetLastLogID() As Integer
        Dim id As Integer = 0
        Try
            Dim lastRecords As Generic.List(Of orm.LogRecord) = orm.LogRecord.SelectLastRecords(1)
            If lastRecords.Count >= 1 Then
                id = CInt(lastRecords(0).ID)
            End If
        Catch ex As Exception
            Log.err(ex, "GetLastLogID (for getFromCard ajax request) failed")
        End Try
        Return id
    End Function

    ''' <summary>
    ''' The prefix puts commas only between rows. Two rows give "[{...},{...}]" and an empty table
    ''' gives "[]".
    ''' </summary>
    Public Shared Function FromDataTable(ByVal dt As DataTable) As String
        Dim prefix As String = ""
        Dim sb As New System.Text.StringBuilder("[")
        For Each row As DataRow In dt.Rows
            sb.Append(prefix)
            sb.Append(FromDataRow(row))
            prefix = ","
        Next row

        sb.Append("]")
        Return sb.ToString()
    End Function

    Public Shared Function FromDataRow(ByVal row As DataRow) As String
        Dim cols As DataColumnCollection = row.Table.Columns
        Dim prefix As String = ""
        Dim sb As New System.Text.StringBuilder("{")
        For n As Integer = 0 To cols.Count - 1
            ' Column names are written as they are, without escaping.
            sb.Append(prefix).Append("""").Append(cols(n).ColumnName).Append(""":").Append(JSONValueFromDataRowObject(row(n), cols(n).DataType))
            prefix = ","
        Next n
        sb.Append("}")
        Return sb.ToString()
    End Function

    Private Shared Function JSONValueFromDataRowObject(ByVal value As Object, ByVal DataType As Type) As String
        If value Is DBNull.Value Then
            Return "null"
        End If
        ' Long is not in the numeric list, so Int64 columns fall through to the last branch and
        ' come out as quoted strings.
        If Array.IndexOf(numeric, DataType) > -1 Then
            ' Numbers are formatted in the invariant culture, with a point as JSON needs.
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End If
        If GetType(Boolean) Is DataType Then
            Return If(CBool(value), "true", "false")
        End If
        If GetType(DateTime) Is DataType Then
            Dim format As DateTimeFormatInfo = DateTimeFormatInfo.CurrentInfo
            ' The text depends on the server culture's short date and time patterns, not on a
            ' fixed format.
            Dim dateTimePattern As String = format.ShortDatePattern & " " & format.ShortTimePattern
            Return """" & (CDate(value)).ToString(dateTimePattern) & """"
        End If
        ' Backslashes are escaped first, so the backslashes added for CR, LF, tabs and quotes are
        ' not doubled.
        Return """" & value.ToString().Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t").Replace("""", "\""") & """"
    End Function
End Class
#End Region
