' Scans the plugin folder, reads each subfolder's plugin.xml and caches three serialized plugin
' lists: every plugin for admins, plus filtered lists for managers and users, which are handed out
' by role. While plugin.xml is read, each task element with a time and a page is registered as a
' scheduled job. Once started, a 15-minute timer hands work to the thread pool, which requests
' each due job's page over HTTP on the local web server port. Init must run first because it
' creates the task list that reading plugin.xml adds to, and SchedularTimerStart starts nothing
' unless tasks were already registered.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net

Imports BELREDOR
Imports BELREDOR.ValvaTec
Imports System.Text

Public Class Plugin
    ''' <summary>
    ''' Filled only through AddTask, which the reader calls during ReadPlugin; it is Nothing until
    ''' Init runs, so AddTask fails before then.
    ''' </summary>
    Private Shared Schedular As List(Of Task)
    Private Shared SchedularTimer As Timers.Timer

    ''' <summary>
    ''' Cached UTF-8 XML for each role. All three are set together and stay Nothing until at least
    ''' one plugin qualifies.
    ''' </summary>
    Private Shared AdminPluginXML As Byte()
    Private Shared ManagerPluginXML As Byte()
    Private Shared UserPluginXML As Byte()

    '---------------------------------------------------------------
    Public Shared Sub Init()
        ' Created before ReadPlugin because reading each plugin.xml calls AddTask.
        Schedular = New List(Of Task)
        ReadPlugin()
    End Sub

    '---------------------------------------------------------------
    Private Shared Sub ReadPlugin()
        Try
            Dim dirInfo As New System.IO.DirectoryInfo(gPLUGINPHYSICALPATH)

            Dim arrSubDirs As System.IO.DirectoryInfo() = dirInfo.GetDirectories()

            ' The host is left as the literal token <<LSIP>> in the cached XML and is not
            ' substituted in this class.
            Dim PluginPath As String = String.Concat("http://<<LSIP>>:", ValvaTec.Constants.COMET_SERVER_PORT, "/")
            Dim pluginMainPath As String = PluginPath & "{0}"
            Dim pluginApiPath As String = PluginPath & "{0}/{1}"

            Dim rp As New RootPlugin

            For i As Short = 0 To arrSubDirs.Length - 1
                ' Names are lowercased before comparison, so version-control folders and bin are
                ' skipped whatever their case.
                Select Case arrSubDirs(i).Name.ToLower
                    Case "_svn"

                    Case ".svn"

                    Case "bin"

                    Case Else
                        Dim f As String = IO.Path.Combine(arrSubDirs(i).FullName, "plugin.xml")
                        If IO.File.Exists(f) Then
                            Dim pr As New PluginXMLReader
                            pr.ReadXMLAttributesfromXMLFile(f)

                            ' Plugins without a client icon are left out. The reader also clears
                            ' ClientIcon when parsing fails, so a malformed plugin.xml drops the
                            ' plugin.
                            If Not String.IsNullOrEmpty(pr.ClientIcon) Then
                                Dim ManagerAccess As Boolean = False
                                Dim UserAccess As Boolean = False

                                ' No access attribute means managers and users both see the
                                ' plugin. A present but blank attribute becomes "A" in the reader,
                                ' which matches neither token below, so only admins see it.
                                If String.IsNullOrEmpty(pr.ClientAccess) Then
                                    ManagerAccess = True
                                    UserAccess = True
                                Else
                                    ' Wrapping in commas matches whole tokens: "M,U" becomes
                                    ' ",M,U," and grants both, "MU" grants neither, and "M, U"
                                    ' grants only M because the inner space stays.
                                    pr.ClientAccess = String.Format(",{0},", pr.ClientAccess)
                                    If pr.ClientAccess.Contains(",M,") Then
                                        ManagerAccess = True
                                    End If
                                    If pr.ClientAccess.Contains(",U,") Then
                                        UserAccess = True
                                    End If
                                End If

                                If String.IsNullOrEmpty(pr.ClientAlertIcon) Then
                                    pr.ClientAlertIcon = String.Empty
                                End If

                                If String.IsNullOrEmpty(pr.ClientAlertPage) Then
                                    pr.ClientAlertPage = String.Empty
                                End If

                                If String.IsNullOrEmpty(pr.ClientInteval) Then
                                    pr.ClientInteval = String.Empty
                                End If

                                ' Inside the With block .Name is the new object's Name, set just
                                ' above. For folder "My Plugin" and icon "a.png", Icon becomes
                                ' "MyPlugin_a.png". URL always points at the root Auth.aspx, and
                                ' an empty alert page gives an AlertURL ending in "My Plugin/".
                                rp.Plugins.Add(New ChildPlugin() With {
                               .Name = arrSubDirs(i).Name,
                               .URL = String.Format(pluginMainPath, "Auth.aspx"),
                               .Icon = String.Format("{0}_{1}", arrSubDirs(i).Name.Replace(" ", ""), pr.ClientIcon),
                               .AlertIcon = IIf(String.IsNullOrEmpty(pr.ClientAlertIcon), "", String.Format("{0}_{1}", arrSubDirs(i).Name.Replace(" ", ""), pr.ClientAlertIcon)),
                               .AlertURL = String.Format(pluginApiPath, .Name, pr.ClientAlertPage),
                               .Interval = pr.ClientInteval,
                               .ManagerAccess = ManagerAccess,
                               .UserAccess = UserAccess
                                })
                            End If
                        End If
                End Select
            Next

            ' If nothing qualifies, the three arrays keep their earlier values, which is Nothing
            ' on a first run.
            If rp.Plugins.Count > 0 Then
                AdminPluginXML = ConvertPluginToXML(rp)

                Dim rpm As New RootPlugin
                ' The admin list keeps every plugin; the manager and user lists reuse the same
                ' ChildPlugin objects.
                rpm.Plugins = rp.Plugins.Where(Function(p) p.ManagerAccess).ToList
                ManagerPluginXML = ConvertPluginToXML(rpm)

                Dim rpu As New RootPlugin
                rpu.Plugins = rp.Plugins.Where(Function(p) p.UserAccess).ToList
                UserPluginXML = ConvertPluginToXML(rpu)
            End If
        Catch ex As Exception
            ValvaTec.Func.AppendFile("*** Error in ReadPlugin: " & ex.Message)
        End Try
    End Sub

    '---------------------------------------------------------------
    Private Shared Function ConvertPluginToXML(ByVal rp As RootPlugin) As Byte()
        ' The empty prefix and namespace pair stops the serializer from adding its default xsi and
        ' xsd declarations to the root element.
        Dim ns As New XmlSerializerNamespaces()
        ns.Add("", "")

        Dim xs As New XmlSerializer(rp.GetType())
        Dim xmlStr As String
        Using memStream As New IO.MemoryStream()
            Using xtWriter As New Xml.XmlTextWriter(memStream, Encoding.UTF8)
                xs.Serialize(xtWriter, rp, ns)
                ' GetBuffer returns the whole internal buffer, including unused bytes past the
                ' written length, and the UTF-8 writer can emit a byte-order mark. The trims below
                ' cut both away.
                xmlStr = System.Text.Encoding.UTF8.GetString(memStream.GetBuffer())
                xmlStr = xmlStr.Substring(xmlStr.IndexOf(Convert.ToChar(60))) ' delete any content before the first '<' character
                xmlStr = xmlStr.Substring(0, xmlStr.LastIndexOf(Convert.ToChar(62)) + 1) ' delete any content after the last '>' character
            End Using
        End Using

        Return ValvaTec.Func.StringToBytes(xmlStr)
    End Function

    '---------------------------------------------------------------
    Public Shared Function GetPluginXMLLength(ByVal userrole As String) As Long
        ' Returns 0 until the XML has been built. Role matching mirrors GetPluginXML so the length
        ' fits the bytes that call returns.
        If AdminPluginXML Is Nothing Then Return 0

        Dim Length As Long
        Select Case userrole.ToUpper
            Case "A"    'admin
                Length = AdminPluginXML.Length
            Case "M"    'manager
                Length = ManagerPluginXML.Length
            Case Else
                Length = UserPluginXML.Length
        End Select

        Return Length
    End Function

    '---------------------------------------------------------------
    Public Shared Function GetPluginXML(ByVal userrole As String) As Byte()
        ' "a" or "A" selects admin and "m" or "M" selects manager; any other string, including
        ' empty, gets the user list. Returns Nothing before the XML is built.
        Select Case userrole.ToUpper
            Case "A"    'admin
                Return AdminPluginXML
            Case "M"    'manager
                Return ManagerPluginXML
            Case Else
                Return UserPluginXML
        End Select
    End Function

    '---------------------------------------------------------------
    Public Shared Sub AddTask(task As Task)
        ' A task counts as a duplicate when plugin name, time and page all match; duplicates are
        ' dropped silently, so rereading the same plugin.xml adds nothing.
        If Schedular.Where(Function(t) t.pluginname = task.pluginname And t.time = task.time And t.page = task.page).Count > 0 Then Return

        Schedular.Add(task)
    End Sub

    '---------------------------------------------------------------
    Private Shared Sub RunShedularTask()
        Try
            ' Task times are also built on 1/1/1900, so only hour and minute are compared and
            ' seconds are dropped.
            Dim curTime As Date = String.Format("1/1/1900 {0}:{1}", Hour(Now), Minute(Now))
            ' At 00:05 this becomes 23:50 on 12/31/1899. The first test then catches 00:00 to
            ' 00:04, and the second test, at 1/1/1900 23:50, catches 23:50 to 23:59. Outside
            ' midnight the second bound never matches a task.
            Dim preCurTime As Date = DateAdd(DateInterval.Minute, -15, curTime)

            ' This runs tasks from 15 minutes ago up to, but not including, the current minute.
            ' For example, at 10:07 it runs tasks from 9:52 to 10:06. A window that crosses
            ' midnight also matches the tasks before midnight.
            Dim tasksToRun As Task() = Schedular.Where(Function(t) (t.time >= preCurTime And t.time < curTime) Or t.time >= DateAdd(DateInterval.Day, 1, preCurTime)).ToArray()
            ' Tasks run one after another on a single worker thread; ExecutePage catches its own
            ' errors, so one failing page does not stop the rest.
            For Each t As Task In tasksToRun
                ExecutePage(t.pluginname, t.page)
            Next
        Catch ex As Exception
            ValvaTec.Func.AppendFile("*** Error in RunShedularTask: " & ex.Message)
        End Try
    End Sub

    '---------------------------------------------------------------
    Private Shared Sub ExecutePage(ByVal pluginname As String, ByVal page As String)
        Try
            ' The page is requested through the first address DNS returns for this host, on the
            ' port WebServerListener serves.
            Dim strIPs = Dns.GetHostByName(Dns.GetHostName()).AddressList
            Dim ip As String = strIPs.GetValue(0).ToString

            Dim PluginPath As String = String.Format("http://{0}:{1}/", ip, ValvaTec.Constants.COMET_SERVER_PORT)
            Dim pluginApiPath As String = PluginPath & "{0}/{1}"

            Dim TargetUrl = String.Format(pluginApiPath, pluginname, page)

            Using client As New Net.WebClient
                ' The response body is discarded; only the page's side effects matter. Any failure
                ' is logged.
                Dim responseIn As String = client.DownloadString(TargetUrl)
                Console.WriteLine(Now & TargetUrl)
            End Using
        Catch ex As Exception
            ValvaTec.Func.AppendFile(String.Format("*** Error in ExecutePage: {0}", ex.Message))
        End Try
    End Sub

    '---------------------------------------------------------------
    Public Shared Sub SchedularTimerStart()
        Try

            ' With no tasks, no timer is created at all, so tasks must be registered before this
            ' call.
            If Schedular.Count <= 0 Then Return

            SchedularTimer = New Timers.Timer
            SchedularTimer.Enabled = True
            SchedularTimer.AutoReset = True
            ' 900000 ms equals the 15-minute lookback in RunShedularTask, so successive ticks, for
            ' example at 10:07 and 10:22, cover adjacent minute ranges.
            SchedularTimer.Interval = 15 * 60000
            AddHandler SchedularTimer.Elapsed, AddressOf SchedularTimerElapsed
        Catch ex As Exception
            ValvaTec.Func.AppendFile(String.Format("*** Error in SchedularTimerStart: {0}", ex.Message))
        End Try
    End Sub

    '---------------------------------------------------------------
    Private Shared Sub SchedularTimerElapsed()
        Try
            ' Visual Basic relaxed delegate conversion lets these parameterless subs serve as the
            ' Elapsed handler and as the work-item callback.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf RunShedularTask)
        Catch ex As Exception
            ValvaTec.Func.AppendFile(String.Format("*** Error in SchedularTimerElapsed: {0}", ex.Message))
        End Try
    End Sub

End Class

''' <summary>
''' One scheduled page request. Its time carries only the time of day on 1/1/1900, which is what
''' RunShedularTask compares against.
''' </summary>
Public Class Task
    Public pluginname As String
    Public time As Date
    Public page As String
End Class

''' <summary>
''' Serializes as an LSPro root holding one Plugin element per entry, with no wrapper element around
''' the list.
''' </summary>
<XmlRoot("LSPro")>
Public Class RootPlugin
    <XmlElement("Plugin")>
    Public Plugins As List(Of ChildPlugin) = New List(Of ChildPlugin)
End Class

Public Class ChildPlugin
    <XmlElement("Name")>
    Public Property Name As String

    <XmlElement("URL")>
    Public Property URL As String

    <XmlElement("Icon")>
    Public Property Icon As String

    <XmlElement("AlertIcon")>
    Public Property AlertIcon As String

    <XmlElement("AlertURL")>
    Public Property AlertURL As String

    <XmlElement("Interval")>
    Public Property Interval As String

    ''' <summary>
    ''' These two Friend properties are not public, so XmlSerializer leaves them out; they only
    ''' drive the per-role filtering.
    ''' </summary>
    Friend Property ManagerAccess As Boolean

    Friend Property UserAccess As Boolean
End Class

Public Class PluginXMLReader
    ''' <summary>
    ''' Every field starts empty, so a missing element leaves an empty string rather than Nothing.
    ''' </summary>
    Public Name As String = String.Empty
    Public Description As String = String.Empty
    Public Author As String = String.Empty
    Public Version As String = String.Empty
    Public [Date] As String = String.Empty
    Public URL As String = String.Empty
    Public ClientIcon As String = String.Empty
    Public ClientAlertIcon As String = String.Empty
    Public ClientAlertPage As String = String.Empty
    Public ClientInteval As String = String.Empty
    Public ClientAccess As String = String.Empty

    '---------------------------------------------------------------
    Public Sub ReadXMLAttributesfromXMLFile(ByVal xmlFileLocation As String)
        Dim xmlFile As XmlTextReader = Nothing
        Try
            xmlFile = New XmlTextReader(xmlFileLocation)
            xmlFile.WhitespaceHandling = WhitespaceHandling.None

            Dim tmpTime As String
            Dim tmpPage As String
            ' ReadElementString already moves the reader onto the node after the element, so
            ' calling Read again would skip that node; moved makes the loop inspect the current
            ' node first.
            Dim moved As Boolean = False

            While moved OrElse xmlFile.Read()
                moved = False
                ' Matching is case-sensitive by element name only, so an element with one of these
                ' names counts wherever it is nested.
                If xmlFile.Name.ToString() = "name" Then
                    Name = Trim(xmlFile.ReadElementString("name").ToString)
                    moved = True
                    Continue While
                End If
                If xmlFile.Name.ToString() = "description" Then
                    Description = Trim(xmlFile.ReadElementString("description").ToString)
                    moved = True
                    Continue While
                End If
                If xmlFile.Name.ToString() = "author" Then
                    Author = Trim(xmlFile.ReadElementString("author").ToString)
                    moved = True
                    Continue While
                End If
                If xmlFile.Name.ToString() = "version" Then
                    Version = Trim(xmlFile.ReadElementString("version").ToString)
                    moved = True
                    Continue While
                End If
                If xmlFile.Name.ToString() = "date" Then
                    [Date] = Trim(xmlFile.ReadElementString("date").ToString)
                    moved = True
                    Continue While
                End If
                If xmlFile.Name.ToString() = "default-url" Then
                    URL = Trim(xmlFile.ReadElementString("default-url").ToString)
                    moved = True
                    Continue While
                End If

                ' The client element is not consumed, so the reader continues into its children.
                ' When the access attribute is missing, ClientAccess stays empty.
                If xmlFile.Name.ToString() = "client" Then
                    If xmlFile.GetAttribute("access") IsNot Nothing Then
                        ClientAccess = Trim(xmlFile.GetAttribute("access").ToString).ToUpper
                        If String.IsNullOrEmpty(ClientAccess) Then ClientAccess = "A"
                    End If
                End If

                If xmlFile.Name.ToString() = "icon" Then
                    ClientIcon = Trim(xmlFile.ReadElementString("icon").ToString)
                    moved = True
                    Continue While
                End If
                If xmlFile.Name.ToString() = "alert-icon" Then
                    ClientAlertIcon = Trim(xmlFile.ReadElementString("alert-icon").ToString)
                    moved = True
                    Continue While
                End If
                If xmlFile.Name.ToString() = "alert-page" Then
                    ClientAlertPage = Trim(xmlFile.ReadElementString("alert-page").ToString)
                    moved = True
                    Continue While
                End If
                If xmlFile.Name.ToString() = "interval" Then
                    ClientInteval = Trim(xmlFile.ReadElementString("interval").ToString)
                    moved = True
                    Continue While
                End If

                ' Both attributes are required. A time of "14:30" becomes "1/1/1900 14:30"; a
                ' value IsDate rejects skips the task.
                If xmlFile.Name.ToString() = "task" Then
                    tmpTime = String.Empty
                    tmpPage = String.Empty

                    If xmlFile.GetAttribute("time") IsNot Nothing Then tmpTime = Trim(xmlFile.GetAttribute("time").ToString)
                    If xmlFile.GetAttribute("page") IsNot Nothing Then tmpPage = Trim(xmlFile.GetAttribute("page").ToString)

                    If String.IsNullOrEmpty(tmpTime) = False AndAlso String.IsNullOrEmpty(tmpPage) = False Then
                        tmpTime = String.Format("1/1/1900 {0}", tmpTime)
                        If Not IsDate(tmpTime) Then
                            Continue While
                        End If

                        ' pluginname is whatever name has been read so far, which is empty when
                        ' the task comes before the name element.
                        Plugin.AddTask(New Task() With {
                                                        .pluginname = Name,
                                                        .time = tmpTime,
                                                        .page = tmpPage})
                    End If
                End If
            End While

            xmlFile.Close()
            xmlFile = Nothing
        Catch ex As Exception
            ValvaTec.Func.AppendFile(String.Format("*** Error in ReadXMLAttributesfromXMLFile: {0}", ex.Message))
            ' Clearing the icon makes ReadPlugin skip this plugin, but tasks added before the
            ' error stay registered.
            ClientIcon = String.Empty
        Finally
            ' Closes the reader only on the error path, because the normal path has already closed
            ' it and set it to Nothing.
            If xmlFile IsNot Nothing Then xmlFile.Close()
        End Try
    End Sub
End Class
