' Monitors and controls a set of server processes from a Windows Forms window. It checks IIS
' application pools named in system.xml and restarts stopped ones, probes a configured web
' address, and starts or stops Windows services on worker threads. It also reads status rows from
' two SQL tables and lays out an accordion of status panels. Form fields carry state between these
' pieces: blnSystemError flags failures, intErrorCode holds the last query result, objThread holds
' the current worker, and strCurrentServiceName names the service being acted on. StartService and
' StopService raise eventActionComplete when they finish, so the timer and button handlers attach
' OnActionComplete before starting a thread.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Xml
Imports System.Net
Imports System.IO
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class SystemMonitor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the first appPool entry in system.xml that names an existing pool
    ''' finds that pool running. A stopped or stopping pool gives False even if the restart
    ''' succeeds. If no listed name matches any pool, the result stays False.
    ''' </summary>
    Public Function CheckSystemApplicationPool() As Boolean

        lblFooterStatus.Text = "Checking IIS Application Pool."

        ' This default is what the caller gets when no listed pool is found or when an exception
        ' reaches the outer Catch.
        CheckSystemApplicationPool = False

        Dim intStoppedServices = 0

        Try
            Dim sm As New Microsoft.Web.Administration.ServerManager

            Dim colAppPool As Microsoft.Web.Administration.ApplicationPoolCollection
            colAppPool = sm.ApplicationPools

            Dim xmlSystemList As New XmlDocument
            ' system.xml ships beside the executable, whatever the working directory.
            xmlSystemList.Load(Application.StartupPath & "\system.xml")
            ' GetElementsByTagName finds appPool elements at any depth, and each element's
            ' InnerText is compared with the pool name.
            Dim nodesappPool As XmlNodeList = xmlSystemList.GetElementsByTagName("appPool")

            ' === Get List of Services from System.xml
            Dim nStartup As XmlNode = Nothing
            For Each nStartup In nodesappPool

                lblFooterStatus.Text = "Checking appPool '" & nStartup.InnerText & "'."

                For Each app In colAppPool
                    If app.Name = nStartup.InnerText Then
                        lblFooterStatus.Text = "appPool current state: '" & app.State.ToString & "'."
                        ' Stopping is treated the same as Stopped, so a pool that is shutting down
                        ' also gets a Start call.
                        If app.State = Microsoft.Web.Administration.ObjectState.Stopped Or app.State = Microsoft.Web.Administration.ObjectState.Stopping Then
                            ' try restarting
                            intStoppedServices += 1
                            ' The result stays False here, so the caller sees that the pool was
                            ' down during this check even when the restart below works.
                            CheckSystemApplicationPool = False
                            Try
                                lblFooterStatus.Text = "Trying to restart appPool."
                                app.Start()
                                lblFooterStatus.Text = "appPool started successfully!"
                            Catch ex As Exception
                                ' A failed restart is reported only in lblError; blnSystemError is
                                ' not set on this path.
                                lblError.Text = "Fail to restart appPool."
                            End Try
                        Else
                            CheckSystemApplicationPool = True
                        End If
                        ' Jumping to the label leaves both loops, so entries after the first
                        ' matched pool are never checked.
                        GoTo endofAppool
                    End If
                Next

            Next

' Execution reaches this label either from the jump above or after both loops run out without a
' match.
endofAppool:

        Catch ex As Exception
            ' save error
            blnSystemError = True
            ' A failure to open the IIS configuration or to load system.xml ends up here; the
            ' status row turns red and shows the exception message and source.
            lblStatus.ForeColor = Color.FromArgb(255, 0, 0)
            lblStatus.Text = "Error checking system application pool."
            pboxStatus.Image = My.Resources._error
            lblError.Text = ex.Message & " (Source: " & ex.Source & ")"
        End Try

    End Function

    ''' <summary>
    ''' Success means only that the request completed without an exception. GetResponse throws a
    ''' WebException for an HTTP error status, so such a status lands in the Catch.
    ''' </summary>
    Public Sub CheckWebSite()
        Dim strPage As String = String.Empty

        Try
            ' The request runs under the current Windows credentials and gives up after 30000 ms,
            ' which is 30 seconds.
            Dim requestSRS As HttpWebRequest = Net.WebRequest.Create(oGlobalSettings.versaSRSURL)
            requestSRS.Timeout = 30000
            requestSRS.UseDefaultCredentials = True
            Dim responseSRS As HttpWebResponse = requestSRS.GetResponse()
            ' The body is decoded with code page 1252 and read to the end, but its content is
            ' never used.
            Dim r As New StreamReader(responseSRS.GetResponseStream, System.Text.Encoding.GetEncoding(1252))
            r.ReadToEnd()
            r.Close()
            responseSRS.Close()
            ' On success the status row is restored to blue text with a tick, which clears any
            ' earlier red error shown there.
            lblStatus.ForeColor = Color.FromArgb(57, 119, 189)
            lblStatus.Text = ""
            pboxStatus.Image = My.Resources.tick
            lblError.Text = """" & oGlobalSettings.versaSRSURL & """ accessed successfully."
        Catch ex As Exception
            ' Any failure, including a timeout, DNS failure or HTTP error status, sets the shared
            ' error flag and turns the row red.
            blnSystemError = True
            lblStatus.ForeColor = Color.FromArgb(255, 0, 0)
            lblStatus.Text = "Error trying to access website URL"
            pboxStatus.Image = My.Resources._error
            lblError.Text = ex.Message & " (Source: " & ex.Source & ")"
        End Try

    End Sub

    ''' <summary>
    ''' Finds the service named in strServiceName, ignoring case. When no installed service
    ''' matches, blnSuccess keeps the value passed in (False by default) and no notification is
    ''' shown.
    ''' </summary>
    Public Sub StartService(ByVal strServiceName As String, Optional ByVal UseThread As Boolean = True, Optional ByRef blnSuccess As Boolean = False)
        ' Get list of services
        Dim arServices() = ServiceProcess.ServiceController.GetServices

        Try
            For Each srv As ServiceProcess.ServiceController In arServices
                If String.Compare(srv.ServiceName, strServiceName, True) = 0 Then
                    ShowNotifyInfo("priroRel - Start Windows Services", "Starting " & strServiceName, ToolTipIcon.Info)
                    Try
                        srv.Start()

                        ' If the service is not Running within 15 seconds, WaitForStatus throws.
                        ' The inner Catch then sets blnSuccess to False and shows the message as
                        ' an error notification.
                        srv.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(15))
                        blnSuccess = True
                    Catch tmEx As Exception
                        blnSuccess = False
                        ShowNotifyInfo("priroRel - Starting Windows Services", tmEx.Message, ToolTipIcon.Error)
                    End Try

                    ' Only the first matching service is acted on.
                    Exit For
                End If

            Next

        Catch ex As Exception
            ' Failures outside the inner Try, such as reading a service's name or showing the
            ' notification, mark a system error without any notification.
            blnSuccess = False
            blnSystemError = True
        End Try

        ' The three-second pause happens every time, even when no service matched, and it runs on
        ' the calling thread.
        System.Threading.Thread.Sleep(3000)

        ' Callers that pass False get no completion event and must read blnSuccess themselves; the
        ' button handlers use the default, True.
        If UseThread Then
                RaiseEvent eventActionComplete()
        End If

    End Sub

    ''' <summary>
    ''' Mirrors StartService but reports no success flag, waits up to 30 seconds for Stopped, and
    ''' always raises eventActionComplete.
    ''' </summary>
    Public Sub StopService(ByVal strServiceName As String)

        ' Get list of services
        Dim arServices() = ServiceProcess.ServiceController.GetServices
        Try
            For Each srv As ServiceProcess.ServiceController In arServices
                If String.Compare(srv.ServiceName, strServiceName, True) = 0 Then
                    Try
                        srv.Stop()
                        ' A service that has not stopped within 30 seconds makes WaitForStatus
                        ' throw, which shows an error notification but does not set
                        ' blnSystemError.
                        srv.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                    Catch pre As Exception
                        ShowNotifyInfo("priroRel - Stop Windows Services", pre.Message, ToolTipIcon.Error)
                    End Try
                    Exit For
                End If
            Next
        Catch ex As Exception
            blnSystemError = True
        End Try

        System.Threading.Thread.Sleep(3000)
        ' The event is raised whatever happened above, including when no service had the given
        ' name.
        RaiseEvent eventActionComplete()


    End Sub

    ''' <summary>
    ''' Maps the numeric codes stored in intErrorCode to display text; any other value, including
    ''' the reset value 0, returns "No Error Code". For example, both timestamp queries set 1000,
    ''' which maps to the GetServicesDateTimeStamp message.
    ''' </summary>
    Public Function GetErrorByErrorCode(ByVal _intErrorCode As Int32) As String

        Dim strError As String = "No Error Code"

        Select Case _intErrorCode
            Case 1000
                strError = "Method GetServicesDateTimeStamp Failed"
            Case 1001
                strError = "Method CheckTimeStamp Failed "
            Case 1002
                strError = "Method StartService Failed"
            Case 1003
                strError = "Failed To Start Service"
            Case 1004
                strError = "Method CheckServiceState Failed"
            Case -1001
                strError = "Failed To Start IIS Application Pool"
        End Select
        Return strError

    End Function

    ''' <summary>
    ''' Each tick replaces any still-running "Check System" worker with a fresh thread running
    ''' CheckSystem. A start/stop worker held in objThread has a different name, so it keeps running
    ''' and only the reference to it is replaced.
    ''' </summary>
    Private Sub Timer1_Elapsed(sender As Object, e As EventArgs) Handles Timer1.Elapsed

        lblFooterStatus.Text = "Checking System..."

        ' objThread must already hold a thread when the first tick arrives, because its members
        ' are read with no Nothing check. And evaluates both sides.
        If objThread.IsAlive And objThread.Name = "Check System" Then
            objThread.Abort()
        End If

        AddHandler eventActionComplete, AddressOf OnActionComplete
        ' The refreshing indicator is shown before the worker starts.
        pboxRefreshing.Visible = True
        objThread = New Thread(AddressOf CheckSystem)
        objThread.Name = "Check System"
        objThread.Start()
    End Sub

    Private Sub ServiceStartStop_Click(sender As Object, e As EventArgs) Handles btnObnoTia.Click, btnCaldaLor.Click, btnDalvaRia.Click, btnIxvadorCRMMailOut.Click, btnIxvadorCRMMailIn.Click, btnIxvadorAssetsAgent.Click, btnIxvador3CXServer.Click

        AddHandler eventActionComplete, AddressOf OnActionComplete
        ' The button is disabled before its worker starts. sender is late-bound here, so Enabled,
        ' name and text are read from whichever control raised the event.
        sender.Enabled = False

        ' Each branch sets strCurrentServiceName for ActionComplete and hands that name to the
        ' worker thread as it starts, so a later click cannot change the service the thread acts
        ' on. The button text picks the action: exactly "Start" starts the service and any other
        ' text stops it.
        Select Case sender.name
            Case "btnDalvaRia"
                strCurrentServiceName = strDalvaRiaServiceName
                If sender.text = "Start" Then
                    ' The lambda calls StartService with its default UseThread of True, so the
                    ' worker raises eventActionComplete when it finishes.
                    objThread = New Thread(Sub(strName) StartService(strName))
                    objThread.Start(strCurrentServiceName)
                Else
                    ' StopService takes the name passed to Start, the same way the lambda does for
                    ' StartService.
                    objThread = New Thread(AddressOf StopService)
                    objThread.Start(strCurrentServiceName)
                End If
                ' Each row's status picture shows the loading image while its worker runs:
                ' DalvaRia uses 1, ObnoTia 2, CaldaLor 3, and the later buttons 5 to 8.
                pboxStatus1.Image = My.Resources.loading
            Case "btnObnoTia"
                strCurrentServiceName = strObnoTiaServiceName
                If sender.text = "Start" Then
                    objThread = New Thread(Sub(strName) StartService(strName))
                    objThread.Start(strCurrentServiceName)
                Else
                    objThread = New Thread(AddressOf StopService)
                    objThread.Start(strCurrentServiceName)
                End If
                pboxStatus2.Image = My.Resources.loading
            Case "btnCaldaLor"
                strCurrentServiceName = strCaldaLorServiceName
                If sender.text = "Start" Then
                    objThread = New Thread(Sub(strName) StartService(strName))
                    objThread.Start(strCurrentServiceName)
                Else
                    objThread = New Thread(AddressOf StopService)
                    objThread.Start(strCurrentServiceName)
                End If
                pboxStatus3.Image = My.Resources.loading

            Case "btnIxvadorCRMMailIn"
                strCurrentServiceName = strVersaCRMMailInServiceName
                If sender.text = "Start" Then
                    objThread = New Thread(Sub(strName) StartService(strName))
                    objThread.Start(strCurrentServiceName)
                Else
                    objThread = New Thread(AddressOf StopService)
                    objThread.Start(strCurrentServiceName)
                End If
                pboxStatus5.Image = My.Resources.loading
            Case "btnIxvadorCRMMailOut"
                strCurrentServiceName = strVersaCRMMailOutServiceName
                If sender.text = "Start" Then
                    objThread = New Thread(Sub(strName) StartService(strName))
                    objThread.Start(strCurrentServiceName)
                Else
                    objThread = New Thread(AddressOf StopService)
                    objThread.Start(strCurrentServiceName)
                End If
                pboxStatus6.Image = My.Resources.loading
            Case "btnIxvadorAssetsAgent"
                strCurrentServiceName = strVersaAssetsAgentServiceName
                If sender.text = "Start" Then
                    objThread = New Thread(Sub(strName) StartService(strName))
                    objThread.Start(strCurrentServiceName)
                Else
                    objThread = New Thread(AddressOf StopService)
                    objThread.Start(strCurrentServiceName)
                End If
                pboxStatus7.Image = My.Resources.loading
            Case "btnIxvador3CXServer"
                strCurrentServiceName = strVersa3CXServerServiceName
                If sender.text = "Start" Then
                    objThread = New Thread(Sub(strName) StartService(strName))
                    objThread.Start(strCurrentServiceName)
                Else
                    objThread = New Thread(AddressOf StopService)
                    objThread.Start(strCurrentServiceName)
                End If
                pboxStatus8.Image = My.Resources.loading
        End Select

    End Sub

    ''' <summary>
    ''' Reads the single status row, RecID 1, from tbl_ServiceState and renames its table to "DTS"
    ''' so callers can look it up by name. If the query fails, intErrorCode becomes 1000 and an
    ''' empty DataSet with no tables is returned. Callers should therefore check intErrorCode before
    ''' reading Tables("DTS").
    ''' </summary>
    Public Function GetSRSServicesDateTimeStamp() As DataSet
        Dim strSQL As String = String.Empty

        ' intErrorCode is reset at the start, so it reflects only this call. A query that returns
        ' zero rows still leaves it at 0, with an empty DTS table.
        intErrorCode = 0 ' Reset error code

        Dim ds As New DataSet

        Try
            Dim db As New SqlDatabase(strConnect)


            strSQL = "SELECT " _
            & "DalvaRia, " _
            & "ObnoTia, " _
            & "CaldaLor, " _
            & "IxvadorSRSReplication " _
            & "FROM tbl_ServiceState " _
            & "WHERE RecID = 1"

            ds = db.ExecuteDataSet(CommandType.Text, strSQL)
            ' Tables(0) exists whenever ExecuteDataSet returned without throwing, because the
            ' SELECT always yields a result set.
            ds.Tables(0).TableName = "DTS"

        Catch ex As Exception
            intErrorCode = 1000
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetSRSServicesDateTimeStamp but reads two columns of
    ''' tbl_VCRMServiceState. Its failure also sets code 1000, so that code alone does not tell
    ''' which of the two queries failed.
    ''' </summary>
    Public Function GetCRMServicesDateTimeStamp() As DataSet
        Dim strSQL As String = String.Empty

        intErrorCode = 0 ' Reset error code

        Dim ds As New DataSet

        Try
            Dim db As New SqlDatabase(strConnect)


            strSQL = "SELECT " _
            & "versaCRMMailIn, " _
            & "versaCRMMailOut " _
            & "FROM tbl_VCRMServiceState " _
            & "WHERE RecID = 1"

            ds = db.ExecuteDataSet(CommandType.Text, strSQL)
            ds.Tables(0).TableName = "DTS"

        Catch ex As Exception
            intErrorCode = 1000
        End Try

        Return ds
    End Function

#Region "Menu Panel Click Events"

    ''' <summary>
    ''' Returns the rows to a collapsed stack: each is 38 pixels high and placed 39 pixels below the
    ''' previous one, which leaves a 1-pixel gap. From y = 10 the rows land at 10, 49, 88, 127, 166
    ''' and 205.
    ''' </summary>
    Public Sub ClearSelected()

        'ixvador SRS
        PanelIxvadorSRS.Height = 38
        PanelIxvadorSRS.Location = New Point(3, 10)
        PanelIxvadorSRS.BackgroundImage = Nothing
        PanelIxvadorSRS.BackgroundImageLayout = ImageLayout.None

        'ixvador SRS - Mail In
        PanelDalvaRia.Height = 38
        PanelDalvaRia.Location = New Point(3, PanelIxvadorSRS.Location.Y + 39)
        PanelDalvaRia.BackgroundImage = Nothing
        PanelDalvaRia.BackgroundImageLayout = ImageLayout.None

        'ixvador SRS - Mail Out
        PanelObnoTia.Height = 38
        PanelObnoTia.Location = New Point(3, PanelDalvaRia.Location.Y + 39)
        PanelObnoTia.BackgroundImage = Nothing
        PanelObnoTia.BackgroundImageLayout = ImageLayout.None

        'ixvador SRS - Scheduler
        PanelCaldaLor.Height = 38
        PanelCaldaLor.Location = New Point(3, PanelObnoTia.Location.Y + 39)
        PanelCaldaLor.BackgroundImage = Nothing
        PanelCaldaLor.BackgroundImageLayout = ImageLayout.None

        'ixvador CRM - Mail In
        PanelIxvadorCRMMailIn.Height = 38
        PanelIxvadorCRMMailIn.Location = New Point(3, PanelCaldaLor.Location.Y + 39)
        PanelIxvadorCRMMailIn.BackgroundImage = Nothing
        PanelIxvadorCRMMailIn.BackgroundImageLayout = ImageLayout.None

        'ixvador CRM - Mail Out
        PanelIxvadorCRMMailOut.Height = 38
        PanelIxvadorCRMMailOut.Location = New Point(3, PanelIxvadorCRMMailIn.Location.Y + 39)
        PanelIxvadorCRMMailOut.BackgroundImage = Nothing
        PanelIxvadorCRMMailOut.BackgroundImageLayout = ImageLayout.None


        ' The optional rows follow the CRM mail-out row only when their features are present. With
        ' both flags set they sit at 244 and 283; with telephony alone, PanelIxvador3CXServer
        ' takes 244. With neither flag set, neither panel is moved.
        If blnHasAssetsAgent And blnHasTelephony Then
            ' Full Version

            PanelIxvadorAssetsAgent.Height = 38
            PanelIxvadorAssetsAgent.Location = New Point(3, PanelIxvadorCRMMailOut.Location.Y + 39)
            PanelIxvadorAssetsAgent.BackgroundImage = Nothing
            PanelIxvadorAssetsAgent.BackgroundImageLayout = ImageLayout.None

            PanelIxvador3CXServer.Height = 38
            PanelIxvador3CXServer.Location = New Point(3, PanelIxvadorAssetsAgent.Location.Y + 39)
            PanelIxvador3CXServer.BackgroundImage = Nothing
            PanelIxvador3CXServer.BackgroundImageLayout = ImageLayout.None


        ElseIf blnHasAssetsAgent And Not blnHasTelephony Then
            ' AssetsAgent and no Telephony

            PanelIxvadorAssetsAgent.Height = 38
            PanelIxvadorAssetsAgent.Location = New Point(3, PanelIxvadorCRMMailOut.Location.Y + 39)
            PanelIxvadorAssetsAgent.BackgroundImage = Nothing
            PanelIxvadorAssetsAgent.BackgroundImageLayout = ImageLayout.None

        ElseIf blnHasTelephony And Not blnHasAssetsAgent Then
            ' Telephony and no AssetsAgent

            PanelIxvador3CXServer.Height = 38
            PanelIxvador3CXServer.Location = New Point(3, PanelIxvadorCRMMailOut.Location.Y + 39)
            PanelIxvador3CXServer.BackgroundImage = Nothing
            PanelIxvador3CXServer.BackgroundImageLayout = ImageLayout.None

        End If


    End Sub

#Region "ixvador SRS"

    ''' <summary>
    ''' ClearSelected has just set this row's height to 38, so a click always expands it; clicking
    ''' an open row re-opens it rather than closing it.
    ''' </summary>
    Private Sub lblIxvadorSRS_Click(sender As Object, e As EventArgs) Handles lblIxvadorSRS.Click, lblStatus.Click, PanelIxvadorSRS.Click, pboxStatus.Click
        ClearSelected()

        If PanelIxvadorSRS.Height = 38 Then
            ' Growing from 38 to 68 adds 30 pixels, so every row below moves down by exactly 30.
            ' For example, PanelDalvaRia goes from 49 to 79, keeping the 1-pixel gap below 10 +
            ' 68.
            PanelIxvadorSRS.Height = 68
            PanelIxvadorSRS.BackgroundImage = My.Resources.bgfill
            PanelIxvadorSRS.BackgroundImageLayout = ImageLayout.Stretch

            ' ixvador SRS - Mail In
            PanelDalvaRia.Location = New Point(PanelDalvaRia.Location.X, PanelDalvaRia.Location.Y + 30)

            ' ixvador SRS - Mail Out
            PanelObnoTia.Location = New Point(PanelObnoTia.Location.X, PanelObnoTia.Location.Y + 30)

            ' ixvador SRS - Scheduler
            PanelCaldaLor.Location = New Point(PanelCaldaLor.Location.X, PanelCaldaLor.Location.Y + 30)

            ' ixvador CRM - Mail In
            PanelIxvadorCRMMailIn.Location = New Point(PanelIxvadorCRMMailIn.Location.X, PanelIxvadorCRMMailIn.Location.Y + 30)

            ' ixvador CRM - Mail Out
            PanelIxvadorCRMMailOut.Location = New Point(PanelIxvadorCRMMailOut.Location.X, PanelIxvadorCRMMailOut.Location.Y + 30)

            ' ixvador AssetsAgent
            PanelIxvadorAssetsAgent.Location = New Point(PanelIxvadorAssetsAgent.Location.X, PanelIxvadorAssetsAgent.Location.Y + 30)

            ' ixvador 3CX
            PanelIxvador3CXServer.Location = New Point(PanelIxvador3CXServer.Location.X, PanelIxvador3CXServer.Location.Y + 30)

        Else
            PanelDalvaRia.Height = 38
            PanelDalvaRia.BackgroundImage = My.Resources.smbgfill
            PanelDalvaRia.BackgroundImageLayout = ImageLayout.Stretch
        End If

    End Sub
    ''' <summary>
    ''' Hovering shows the small fill for a collapsed row and the large fill for an expanded one, so
    ''' the highlight matches the row's size.
    ''' </summary>
    Private Sub PanelIxvadorSRS_MouseEnter(sender As Object, e As EventArgs) Handles PanelIxvadorSRS.MouseEnter, lblIxvadorSRS.MouseEnter, lblStatus.MouseEnter, pboxStatus.MouseEnter, lblError.MouseEnter
        If PanelIxvadorSRS.Height = 38 Then
            PanelIxvadorSRS.BackgroundImage = My.Resources.smbgfill
            PanelIxvadorSRS.BackgroundImageLayout = ImageLayout.Stretch
        Else
            PanelIxvadorSRS.BackgroundImage = My.Resources.bgfill
            PanelIxvadorSRS.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    ''' <summary>
    ''' Leaving clears the background even on an expanded row, which removes the fill set by the
    ''' click. Fewer controls are listed here than in the MouseEnter handler.
    ''' </summary>
    Private Sub PanelIxvadorSRS_MouseLeave(sender As Object, e As EventArgs) Handles PanelIxvadorSRS.MouseLeave, lblStatus.MouseLeave, lblError.MouseLeave
        PanelIxvadorSRS.BackgroundImage = Nothing
    End Sub

#End Region

#Region "   ixvador SRS - MailIn"

    ''' <summary>
    ''' Same pattern as the first row, but only the rows below are moved. PanelDalvaRia at 49
    ''' expands to end at 117, so PanelObnoTia moves from 88 to 118.
    ''' </summary>
    Private Sub lblDalvaRia_Click(sender As Object, e As EventArgs) Handles lblDalvaRia.Click, lblStatus1.Click, PanelDalvaRia.Click, pboxStatus1.Click
        ClearSelected()

        If PanelDalvaRia.Height = 38 Then
            PanelDalvaRia.Height = 68
            PanelDalvaRia.BackgroundImage = My.Resources.bgfill
            PanelDalvaRia.BackgroundImageLayout = ImageLayout.Stretch

            PanelObnoTia.Location = New Point(PanelObnoTia.Location.X, PanelObnoTia.Location.Y + 30)
            PanelCaldaLor.Location = New Point(PanelCaldaLor.Location.X, PanelCaldaLor.Location.Y + 30)
            PanelIxvadorCRMMailIn.Location = New Point(PanelIxvadorCRMMailIn.Location.X, PanelIxvadorCRMMailIn.Location.Y + 30)
            PanelIxvadorCRMMailOut.Location = New Point(PanelIxvadorCRMMailOut.Location.X, PanelIxvadorCRMMailOut.Location.Y + 30)
            PanelIxvadorAssetsAgent.Location = New Point(PanelIxvadorAssetsAgent.Location.X, PanelIxvadorAssetsAgent.Location.Y + 30)
            PanelIxvador3CXServer.Location = New Point(PanelIxvador3CXServer.Location.X, PanelIxvador3CXServer.Location.Y + 30)
        Else
            ' This restores the collapsed look with the hover fill.
            PanelDalvaRia.Height = 38
            PanelDalvaRia.BackgroundImage = My.Resources.smbgfill
            PanelDalvaRia.BackgroundImageLayout = ImageLayout.Stretch
        End If


    End Sub
    ''' <summary>
    ''' The row's Start/Stop button is included, so hovering it keeps the row highlighted.
    ''' </summary>
    Private Sub PanelDalvaRia_MouseEnter(sender As Object, e As EventArgs) Handles PanelDalvaRia.MouseEnter, lblDalvaRia.MouseEnter, lblStatus1.MouseEnter, pboxStatus1.MouseEnter, btnDalvaRia.MouseEnter, lblError1.MouseEnter, LinkLabel1.MouseEnter
        If PanelDalvaRia.Height = 38 Then
            PanelDalvaRia.BackgroundImage = My.Resources.smbgfill
            PanelDalvaRia.BackgroundImageLayout = ImageLayout.Stretch
        Else
            PanelDalvaRia.BackgroundImage = My.Resources.bgfill
            PanelDalvaRia.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    ''' <summary>
    ''' The button is not listed here, so moving off it alone does not clear the highlight.
    ''' </summary>
    Private Sub PanelDalvaRia_MouseLeave(sender As Object, e As EventArgs) Handles PanelDalvaRia.MouseLeave, lblStatus1.MouseLeave, lblError1.MouseLeave, LinkLabel1.MouseLeave
        PanelDalvaRia.BackgroundImage = Nothing
    End Sub

#End Region

#Region "   ixvador SRS - MailOut"

    ''' <summary>
    ''' PanelObnoTia at 88 expands to end at 156, so PanelCaldaLor moves from 127 to 157, and each
    ''' later row moves down 30 pixels as well.
    ''' </summary>
    Private Sub lblObnoTia_Click(sender As Object, e As EventArgs) Handles lblObnoTia.Click, lblStatus2.Click, PanelObnoTia.Click, pboxStatus2.Click
        ClearSelected()

        If PanelObnoTia.Height = 38 Then
            PanelObnoTia.Height = 68
            PanelObnoTia.BackgroundImage = My.Resources.bgfill
            PanelObnoTia.BackgroundImageLayout = ImageLayout.Stretch

            PanelCaldaLor.Location = New Point(PanelCaldaLor.Location.X, PanelCaldaLor.Location.Y + 30)
            PanelIxvadorCRMMailIn.Location = New Point(PanelIxvadorCRMMailIn.Location.X, PanelIxvadorCRMMailIn.Location.Y + 30)
            PanelIxvadorCRMMailOut.Location = New Point(PanelIxvadorCRMMailOut.Location.X, PanelIxvadorCRMMailOut.Location.Y + 30)
            PanelIxvadorAssetsAgent.Location = New Point(PanelIxvadorAssetsAgent.Location.X, PanelIxvadorAssetsAgent.Location.Y + 30)
            PanelIxvador3CXServer.Location = New Point(PanelIxvador3CXServer.Location.X, PanelIxvador3CXServer.Location.Y + 30)
        Else
            PanelObnoTia.Height = 38
            PanelObnoTia.BackgroundImage = My.Resources.smbgfill
            PanelObnoTia.BackgroundImageLayout = ImageLayout.Stretch
        End If


    End Sub

    ''' <summary>
    ''' The same size-dependent hover fill as the other rows, also covering the row's button and
    ''' link label.
    ''' </summary>
    Private Sub PanelObnoTia_MouseEnter(sender As Object, e As EventArgs) Handles PanelObnoTia.MouseEnter, lblObnoTia.MouseEnter, lblStatus2.MouseEnter, pboxStatus2.MouseEnter, btnObnoTia.MouseEnter, lblError2.MouseEnter, LinkLabel2.MouseEnter
        If PanelObnoTia.Height = 38 Then
            PanelObnoTia.BackgroundImage = My.Resources.smbgfill
            PanelObnoTia.BackgroundImageLayout = ImageLayout.Stretch
        Else
            PanelObnoTia.BackgroundImage = My.Resources.bgfill
            PanelObnoTia.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    ''' <summary>
    ''' The background is cleared on leave, as in the other rows.
    ''' </summary>
    Private Sub PanelObnoTia_MouseLeave(sender As Object, e As EventArgs) Handles PanelObnoTia.MouseLeave, lblStatus2.MouseLeave, lblError2.MouseLeave, LinkLabel2.MouseLeave
        PanelObnoTia.BackgroundImage = Nothing
    End Sub

#End Region

#End Region

End Class
