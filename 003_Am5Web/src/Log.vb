Imports System.IO
Imports System.Web

''' <summary>
''' A single shared log file for the whole application. Messages sent before a successful init are
''' dropped without error.
''' </summary>
Public Class Log
    Private filename As String
    Private out As StreamWriter
    Private fileout As FileStream
    Private Shared instance As Log
    Public Shared Sub init(ByVal filename As String)
        ' Closes any previous writer first, so calling init again releases the old file.
        Finalize()
        instance = New Log(filename)
    End Sub
    Public Shared ReadOnly Property inited As Boolean
        Get
            ' False when the constructor could not open the file, since that failure is swallowed.
            Return Not (instance Is Nothing OrElse instance.out Is Nothing)
        End Get
    End Property
    Public Shared Sub Finalize()
        If (instance IsNot Nothing) AndAlso (instance.out IsNot Nothing) Then
            instance.out.Close()
        End If
    End Sub
    Private Sub New(ByVal filename As String)
        Me.filename = filename
        Try
            ' OpenOrCreate keeps existing content but starts at position 0, which is why debug
            ' seeks to the end before each write. FileShare.ReadWrite lets other processes open
            ' the file at the same time.
            fileout = IO.File.Open(filename, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
            out = New StreamWriter(fileout)
            ' AutoFlush pushes each line to the stream at once, so the next seek to the end sees
            ' it.
            out.AutoFlush = True ' Tous les affichages dans le out sont systématiquement forcés dans le fichier.
        Catch ex As Exception
            ' pas de log
        End Try
    End Sub
    ''' <summary>
    ''' Logging d'un message d'erreur.
    ''' </summary>
    ''' <param name="ex">Objet exception contenant les informations sur l'erreur</param>
    ''' <param name="userMsg">Message d'erreur pour l'utilisateur final</param>
    Public Shared Sub err(ByVal ex As Exception, ByVal userMsg As String)
        Dim msg As String = ""
        If ex IsNot Nothing Then
            ' Nom de l'exception + message
            msg = ex.GetType.Name & " : " & ex.Message

            ' Inner exception (plus précise)
            If ex.InnerException IsNot Nothing Then
                msg &= vbCrLf & "(Inner Exception : " & ex.InnerException.GetType.Name & " : " & ex.InnerException.Message & ")"
            End If

            ' Si c'est une exception OleDb, on affiche aussi la dernière requete SQL exécutée par l'orm
            If TypeOf (ex) Is Data.OleDb.OleDbException Then
                ' Added only for OleDb errors.
                msg &= vbCrLf & "Last SQL command: " & orm.ORM.lastSQL
            End If
        End If

        debug("Error : " & userMsg, msg)
    End Sub

    Public Shared Sub debug(ByVal msg As String, Optional ByVal debugMsg As String = "")
        Dim ctxUser As String = "-"
        Dim ctxPage As String = "-"


        ' Récupération du user connecté (si possible)
        Dim ctx As HttpContext = HttpContext.Current
        If ctx IsNot Nothing Then

            ' Récupération du user connecté (si système sessions mis en place + si session existe + si on trouve une trace d'un user authentifié dans la sesssion...)
            Dim session As System.Web.SessionState.HttpSessionState = ctx.Session
            If session IsNot Nothing AndAlso session("user") IsNot Nothing Then
                ctxUser = session("user").Name
            End If

            ' Récupération des informations de la requete (si demandée).
            ' Les informations de requete sont dispos uniquement dans un context de process web (et nottament pas dans un thread séparé)
            Try
                ' Request throws when there is no live request, for example outside a page
                ' request, so the catch keeps the "-" default.
                If ctx.Request IsNot Nothing Then
                    ctxPage = ctx.Request.FilePath
                End If

            Catch ex As Exception
            End Try
        End If

        ' Préparation du pseudo header permettant d'identifier le contexte du debug
        Dim n As DateTime = DateTime.Now
        Dim t As String = n.ToString(" dd MM yyyy HH:mm:ss ")
        Dim threadId As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId

        ' Layout is threadId[user dd MM yyyy HH:mm:ss page] msg, for example "7[- <time>
        ' /get.aspx] Error : ...".
        Dim final As String = threadId.ToString & "[" & ctxUser & t & ctxPage & "] " & msg
        If debugMsg <> "" Then
            final &= vbCrLf & "Reason: " & debugMsg
        End If

        ' Envoi du message sur le out s'il est initialisé ou ignore silencieusement.
        If instance Is Nothing OrElse instance.out Is Nothing Then Exit Sub
        ' Moves to the current end, so lines are appended and nothing already written is
        ' overwritten. One thread at a time seeks and writes, so lines of concurrent requests
        ' stay whole.
        SyncLock instance
            instance.fileout.Seek(0, SeekOrigin.End)
            instance.out.WriteLine(final)
        End SyncLock
    End Sub
End Class
