' Checks the health of a set of Windows services and shows the result in this form's status
' panels. CheckSystem first confirms that the database answers a query, then fills
' lstServicesArray from WMI and loads the two timestamp DataSets. Only then does it run
' CheckServicesState once per service slot on the form's thread. CheckServicesState finds the
' slot's service by name, sets its icon, label and Start/Stop button, and hands enabled services
' that are not stopped to CheckServicesTimestamp, which compares the stored timestamp with a
' threshold. All of these routines share blnSystemError, which any of them can set to True;
' CheckSystem clears it at the start of each pass.
Imports AlreRen.belroLor.Library
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Data
Imports System.Windows.Forms
Imports System.Management
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Web.Administration
Imports System.Math

Partial Public Class SystemMonitor
  Inherits System.Windows.Forms.Form


  ''' <summary>
  ''' Rebuilds the list of installed services whose name starts with "ixvador". The list is cleared
  ''' first so that uninstalled services do not linger from an earlier pass. If WMI fails partway,
  ''' the entries already added stay in the list and the error is only shown, not rethrown.
  ''' </summary>
  Private Sub GetListOfWinServices()

    '********************************************************************************************************************
    ' Routine to get list of all ixvador* services that are installed.
    ' Populates lstServicesArray, overwriting existing values
    '********************************************************************************************************************
    lstServicesArray.Clear()

    ' WQL uses % as the LIKE wildcard, so this matches every service name that begins with
    ' ixvador.
    Dim selectQuery As String = "SELECT * FROM Win32_Service WHERE Name LIKE 'ixvador%'"
    ' The searcher is created before the Try so that the Finally block can dispose of it whether
    ' the query succeeds or fails.
    Dim search As ManagementObjectSearcher = New ManagementObjectSearcher(selectQuery)

    Try
      ' Errors raised by Get or during the enumeration below are caught by the Catch block, and
      ' the Using block still disposes of the collection.
      Using results As ManagementObjectCollection = search.Get()
      For Each info As ManagementObject In results

        ' Each WMI row is copied into a new ixvadorServices object. StartMode and State hold
        ' Win32_Service strings such as "Disabled", "Running" and "Stopped", and
        ' CheckServicesState compares against those exact strings.
        Dim WinService As New ixvadorServices
        WinService.Name = CStr(info("Name"))
        WinService.DisplayName = CStr(info("DisplayName"))
        WinService.StartupType = CStr(info("StartMode"))
        WinService.ServiceState = CStr(info("State"))
        lstServicesArray.Add(WinService)
        ' This clears only the local reference; the list still holds the object that was just
        ' added.
        WinService = Nothing

      Next
      End Using
    Catch ex As Exception

      ' The error is shown and the routine returns normally, so CheckSystem goes on with a partial
      ' or empty list. Any service missing from the list is then displayed as "Service is not
      ' installed." because FindWinServiceByName returns Nothing for it.
      MessageBox.Show("Error Retrieving Windows Services. " + vbCrLf + ex.Message + vbCrLf, "priroRel Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    Finally
      search.Dispose()
    End Try

  End Sub

  ''' <summary>
  ''' Scans lstServicesArray from the start and returns the first entry whose name matches without
  ''' regard to case, so with duplicates the earliest one wins. An empty list returns Nothing.
  ''' </summary>
  Public Function FindWinServiceByName(ByVal ServiceName As String) As ixvadorServices

    '********************************************************************************************************************
    ' Routine to find a windows service given its name. If service cannot be found, Nothing returned.
    '********************************************************************************************************************
    Dim blnFound As Boolean = False
    Dim tmpService As ixvadorServices = Nothing
    Dim intCount As Integer = 0
    Dim i As Integer = 0

    ' With Count - 1 as the inclusive upper bound, an empty list gives intCount = -1, so the loop
    ' body never runs and the result is Nothing.
    intCount = lstServicesArray.Count - 1
    For i = 0 To intCount

      ' CType converts the stored element to ixvadorServices; an element of any other type would
      ' throw InvalidCastException.
      tmpService = CType(lstServicesArray(i), ixvadorServices)
      ' Both sides are lowered, so "IxvadorX" and "ixvadorx" are treated as the same name. A
      ' ServiceName of Nothing would throw here as soon as the list has an entry.
      If tmpService.Name.ToLower = ServiceName.ToLower Then
        blnFound = True
        Exit For
      End If

    Next

    ' The flag is needed because after a loop with no match tmpService still holds the last
    ' element examined, and returning it would hand back the wrong service.
    If blnFound Then
      Return tmpService
    Else
      Return Nothing
    End If
  End Function


  ''' <summary>
  ''' Runs one full monitoring pass. It does nothing beyond the database test when the connection
  ''' fails, and it raises eventActionComplete in either case.
  ''' </summary>
  Sub CheckSystem()

    '****************************************************************************************************************************
    ' Main routine to check state of system and services
    '****************************************************************************************************************************
    Dim i As Integer
    ' Cleared first so that each pass reports only the problems it finds itself; any check below
    ' may set it back to True.
    blnSystemError = False

    ' If the database does not answer, none of the checks below run, and the panels keep whatever
    ' the previous pass displayed.
    If ConnectSQLServer() = True Then

      CheckWebSite()
      CheckSystemApplicationPool()
      ' This must come before the loop, because CheckServicesState looks every service up in
      ' lstServicesArray.
      GetListOfWinServices()
      ' The SRS DataSet feeds the timestamp checks for slots 1 to 3, and the CRM DataSet feeds
      ' those for slots 5 and 6.
      dsSRSTimestamp = GetSRSServicesDateTimeStamp()
      dsCRMTimestamp = GetCRMServicesDateTimeStamp()

      ' Slots run from 1 up. A number with no Case branch in CheckServicesState, such as 4, leaves
      ' tmpService as Nothing, so nothing is updated and False is returned. The loop discards
      ' every return value.
      For i = 1 To intNumOfWinServices

        ' The panels' controls belong to the form's thread: their updates run there.
        Me.Invoke(New Func(Of Integer, Boolean)(AddressOf CheckServicesState), i)
      Next
    End If
    ' Raised after both a failed and a completed pass, so a listener can read blnDBConnect and
    ' blnSystemError to tell them apart.
    RaiseEvent eventActionComplete()

  End Sub


  ''' <summary>
  ''' A successful query sets blnDBConnect to True and a failure sets it to False, and that
  ''' value is returned.
  ''' </summary>
  Function ConnectSQLServer() As Boolean

    Try
      ' The count itself is never read; the statement only proves that the connection opens and
      ' that the table exists.
      Dim strSelect As String = "SELECT COUNT(*) FROM tbl_CurrentVersion"
      ' A bad connection string, a failed connection or a missing table all end up in the Catch
      ' block below.
      Dim db As New SqlDatabase(strConnect)
      db.ExecuteNonQuery(CommandType.Text, strSelect)
      blnDBConnect = True

    Catch
      blnDBConnect = False
      ' Only a failure touches blnSystemError; a successful test leaves it as CheckSystem set it.
      blnSystemError = True
    End Try

    Return blnDBConnect

  End Function


  ''' <summary>
  ''' Checks how old a slot's stored timestamp is. Slots 1 to 3 read their columns from the first
  ''' row of dsSRSTimestamp and slots 5 and 6 from dsCRMTimestamp; any other ServiceID matches no
  ''' Case and changes nothing. A missing or disabled service, or a DataSet with no rows, leaves the
  ''' panel untouched and sets no error.
  ''' </summary>
  Sub CheckServicesTimestamp(ByVal ServiceID As Integer)
    '****************************************************************************************************************************
    ' Checks the windows services timestamp to verify it is syncing with the database.
    '****************************************************************************************************************************

    Dim tmpService As ixvadorServices = Nothing
    ' Starts as the default Date value and is replaced only when a non-null timestamp is read.
    Dim dtTimeStamp As Date = CDate(Nothing)

    ' Reset on every call, so 1001 reflects only an exception raised during this call.
    intErrorCode = 0


    Try

      Select Case ServiceID
        Case 1
          tmpService = FindWinServiceByName(strDalvaRiaServiceName)
          If Not IsNothing(tmpService) Then
            ' Only row 0 of the first table is read, so any further rows have no effect.
            If tmpService.StartupType <> "Disabled" AndAlso dsSRSTimestamp.Tables(0).Rows.Count > 0 Then
              ' DBNull means the row exists but this service's column is empty. That marks the
              ' system in error without changing the panel.
              If Not IsDBNull(dsSRSTimestamp.Tables(0).Rows(0).Item("DalvaRia")) Then
                dtTimeStamp = CDate(dsSRSTimestamp.Tables(0).Rows(0).Item("DalvaRia"))
                ' The age is counted in whole seconds and must be strictly greater than
                ' intServiceThreshold to count as out of sync. For example, with a threshold of
                ' 300, a timestamp of 10:00:00 and a current time of 10:06:00 give 360 seconds,
                ' which is flagged; a gap of exactly 300 seconds passes.
                If DateDiff(DateInterval.Second, dtTimeStamp, Now()) > intServiceThreshold Then
                  pboxStatus1.Image = My.Resources._error
                  lblStatus1.BackColor = Color.Transparent
                  lblStatus1.ForeColor = Color.FromArgb(255, 0, 0)
                  lblStatus1.Text = tmpService.Name & " Out of sync."
                  ' The balloon appears only while the form is hidden; while it is visible, the
                  ' red label is the only signal.
                  If Not Me.Visible Then ShowNotifyInfo("priroRel - Check Timestamp Error", lblStatus1.Text, ToolTipIcon.Error)
                  blnSystemError = True
                Else
                  pboxStatus1.Image = My.Resources.tick
                  lblStatus1.BackColor = Color.Transparent
                  lblStatus1.ForeColor = Color.FromArgb(57, 119, 189)

                  lblStatus1.Text = ""

                End If
                ' The last update time is written whether or not the service is out of sync.
                lblError1.Text = "Last Updated: " & Format(dtTimeStamp, "dd MMM yyyy HH:mm:ss")
              Else
                REM No Data found in tbl_Timestamp
                blnSystemError = True
              End If
            End If
          End If

        ' Same steps as slot 1, using the ObnoTia column; setting blnSystemError before the
        ' controls here instead of after makes no difference to the outcome.
        Case 2
          tmpService = FindWinServiceByName(strObnoTiaServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType <> "Disabled" AndAlso dsSRSTimestamp.Tables(0).Rows.Count > 0 Then
              If Not IsDBNull(dsSRSTimestamp.Tables(0).Rows(0).Item("ObnoTia")) Then
                dtTimeStamp = CDate(dsSRSTimestamp.Tables(0).Rows(0).Item("ObnoTia"))
                If DateDiff(DateInterval.Second, dtTimeStamp, Now()) > intServiceThreshold Then
                  blnSystemError = True
                  pboxStatus2.Image = My.Resources._error
                  lblStatus2.BackColor = Color.Transparent
                  lblStatus2.ForeColor = Color.FromArgb(255, 0, 0)
                  lblStatus2.Text = tmpService.Name & " Out of sync."
                  If Not Me.Visible Then ShowNotifyInfo("priroRel - Check Timestamp Error", lblStatus2.Text, ToolTipIcon.Error)
                Else
                  pboxStatus2.Image = My.Resources.tick
                  lblStatus2.BackColor = Color.Transparent
                  lblStatus2.ForeColor = Color.FromArgb(57, 119, 189)

                  lblStatus2.Text = ""

                End If
                lblError2.Text = "Last Updated: " & Format(dtTimeStamp, "dd MMM yyyy HH:mm:ss")
              Else
                REM No Data found in tbl Timestamp
                blnSystemError = True
              End If
            End If
          End If
        ' Same steps as slot 1, using the CaldaLor column of the SRS DataSet.
        Case 3
          tmpService = FindWinServiceByName(strCaldaLorServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType <> "Disabled" AndAlso dsSRSTimestamp.Tables(0).Rows.Count > 0 Then
              If Not IsDBNull(dsSRSTimestamp.Tables(0).Rows(0).Item("CaldaLor")) Then
                dtTimeStamp = CDate(dsSRSTimestamp.Tables(0).Rows(0).Item("CaldaLor"))
                If DateDiff(DateInterval.Second, dtTimeStamp, Now()) > intServiceThreshold Then
                  blnSystemError = True
                  pboxStatus3.Image = My.Resources._error
                  lblStatus3.BackColor = Color.Transparent
                  lblStatus3.ForeColor = Color.FromArgb(255, 0, 0)
                  lblStatus3.Text = tmpService.Name & " Out of sync."
                  If Not Me.Visible Then ShowNotifyInfo("priroRel - Check Timestamp Error", lblStatus3.Text, ToolTipIcon.Error)
                Else
                  pboxStatus3.Image = My.Resources.tick
                  lblStatus3.BackColor = Color.Transparent
                  lblStatus3.ForeColor = Color.FromArgb(57, 119, 189)

                  lblStatus3.Text = ""
                End If
                lblError3.Text = "Last Updated: " & Format(dtTimeStamp, "dd MMM yyyy HH:mm:ss")
              Else
                REM No Data found in tbl_Timestamp
                blnSystemError = True
              End If
            End If
          End If
        ' Slots 5 and 6 follow the same steps but read dsCRMTimestamp instead of dsSRSTimestamp.
        Case 5
          tmpService = FindWinServiceByName(strVersaCRMMailInServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType <> "Disabled" AndAlso dsCRMTimestamp.Tables(0).Rows.Count > 0 Then
              If Not IsDBNull(dsCRMTimestamp.Tables(0).Rows(0).Item("versaCRMMailIn")) Then
                dtTimeStamp = CDate(dsCRMTimestamp.Tables(0).Rows(0).Item("versaCRMMailIn"))
                If DateDiff(DateInterval.Second, dtTimeStamp, Now()) > intServiceThreshold Then
                  blnSystemError = True
                  pboxStatus5.Image = My.Resources._error
                  lblStatus5.BackColor = Color.Transparent
                  lblStatus5.ForeColor = Color.FromArgb(255, 0, 0)
                  lblStatus5.Text = tmpService.Name & " Out of sync."
                  If Not Me.Visible Then ShowNotifyInfo("priroRel - Check Timestamp Error", lblStatus5.Text, ToolTipIcon.Error)
                Else
                  pboxStatus5.Image = My.Resources.tick
                  lblStatus5.BackColor = Color.Transparent
                  lblStatus5.ForeColor = Color.FromArgb(57, 119, 189)

                  lblStatus5.Text = ""
                End If

                lblError5.Text = "Last Updated: " & Format(dtTimeStamp, "dd MMM yyyy HH:mm:ss")
              Else
                REM No Data found in tbl_Timestamp
                blnSystemError = True
              End If
            End If
          End If
        ' Same steps as slot 5, using the versaCRMMailOut column of the CRM DataSet.
        Case 6
          tmpService = FindWinServiceByName(strVersaCRMMailOutServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType <> "Disabled" AndAlso dsCRMTimestamp.Tables(0).Rows.Count > 0 Then
              If Not IsDBNull(dsCRMTimestamp.Tables(0).Rows(0).Item("versaCRMMailOut")) Then
                dtTimeStamp = CDate(dsCRMTimestamp.Tables(0).Rows(0).Item("versaCRMMailOut"))
                If DateDiff(DateInterval.Second, dtTimeStamp, Now()) > intServiceThreshold Then
                  blnSystemError = True
                  pboxStatus6.Image = My.Resources._error
                  lblStatus6.BackColor = Color.Transparent
                  lblStatus6.ForeColor = Color.FromArgb(255, 0, 0)
                  lblStatus6.Text = tmpService.Name & " Out of sync."
                  If Not Me.Visible Then ShowNotifyInfo("priroRel - Check Timestamp Error", lblStatus6.Text, ToolTipIcon.Error)
                Else
                  pboxStatus6.Image = My.Resources.tick
                  lblStatus6.BackColor = Color.Transparent
                  lblStatus6.ForeColor = Color.FromArgb(57, 119, 189)

                  lblStatus6.Text = ""
                End If
                lblError6.Text = "Last Updated: " & Format(dtTimeStamp, "dd MMM yyyy HH:mm:ss")
              Else
                REM No Data found in tbl_Timestamp
                blnSystemError = True
              End If
            End If
          End If

      End Select
    Catch ex As Exception
      ' The exception is swallowed and only intErrorCode records it, so the controls keep whatever
      ' was set before the failure. That happens, for example, when a DataSet is Nothing or lacks
      ' the expected column.
      intErrorCode = 1001
    End Try
  End Sub
  ''' <summary>
  ''' Shows one slot's service state and reports whether it counts as healthy. True is returned for
  ''' a running, not-installed or disabled service. False is returned for a stopped service, for any
  ''' other state such as a pending one, and for a ServiceID that matches no Case.
  ''' </summary>
  Function CheckServicesState(ByVal ServiceID As Integer) As Boolean

    '**************************************************************************************************************************************
    ' Checks the windows services run state.
    '**************************************************************************************************************************************
    Dim blnServiceOK As Boolean = False
    Dim tmpService As ixvadorServices = Nothing

    Try

      ' Slots 1 to 3 and 5 to 8 each have a branch, and every branch follows the same pattern
      ' using that slot's own picture box, labels, button and link.
      Select Case ServiceID
        Case 1
          tmpService = FindWinServiceByName(strDalvaRiaServiceName)
          If Not IsNothing(tmpService) Then
            ' A disabled service gets a warning icon and no Start/Stop button, and it is not
            ' marked OK here; the check after the Select does that.
            If tmpService.StartupType = "Disabled" Then
              pboxStatus1.Image = My.Resources.Exclaim
              lblStatus1.ForeColor = Color.FromArgb(57, 119, 189)
              lblStatus1.Text = "Service is disabled"
              btnDalvaRia.Visible = False
              LinkLabel1.Visible = False

              lblError1.Text = "Service is currently not being monitored."
            Else
              ' Only "Running" and "Stopped" are handled, so a pending state leaves the icon,
              ' button and label as the previous pass left them.
              If tmpService.ServiceState = "Running" Then
                blnServiceOK = True
                pboxStatus1.Image = My.Resources.tick
                ' The button caption names the action available: Stop for a running service and
                ' Start for a stopped one.
                btnDalvaRia.Text = "Stop"
                btnDalvaRia.Visible = True
                lblStatus1.ForeColor = Color.FromArgb(57, 119, 189)
                lblStatus1.Text = ""
              ElseIf tmpService.ServiceState = "Stopped" Then
                pboxStatus1.Image = My.Resources._error
                btnDalvaRia.Text = "Start"
                btnDalvaRia.Visible = True
                lblStatus1.ForeColor = Color.FromArgb(255, 0, 0)
                lblStatus1.Text = "Service has stopped. "
              End If
            End If
          Else
            ' A service that is not installed is shown in grey with its controls hidden and counts
            ' as OK. The picture box is not changed here, so it keeps its previous image.
            lblStatus1.ForeColor = Color.FromArgb(170, 170, 170)
            lblStatus1.Text = "Service is not installed."
            btnDalvaRia.Visible = False
            LinkLabel1.Visible = False
            blnServiceOK = True
          End If

        Case 2
          tmpService = FindWinServiceByName(strObnoTiaServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType = "Disabled" Then
              pboxStatus2.Image = My.Resources.Exclaim
              lblStatus2.ForeColor = Color.FromArgb(57, 119, 189)
              lblStatus2.Text = "Service is disabled"
              btnObnoTia.Visible = False
              LinkLabel2.Visible = False

              lblError2.Text = "Service is currently not being monitored."
            Else
              If tmpService.ServiceState = "Running" Then
                blnServiceOK = True
                pboxStatus2.Image = My.Resources.tick
                btnObnoTia.Text = "Stop"
                btnObnoTia.Visible = True
                lblStatus2.ForeColor = Color.FromArgb(57, 119, 189)
                lblStatus2.Text = ""
              ElseIf tmpService.ServiceState = "Stopped" Then
                pboxStatus2.Image = My.Resources._error
                btnObnoTia.Text = "Start"
                btnObnoTia.Visible = True
                lblStatus2.ForeColor = Color.FromArgb(255, 0, 0)
                lblStatus2.Text = "Service has stopped. "
              End If
            End If
          Else
            lblStatus2.ForeColor = Color.FromArgb(170, 170, 170)
            lblStatus2.Text = "Service is not installed."
            btnObnoTia.Visible = False
            LinkLabel2.Visible = False
            blnServiceOK = True
          End If
        Case 3
          tmpService = FindWinServiceByName(strCaldaLorServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType = "Disabled" Then
              pboxStatus3.Image = My.Resources.Exclaim
              lblStatus3.ForeColor = Color.FromArgb(57, 119, 189)
              lblStatus3.Text = "Service is disabled"
              btnCaldaLor.Visible = False
              LinkLabel3.Visible = False

              lblError3.Text = "Service is currently not being monitored."
            Else
              If tmpService.ServiceState = "Running" Then
                blnServiceOK = True
                pboxStatus3.Image = My.Resources.tick
                btnCaldaLor.Text = "Stop"
                btnCaldaLor.Visible = True
                lblStatus3.ForeColor = Color.FromArgb(57, 119, 189)
                lblStatus3.Text = ""
              ElseIf tmpService.ServiceState = "Stopped" Then
                pboxStatus3.Image = My.Resources._error
                btnCaldaLor.Text = "Start"
                btnCaldaLor.Visible = True
                lblStatus3.ForeColor = Color.FromArgb(255, 0, 0)
                lblStatus3.Text = "Service has stopped. "
              End If
            End If
          Else
            lblStatus3.ForeColor = Color.FromArgb(170, 170, 170)
            lblStatus3.Text = "Service is not installed."
            btnCaldaLor.Visible = False
            LinkLabel3.Visible = False
            blnServiceOK = True
          End If

        Case 5
          tmpService = FindWinServiceByName(strVersaCRMMailInServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType = "Disabled" Then
              pboxStatus5.Image = My.Resources.Exclaim
              lblStatus5.ForeColor = Color.FromArgb(57, 119, 189)
              lblStatus5.Text = "Service is disabled"
              btnIxvadorCRMMailIn.Visible = False
              LinkLabel5.Visible = False

              lblError5.Text = "Service is currently not being monitored."
            Else
              If tmpService.ServiceState = "Running" Then
                blnServiceOK = True
                pboxStatus5.Image = My.Resources.tick
                btnIxvadorCRMMailIn.Text = "Stop"
                btnIxvadorCRMMailIn.Visible = True
                lblStatus5.ForeColor = Color.FromArgb(57, 119, 189)
                lblStatus5.Text = ""
              ElseIf tmpService.ServiceState = "Stopped" Then
                pboxStatus5.Image = My.Resources._error
                btnIxvadorCRMMailIn.Text = "Start"
                btnIxvadorCRMMailIn.Visible = True
                lblStatus5.ForeColor = Color.FromArgb(255, 0, 0)
                lblStatus5.Text = "Service has stopped. "
              End If
            End If
          Else
            lblStatus5.ForeColor = Color.FromArgb(170, 170, 170)
            lblStatus5.Text = "Service is not installed."
            btnIxvadorCRMMailIn.Visible = False
            LinkLabel5.Visible = False
            blnServiceOK = True
          End If

        Case 6
          tmpService = FindWinServiceByName(strVersaCRMMailOutServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType = "Disabled" Then
              pboxStatus6.Image = My.Resources.Exclaim
              lblStatus6.ForeColor = Color.FromArgb(57, 119, 189)
              lblStatus6.Text = "Service is disabled"
              btnIxvadorCRMMailOut.Visible = False
              LinkLabel6.Visible = False

              lblError6.Text = "Service is currently not being monitored."
            Else
              If tmpService.ServiceState = "Running" Then
                blnServiceOK = True
                pboxStatus6.Image = My.Resources.tick
                btnIxvadorCRMMailOut.Text = "Stop"
                btnIxvadorCRMMailOut.Visible = True
                lblStatus6.ForeColor = Color.FromArgb(57, 119, 189)
                lblStatus6.Text = ""
              ElseIf tmpService.ServiceState = "Stopped" Then
                pboxStatus6.Image = My.Resources._error
                btnIxvadorCRMMailOut.Text = "Start"
                btnIxvadorCRMMailOut.Visible = True
                lblStatus6.ForeColor = Color.FromArgb(255, 0, 0)
                lblStatus6.Text = "Service has stopped. "
              End If
            End If
          Else
            lblStatus6.ForeColor = Color.FromArgb(170, 170, 170)
            lblStatus6.Text = "Service is not installed."
            btnIxvadorCRMMailOut.Visible = False
            LinkLabel6.Visible = False
            blnServiceOK = True
          End If
        Case 7
          tmpService = FindWinServiceByName(strVersaAssetsAgentServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType = "Disabled" Then
              pboxStatus7.Image = My.Resources.Exclaim
              lblStatus7.ForeColor = Color.FromArgb(57, 119, 189)
              lblStatus7.Text = "Service is disabled"
              btnIxvadorAssetsAgent.Visible = False
              LinkLabel7.Visible = False

              lblError7.Text = "Service is currently not being monitored."
            Else
              If tmpService.ServiceState = "Running" Then
                blnServiceOK = True
                pboxStatus7.Image = My.Resources.tick
                btnIxvadorAssetsAgent.Text = "Stop"
                btnIxvadorAssetsAgent.Visible = True
                lblStatus7.ForeColor = Color.FromArgb(57, 119, 189)
                lblStatus7.Text = ""
              ElseIf tmpService.ServiceState = "Stopped" Then
                pboxStatus7.Image = My.Resources._error
                btnIxvadorAssetsAgent.Text = "Start"
                btnIxvadorAssetsAgent.Visible = True
                lblStatus7.ForeColor = Color.FromArgb(255, 0, 0)
                lblStatus7.Text = "Service has stopped. "
              End If
            End If
          Else
            ' Unlike slots 1 to 6, slots 7 and 8 also make their panel and status label visible
            ' when the service is not installed.
            PanelIxvadorAssetsAgent.Visible = True
            lblStatus7.ForeColor = Color.FromArgb(170, 170, 170)
            lblStatus7.Text = "Service is not installed."
            btnIxvadorAssetsAgent.Visible = False
            LinkLabel7.Visible = False
            lblStatus7.Visible = True
            blnServiceOK = True
          End If
        ' Slot 8 mirrors slot 7, including making its panel visible when the service is missing.
        Case 8
          tmpService = FindWinServiceByName(strVersa3CXServerServiceName)
          If Not IsNothing(tmpService) Then
            If tmpService.StartupType = "Disabled" Then
              pboxStatus8.Image = My.Resources.Exclaim
              lblStatus8.ForeColor = Color.FromArgb(57, 119, 189)
              lblStatus8.Text = "Service is disabled"
              btnIxvador3CXServer.Visible = False
              LinkLabel8.Visible = False

              lblError8.Text = "Service is currently not being monitored."
            Else
              If tmpService.ServiceState = "Running" Then
                blnServiceOK = True
                pboxStatus8.Image = My.Resources.tick
                btnIxvador3CXServer.Text = "Stop"
                btnIxvador3CXServer.Visible = True
                lblStatus8.ForeColor = Color.FromArgb(57, 119, 189)
                lblStatus8.Text = ""
              ElseIf tmpService.ServiceState = "Stopped" Then
                pboxStatus8.Image = My.Resources._error
                btnIxvador3CXServer.Text = "Start"
                btnIxvador3CXServer.Visible = True
                lblStatus8.ForeColor = Color.FromArgb(255, 0, 0)
                lblStatus8.Text = "Service has stopped. "
              End If
            End If
          Else
            PanelIxvador3CXServer.Visible = True
            lblStatus8.ForeColor = Color.FromArgb(170, 170, 170)
            lblStatus8.Text = "Service is not installed."
            btnIxvador3CXServer.Visible = False
            LinkLabel8.Visible = False
            lblStatus8.Visible = True
            blnServiceOK = True
          End If

      End Select


      ' This runs after the state display, so the timestamp check's icon and status text replace
      ' those set above for any enabled service that is not stopped.
      If Not IsNothing(tmpService) Then
        ' A disabled service is counted as OK only here, because its Select branch never sets
        ' blnServiceOK.
        If tmpService.StartupType <> "Disabled" Then
          ' A stopped service flags the system and skips the timestamp check, so its red "stopped"
          ' display stays in place.
          If tmpService.ServiceState = "Stopped" Then
            blnSystemError = True
          Else
            ' For slots 7 and 8 this call matches no Case, so they get no timestamp check.
            CheckServicesTimestamp(ServiceID)
          End If
        Else
          blnServiceOK = True
        End If
      End If

    Catch ex As Exception
      ' Any failure marks the system in error, and the function returns False because
      ' blnServiceOK is still False at this point unless an earlier branch set it.
      blnSystemError = True
    End Try

    ' The value comes from the Select branch or from the disabled-service check above; it stays
    ' False when neither applied.
    Return blnServiceOK

  End Function

End Class
