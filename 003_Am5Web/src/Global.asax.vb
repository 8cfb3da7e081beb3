Imports System.Web
Imports System.Web.Security
Imports System.Web.SessionState
Imports Am5Web.orm
Imports System.IO

Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' A l'ouverture de l'application
        Dim t As Version
        Dim v As String

        ' Counts signed-in sessions. Authenticate adds one, and a fresh login in the same session
        ' or Session_End takes one away.
        Application("user_count") = 0 ' index d'originie des utilisateurs connectés = 0

        t = My.Application.Info.Version
        ' Version 1.2.10.x gives "v1.2.10", while 1.3.0.x gives "v1.3" because a zero build is
        ' dropped.
        v = "v" & t.Major.ToString & "." & t.Minor.ToString
        ' We Can't compare application version strings to database versions (v1.2.10 is less than v1.2.9 when doing a string comparison)
        ' Since we are sure that the second database will always be after a release.... we don't want the second level version for the application
        If t.Build <> -1 AndAlso t.Build <> 0 Then
            v = v & "." & t.Build.ToString
        End If
        Application("version") = v

        Log.init(Server.MapPath(logFile))
        Log.debug("application starting " & v)
    End Sub


    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' A l'ouverture d'une session

        If Not Log.inited Then
            Log.init(Server.MapPath(logFile))
        End If
        Log.debug("Session " & Session.SessionID.ToString & " starting")

        Log.debug("User-Agent: " & Request.Headers.Item("User-Agent"))

        doInitialChecks()
        checkAuth()
    End Sub

    Public Sub setError(ByVal ex As Exception, ByVal userMsg As String)
        Dim sess As HttpSessionState

        sess = Context.Session
        ' amelioration possible en cas de succession immediate d'erreurs 
        ' ne conserver que la premiere et avoir un identifiant de session 
        If sess IsNot Nothing AndAlso Session("error_msg") = "" Then
            Session("error_msg") = userMsg
            ' Points the error page at this instance's dated debug log.
            Session("error_msg2") = "Check " + logFile + " for more detailed information about the error."
            Response.Redirect("~/Error.aspx")
        End If
        Log.err(ex, userMsg)
    End Sub

    Public Sub addWarning(ByVal ex As Exception, ByVal err As String, Optional ByVal showWarningOnLoginPage As Boolean = True)
        ' With showWarningOnLoginPage False the warning reaches only the debug log.
        Log.debug("Warning: " & err & If(ex IsNot Nothing, ": " & ex.Message, Nothing))

        If showWarningOnLoginPage Then
            ' Notifier un utilisation de l'erreur
            If Session("warn_list") Is Nothing Then
                Session("warn_list") = New Generic.List(Of String)
            End If
            CType(Session("warn_list"), Generic.List(Of String)).Add(err)
        End If
    End Sub

    ' initial checks done at startup.
    ' Check if database is ok and load some properties.
    Private Sub doInitialChecks()
        ' -- just checking that the app is running is not enough on a mutiuser
        'if checking is too frequent, the client workstation assume it's not 
        'running while it is for a heavy datatransfert (downloading of all 
        'users and cards for example). Table locking can occur a lot sooner.
        ' -- Instead, we check that record modifications are done roughly every 5 
        'minutes 
        Session("app_name") = "Access control"
        ' Keeps the mapped path so storeUserPrefs can read it from the session instead of mapping
        ' it again.
        Session(usersConfigFile) = Server.MapPath(usersConfigFile)
        Dim ini As New INIFile
        Dim dataFile As String = "~/config/data.udl", AccessFile As String = "~/config/param.udl"
        Dim trans As New Translation("", Session("app_name"))
        Session("Translation") = trans

        Try
            ' load database 
            ini.LoadFile(Server.MapPath(AccessFile))
            ' This provider serves only the translation connection, so a missing key only warns
            ' and the translation connection string stays unset.
            Dim provider As String = ini.GetValue("oledb", "Provider")
            If provider Is Nothing Then
                addWarning(New Exception("No entry for 'Provider' key in [oledb] section in file " & dataFile), "Translation is not available")
                Exit Try
            End If
            trans.connectionString = "Provider=" & provider
        Catch ex As Exception
            addWarning(ex, "Translation is not available")
        End Try

        ' load web config
        Try
            ini.LoadFile(Server.MapPath(configFile))
        Catch ex2 As Exception
            ' If config.ini can't be read, every loadSetting below falls back to its default and
            ' adds a warning.
            addWarning(ex2, trans.tr("no_config_file", "Config file is not available, using defaults instead", "Web"))
        End Try

        ''''''''''''''''''' config.ini settings ''''''''''''''''''' 
        loadSetting(ini, "data", "portraits_website")
        ' loadSetting copies each value into Session under its key name; log_count and
        ' runtimeCheckInterval are read back from there later.
        loadSetting(ini, "application", "log_count", "20")
        ' defaulting filter timeout to 1s, to be compatible with a bug popped up by
        ' mixing a http catch and a textchange event on textboxes
        loadSetting(ini, "application", "filterTimeout", "1000")

        Dim df As System.Globalization.DateTimeFormatInfo = System.Globalization.DateTimeFormatInfo.CurrentInfo
        Dim date_format As String = df.ShortDatePattern & " " & df.ShortTimePattern
        ' Defaults to the server culture's short date plus short time, and a missing key is not
        ' shown as a login warning.
        loadSetting(ini, "application", "date_format", date_format, False)
        ' override our ORM defaults (user-configurable)
        orm.ORM.sql_date_format = loadSetting(ini, "data", "sql_date_format", orm.ORM.sql_date_format)
        orm.ORM.mdb_date_format = loadSetting(ini, "data", "mdb_date_format", orm.ORM.mdb_date_format)

        loadSetting(ini, "application", "runtimeCheckInterval", "5")
        ' Only the exact text "1" turns a flag on. These flags are Shared, so the latest session
        ' start sets them for the whole application.
        DEBUG_TRANSLATION_CACHE = IIf(loadSetting(ini, "application", "DEBUG_TRANSLATION_CACHE", "0", False) = "1", True, False)
        DEBUG_TIMING = IIf(loadSetting(ini, "application", "DEBUG_TIMING", "0", False) = "1", True, False)
        DEBUG_SQL = IIf(loadSetting(ini, "application", "DEBUG_SQL", "0", False) = "1", True, False)

        ''''''''''''''''''' data.udl settings ''''''''''''''''''' 
        Try
            ' load database string into ORM and check connection
            ini.LoadFile(Server.MapPath(dataFile))
            ' Reuses the same INIFile, now loaded with data.udl.
            Dim provider As String = ini.GetValue("oledb", "Provider")
            If provider Is Nothing Then
                setError(New Exception(trans.tr("no_key", "No entry for 'Provider' key in [oledb] section", "Web")), String.Format(trans.tr("conn_str_not_found", "Can't find the connection string in file {0}", "Web"), dataFile))
                Exit Try
            End If

            ' The nested tries tell apart a bad connection string, an unreachable database, and a
            ' database with no log records, which is reported as the service not running.
            Try
                orm.ORM.ConnectionString = "Provider=" & provider
                orm.ORM.isConnectionReady()
                Try
                    orm.ORM.scalar("SELECT TOP 1 * FROM [user]")
                    Try
                        orm.LogRecord.SelectLastRecords(1)
                        ' Connection was working fine and there are log records, so app is running; do nothing.
                    Catch ex2 As Exception
                        Dim msg As String = String.Format(trans.tr("app_not_running", "{0} is not running.<br /> Please start {0} and restart application", "Web"), Session("app_name"))
                        setError(ex2, msg)
                    End Try
                Catch ex2 As Exception
                    setError(ex2, String.Format(trans.tr("cant_connect", "Could not connect to database specified in {0}", "Web"), dataFile))
                End Try
            Catch ex2 As Exception
                setError(ex2, "Incorrect connection string in file " & dataFile)
            End Try

        Catch fnf As FileNotFoundException
            ' Only a missing file is caught here; other load failures propagate out of
            ' Session_Start.
            setError(fnf, "File not found : " & dataFile)
        End Try

        ' Translated only after the checks above, so their messages use the untranslated name.
        Session("app_name") = trans.tr("Nam", Session("app_name"), "Web")

        checkAccessControlIsRunning()

        Try
            ' Reloaded on every session start. A value of -1 means no limit, as authenticate
            ' checks.
            Application("max_users") = orm.ORM.getMaxUsers
        Catch ex As Exception
            addWarning(ex, trans.tr("cannot_load_max_users", "Could not load max users from database ; defaulting to 3", "Web"))
            Application("max_users") = 3
        End Try
        If Application("max_users") <> -1 AndAlso Application("user_count") >= Application("max_users") Then
            addWarning(Nothing, trans.tr("max_users_limit_reached", "Cannot log in ; Maximum users limit reached", "Web"))
        End If
    End Sub

    Private Sub checkAccessControlIsRunning()
        If Not orm.ORM.isConnectionReady(True) Then
            Return
        End If

        Dim running As Integer
        Dim d As DateTime
        ' Reads the PC row with wsType=1; isRunning must be 1 and RunTimeDate recent.
        Dim h As Hashtable = orm.ORM.SelectOne(Of Hashtable)("SELECT * FROM PC WHERE wsType=1")
        running = CInt(h("isRunning"))

        Dim lastRunTime As DateTime = CDate(h("RunTimeDate"))
        Dim runtimeCheckInterval As Integer
        ' An unparsable interval leaves 0, so any RunTimeDate earlier than now counts as crashed.
        ' With 5, a check at 10:00 flags times before 9:55.
        Integer.TryParse(Session("runtimeCheckInterval"), runtimeCheckInterval)
        ' comparer à une valeure lue dans config 
        d = DateTime.Now.AddMinutes(-runtimeCheckInterval)

        Dim tra As Translation = Session("Translation")
        If running <> 1 Then
            Dim str As String = String.Format(tra.tr("{0} is not running", "Web"), Session("app_name"))
            addWarning(Nothing, str)
        ElseIf lastRunTime.CompareTo(d) < 0 Then
            Dim str As String = String.Format(tra.tr("{0} has crashed", "Web"), Session("app_name"))
            addWarning(Nothing, str)
        End If
    End Sub

    Private Function loadSetting(ByRef ini As INIFile, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As String = Nothing, Optional ByVal showWarningOnLoginPage As Boolean = True) As String
        Dim str As String = ini.GetValue(section, key)

        ' An empty value is treated the same as a missing one.
        If str Is Nothing OrElse str.Equals("") Then
            addWarning(Nothing, "In section [" & section & "], " & key & " is not defined in config file ; using """ & defaultValue & """", showWarningOnLoginPage)
            str = defaultValue
        End If
        Session(key) = str
        Return str
    End Function

    ' check if a user is connected
    Private Sub checkAuth()
        Dim path As String = Request.FilePath

        ' Error.aspx is exempt so the redirects below cannot loop.
        If path.EndsWith("/Error.aspx", True, Nothing) Then
            Return
        End If


        ' While an error is pending, every other page is sent to Error.aspx.
        If Session("error_msg") <> "" Then
            ' rediriger à moins qu'on vienne d'y être redirigé :
            If Response.RedirectLocation Is Nothing Then
                Response.Redirect("~/Error.aspx")
            Else
                ' rien à faire (on est trop immédiatement après la redirection vers Error.aspx,
                ' mais Response.End n'émet pas immédiatement de InvalidOperationException.....)
            End If
        ElseIf path.EndsWith("/Login.aspx", True, Nothing) Then
            Return
        ElseIf path.EndsWith("/default.aspx", True, Nothing) Then
            Response.Redirect("~/Home.aspx")
        ElseIf Session("user") IsNot Nothing Then
            Dim u As User = Session("user")
            Dim authL As Integer

            authL = 0

            ' Pages match by path suffix. A non-zero level grants access.
            If path.EndsWith("Cardholders.aspx") Then
                authL = u.getAuthForScreen(11)
            ElseIf path.EndsWith("Reports.aspx") Or path.EndsWith("ReportPreview.aspx") Then
                authL = u.getAuthForScreen(95)
            ElseIf path.EndsWith("ManualActions.aspx") Then
                Dim auth1 As Integer, auth2 As Integer
                auth1 = u.getAuthForScreen(70)
                auth2 = u.getAuthForScreen(88)
                ' Access to either screen is enough.
                authL = auth1 Or auth2
            ElseIf path.EndsWith("Home.aspx") Then
                authL = Authorizations.Visualisation
            ElseIf path.EndsWith("Telerik.ReportViewer.axd") Then
                ' On donne tout pouvoir pour la visu du rapport
                authL = Authorizations.Visualisation
                ' NOTE : if we want to dive into Telerik.ReportViewer, by now, all requests for images inside the page are denied
                ' (returns "Unonscious request"), and access to the CSS file gets a Response.Redirect("~/Home.aspx") => Html error.
                ' So we would need to debug here to give correct permissions to be able to TEST REPORTS properly. To test a report : call a call this way : 
                '   /Common/Report/Telerik.ReportViewer.axd?format=PDF&reportname=CARD_L&report=<name_of_report>&paramlist=@filter_id=<filter_id>
            ElseIf path.EndsWith("getFromCard.aspx") Or path.EndsWith("Rss.aspx") Then
                authL = Authorizations.Visualisation
            Else
                ' A signed-in user is refused any page not listed here.
                authL = 0
            End If

            ' If the user does not have permission for this screen raise an error
            If authL = 0 Then
                setError(Nothing, "You don't have the credentials to access this page")
            Else
                ' ok
            End If
        ElseIf path.EndsWith("/Rss.aspx", True, Nothing) Then
            basicAuthentication()
        Else
            ' Remembers the requested page for after login.
            Session("RedirectAfterLogin") = Request.Path
            Response.Redirect("~/Login.aspx")
        End If
    End Sub

    Public Sub basicAuthentication()
        Dim authenticated As Boolean = False
        Dim authHeader As String = Request.Headers.[Get]("Authorization")
        If authHeader IsNot Nothing Then
            ' Expects "scheme credentials"; the scheme word itself is not checked.
            authHeader = authHeader.Split()(1)
            Dim s As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(authHeader))
            ' The limit of 2 lets passwords contain colons: "user:pa:ss" gives user "user" and
            ' password "pa:ss".
            Dim parts As String() = s.Split(New Char() {":"c}, 2)
            authenticated = authenticate(parts(0), parts(1))
        End If
        If Not authenticated Then
            ' The 401 status with the Basic challenge makes the client prompt for credentials, and
            ' Response.End stops the request.
            Response.StatusCode = 401
            Response.AddHeader("WWW-Authenticate", "Basic")
            Response.[End]()
        End If
    End Sub

    Public Sub Application_PreRequestHandlerExecute(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRequestHandlerExecute
        Dim h As IHttpHandler = Context.Handler
        ' Handlers without session state skip the check because Session is unavailable to them.
        If Not TypeOf h Is Web.SessionState.IRequiresSessionState AndAlso Not TypeOf h Is Web.SessionState.IReadOnlySessionState Then
            ' ne pas vérifier d'auth. pour les handler qui ne requièrent pas de session
            ' aucune condition ne peut porter sur la session
        Else
            checkAuth()
        End If
        If DEBUG_TIMING Then
            ' The start time is kept per HttpApplication instance and read in
            ' PostRequestHandlerExecute.
            timing = DateTime.Now
        End If
    End Sub

    ' return true if the user is authenticated properly
    Public Function authenticate(ByRef username As String, ByRef password As String) As Boolean
        Dim u As User

        ' Logging in again in the same session first frees the previous seat.
        If Session("user") IsNot Nothing Then
            Application.Lock()
            Application("user_count") = Application("user_count") - 1
            Application.UnLock()
            ' disconnect any existing user 
            Session("user") = Nothing
        End If

        u = orm.User.Select(username)

        If u Is Nothing Then
            Return False
        End If
        If u.checkPassword(password) Then
            Dim maxUsers, userCount
            ' The count is read and raised under the application lock, so concurrent logins take
            ' one seat each.
            Application.Lock()
            maxUsers = Application("max_users")
            userCount = Application("user_count")
            ' A limit of -1 disables the check.
            If maxUsers <> -1 AndAlso userCount >= maxUsers Then
                Application.UnLock()
                Log.debug("Max " & Application("max_users").ToString & " can log in at the same time")
                setError(Nothing, "Cannot log in ; Maximum users limit reached")
                Response.Redirect("Error.aspx")
                Return False
            End If
            Application("user_count") = userCount + 1
            Application.UnLock()

            Log.debug(username & " just logged in; now " & Application("user_count").ToString & " are logged in")

            Session("user") = u

            ' store user preferences 
            loadUserPrefs()

            Return True
        End If

        Return False
    End Function

    Private Sub loadUserPrefs()
        Dim u As User = Session("user")
        Dim path As String = Server.MapPath(usersConfigFile)

        If My.Computer.FileSystem.FileExists(path) Then
            Dim ini As New INIFile(path)
            Dim i As Integer
            ' Preferences live in a section named after the user; log_count is only overridden
            ' when it parses as an integer.
            If Integer.TryParse(ini.GetValue(u.Name, "log_count"), i) Then
                Session("log_count") = i
            End If
        End If
    End Sub

    Private Sub storeUserPrefs()
        Dim u As User = Session("user")
        If u Is Nothing Then
            Return
        End If

        ' The file is created if missing; only log_count is written.
        Dim path As Object = Session(usersConfigFile), ini As New INIFile

        If My.Computer.FileSystem.FileExists(path) Then
            ini.LoadFile(path)
        End If
        ini.SetValue(u.Name, "log_count", Session("log_count"))
        ini.SaveFile(path)
    End Sub

    ' erreur non catchée remontée par ASP.NET
    Public Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        Dim c As HttpContext = HttpContext.Current
        Dim ex As Exception, err As String
        Dim msg As String

        ' With debugging enabled, ASP.NET's own error page is left to show the error.
        If c Is Nothing OrElse c.IsDebuggingEnabled Then
            Return
        End If

        ex = c.Server.GetLastError

        msg = "An unexpected error occurred ; Please check the log for more details about the error"

        ' Page exceptions arrive wrapped in an HttpUnhandledException, so one level is unwrapped
        ' to reach the real cause.
        If ex.InnerException IsNot Nothing Then
            ex = ex.InnerException
        End If
        ' apache génère quantité d'appels vers des fichiers inexistants 
        If TypeOf ex Is HttpException And ex.Message = "File does not exist." Then
            ' nothing; to many logs
        Else
            err = "Additional info ; Requested page was : " & c.Request.FilePath
            ex = New Exception(err, ex)
            setError(ex, msg)
        End If

        ' Clearing the error stops ASP.NET from rendering its own error page.
        c.Server.ClearError()
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' A la fermeture d'une session
        Dim s As String

        If Session("user") IsNot Nothing Then
            ' A session that ends while signed in frees its seat.
            Application.Lock()
            Application("user_count") = Application("user_count") - 1
            Application.UnLock()
        End If
        s = "session " & Session.SessionID.ToString & " ending; " & Application("user_count").ToString & " are still logged in"
        Log.debug(s)
        ' store any browser session info if applicable 
        storeUserPrefs()

        orm.ORM.closeConnection()

        Dim Translation As Translation
        Translation = Session("Translation")
        Translation.closeConnection()

        If DEBUG_TRANSLATION_CACHE AndAlso Translation IsNot Nothing Then
            Dim cache As List(Of String) = Translation._untranslated_cache
            cache.Sort()
            Dim out As String = "untranslated cache content: "
            For Each key As String In cache
                out = out & vbCrLf & key
            Next
            Log.debug(out)
        End If
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' A la fermeture de l'application
        Log.debug("application ending")
        Log.Finalize()
    End Sub

    ''' <summary>
    ''' One log file per day, named when this application instance is created.
    ''' </summary>
    Private logFile = "~/config/debug-" & Format(DateTime.Now, "yyyy-MM-dd") & ".log"

    Private Const configFile = "~/config/config.ini"
    Private Const usersConfigFile = "~/config/usersConfig.ini"

    ''' <summary>
    ''' These defaults stay on until a session start reads config.ini.
    ''' </summary>
    Private Shared DEBUG_TRANSLATION_CACHE = True
    Private Shared DEBUG_TIMING = True
    Public Shared DEBUG_SQL As Boolean = True
    Private timing As DateTime

    Private Sub Global_asax_PostRequestHandlerExecute(sender As Object, e As System.EventArgs) Handles Me.PostRequestHandlerExecute
        Dim h As IHttpHandler = Context.Handler
        If TypeOf h Is Web.SessionState.IRequiresSessionState Or TypeOf h Is Web.SessionState.IReadOnlySessionState Then
            If Session("user") Is Nothing Then
                ' ne pas garder de connexion ouverte entre les deux requêtes car avec une connexion propre à la
                ' session (obligé pour rstTr), on perd trop de temps à chaque requête à ouvrir une nouvelle connexion
                orm.ORM.closeConnection()
                Dim t As Translation
                t = Session("Translation")
                t.closeConnection()
            End If
        End If

        If DEBUG_TIMING Then
            Log.debug("PostRequest: Done in " & DateTime.Now.Subtract(timing).TotalMilliseconds.ToString & " ms")
        End If
    End Sub
End Class
