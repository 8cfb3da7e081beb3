Namespace orm
Public Class BaseItem
    ''' <summary>
    ''' Defaults to False; nothing in BaseItem reads or changes it.
    ''' </summary>
    Public isNew As Boolean = False

    ''' <summary>
    ''' Being Protected, this constructor is only reachable from derived types; their own public
    ''' parameterless constructors satisfy the As New constraint on SelectOne and SelectMany.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Turns DBNull.Value into Nothing and passes every other value through unchanged.
    ''' </summary>
    Protected Function noDBNull(ByRef o As Object) As Object
        If (o Is DBNull.Value) Then
            Return Nothing
        Else
            Return o
        End If
    End Function

    ''' <summary>
    ''' These forward to ORM so that derived types can run mapped queries without referring to ORM
    ''' directly.
    ''' </summary>
    Protected Shared Function SelectOne(Of t As New)(ByRef sql As String) As t
        Return ORM.SelectOne(Of t)(sql)
    End Function
    Protected Shared Function SelectMany(Of t As New)(ByRef sql As String) As List(Of t)
        Return ORM.SelectMany(Of t)(sql)
    End Function

    Friend Shared Function getDataTable(ByRef sql As String) As DataTable
        Return ORM.getDataTable(sql)
    End Function

End Class
End Namespace
