' Edits two XML configuration files through a settings dialog. On load it fills its controls from
' the running application's connection string and app settings through ConfigurationManager. On
' OK, SaveConfiguration reopens each config file as raw XML, walks the connectionStrings and
' appSettings entries, matches them by name or key, overwrites their value attributes from the
' controls and saves the file in place. The shared IsConfigSave flag records that a save happened,
' and the shared ConnectionString property holds a value for other code.
Imports System.Configuration
Imports System.IO
Imports System.Xml
Public Class SystemConfig

    ''' <summary>
    ''' Only the ConnectionString property reads or writes this, and nothing in this class assigns
    ''' it.
    ''' </summary>
    Dim Shared _strConnectionString As String = String.Empty
    ''' <summary>
    ''' Set to True after any successful file save and never reset here, so it stays True for the
    ''' rest of the process.
    ''' </summary>
    Dim Shared _blnConfigSave As Boolean = False

    Public Shared Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal value As String)
            _strConnectionString = value
        End Set
    End Property

    Public Shared Property IsConfigSave() As Boolean
        Get
            Return _blnConfigSave
        End Get
        Set(ByVal value As Boolean)
            _blnConfigSave = value
        End Set
    End Property

    Private Sub SystemConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' If the named connection string is missing, the indexer yields Nothing and reading
        ' ConnectionString on it throws.
        txtSQLConnectionString.Text = ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString
        ' CInt throws on non-numeric text, and assigning a number outside the control's Minimum to
        ' Maximum range throws ArgumentOutOfRangeException.
        numRefreshRate.Value = CInt(ConfigurationManager.AppSettings("RefreshRate"))
        numErrorThreshold.Value = CInt(ConfigurationManager.AppSettings("ErrorThreshold"))
        numErrorThresholdReset.Value = CInt(ConfigurationManager.AppSettings("ErrorThresholdReset"))
        numServiceThreshold.Value = CInt(ConfigurationManager.AppSettings("ServiceThreshold"))

        ' Converting to Boolean and back normalises the stored text, so "true" selects the item
        ' "True"; the combo boxes need items spelled "True" and "False" for a match.
        cboxRestartFailedService.SelectedItem = (CType(ConfigurationManager.AppSettings("RestartFailedService"), Boolean)).ToString
        cboxLogMemory.SelectedItem = (CType(ConfigurationManager.AppSettings("LogMemoryUsage"), Boolean)).ToString

        txtMailFrom.Text = ConfigurationManager.AppSettings("MailFrom")

        txtServiceMonitor.Text = ConfigurationManager.AppSettings("CustomServiceName")
        txtDalvaRia.Text = ConfigurationManager.AppSettings("dalvaRiaServiceName")
        txtObnoTia.Text = ConfigurationManager.AppSettings("obnoTiaServiceName")
        txtCaldaLor.Text = ConfigurationManager.AppSettings("caldaLorServiceName")
        txtIxvadorCRMMailIn.Text = ConfigurationManager.AppSettings("versaCRMMailInServiceName")
        txtIxvadorCRMMailOut.Text = ConfigurationManager.AppSettings("versaCRMMailOutServiceName")
    End Sub


    ''' <summary>
    ''' Does nothing when the file does not exist, leaving the save flag unchanged.
    ''' </summary>
    Public Sub SaveConfiguration(ByVal configFile As String)
        Dim strConfigFile As String = configFile
        If File.Exists(strConfigFile) Then
            Dim objAttributes As XmlAttributeCollection
            Dim objCurrentAttribute As XmlAttribute = Nothing
            Dim objValueAttribute As XmlAttribute = Nothing
            Dim strAttribNameA As String = String.Empty
            Dim strAttribNameV As String = String.Empty

            Dim xmlConfig As XmlDocument = New XmlDocument()
            xmlConfig.Load(strConfigFile)

            ' If the element is absent, Item(0) is Nothing and the For Each below throws outside
            ' any Try, so the exception reaches the caller.
            Dim rootElem As XmlElement = DirectCast(xmlConfig.GetElementsByTagName("connectionStrings").Item(0), XmlElement)
            Dim configNode As XmlNode

            For Each configNode In rootElem
                objAttributes = configNode.Attributes
                Try
                    ' Skips nodes such as #comment and #text, whose Attributes collection is
                    ' Nothing.
                    If (InStr(configNode.Name, "#", Microsoft.VisualBasic.CompareMethod.Text) = 0) Then
                        For Each objCurrentAttribute In objAttributes
                            If (String.Compare(objCurrentAttribute.Name, "name") = 0) Then
                                strAttribNameA = objCurrentAttribute.InnerXml.ToString
                            End If
                            If (String.Compare(objCurrentAttribute.Name, "connectionString") = 0) Then
                                objValueAttribute = objCurrentAttribute
                            End If
                        Next

                        If (String.Compare(strAttribNameA, "SqlServerConnectionString") = 0) Then
                            ' An empty text box keeps the stored connection string, and Exit For
                            ' stops at the first matching entry.
                            If txtSQLConnectionString.Text <> "" Then
                                objValueAttribute.Value = txtSQLConnectionString.Text
                            End If
                            Exit For
                        End If
                    End If
                Catch ex As Exception
                    ' Exit For only abandons this section; the appSettings pass and the Save still
                    ' run, so edits made so far are written.
                    MessageBox.Show("Error saving SQL connection string. " & vbCrLf & ex.Message & vbCrLf, "priroRel System Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit For
                End Try
            Next

            Dim rootElem2 As XmlElement = DirectCast(xmlConfig.GetElementsByTagName("appSettings").Item(0), XmlElement)
            Dim configNode2 As XmlNode = Nothing

            For Each configNode2 In rootElem2
                objAttributes = configNode2.Attributes
                Try
                    ' The appSettings pass uses the same node guard, but it matches on key and
                    ' value attributes instead of name and connectionString.
                    If (InStr(configNode2.Name, "#", Microsoft.VisualBasic.CompareMethod.Text) = 0) Then
                        For Each objCurrentAttribute In objAttributes
                            If (String.Compare(objCurrentAttribute.Name, "key") = 0) Then
                                strAttribNameA = objCurrentAttribute.InnerXml.ToString
                            End If
                            If (String.Compare(objCurrentAttribute.Name, "value") = 0) Then
                                objValueAttribute = objCurrentAttribute
                            End If
                        Next

                        ' Keys not listed keep their file value. Unlike the connection string, an
                        ' empty text box here writes an empty value.
                        Select Case strAttribNameA
                            Case "CustomServiceName"
                                objValueAttribute.Value = txtServiceMonitor.Text
                            Case "RefreshRate"
                                ' The Decimal is turned into text, so a control showing 30 writes
                                ' "30".
                                objValueAttribute.Value = CType(numRefreshRate.Value, String)
                            Case "ErrorThreshold"
                                objValueAttribute.Value = CType(numErrorThreshold.Value, String)
                            Case "ErrorThresholdReset"
                                objValueAttribute.Value = CType(numErrorThresholdReset.Value, String)
                            Case "ServiceThreshold"
                                objValueAttribute.Value = CType(numServiceThreshold.Value, String)
                            Case "RestartFailedService"
                                ' SelectedItem is an Object and is converted to the attribute's
                                ' String, giving "True" or "False" for the items loaded above.
                                objValueAttribute.Value = cboxRestartFailedService.SelectedItem
                            Case "LogMemoryUsage"
                                objValueAttribute.Value = cboxLogMemory.SelectedItem
                            Case "MailFrom"
                                objValueAttribute.Value = txtMailFrom.Text
                            Case "dalvaRiaServiceName"
                                objValueAttribute.Value = txtDalvaRia.Text
                            Case "obnoTiaServiceName"
                                objValueAttribute.Value = txtObnoTia.Text
                            Case "caldaLorServiceName"
                                objValueAttribute.Value = txtCaldaLor.Text
                            Case "versaCRMMailInServiceName"
                                objValueAttribute.Value = txtIxvadorCRMMailIn.Text
                            Case "versaCRMMailOutServiceName"
                                objValueAttribute.Value = txtIxvadorCRMMailOut.Text
                        End Select
                    End If
                Catch ex As Exception
                    MessageBox.Show("Error saving configuration file. " & vbCrLf & ex.Message & vbCrLf, "priroRel System Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit For
                End Try
            Next

            ' Overwrites the file in place, then raises the shared flag for other code to read
            ' through IsConfigSave.
            xmlConfig.Save(strConfigFile)
            SystemConfig._blnConfigSave = True
        End If
    End Sub

    ''' <summary>
    ''' Closes without writing anything, so IsConfigSave stays as it was.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the running executable's own config first; an exception from this call is not caught
    ''' here, so the form stays open and the second file is skipped.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        'Save priroRel.exe.config
        Me.SaveConfiguration(Windows.Forms.Application.ExecutablePath & ".config")

        'Save versaSRSServiceMonitor.exe.config
        Try
            ' The second file is looked up in the executable's folder, whatever the working
            ' directory. Any exception from it is swallowed so the dialog still closes.
            Me.SaveConfiguration(Windows.Forms.Application.StartupPath & "\versaSRSServiceMonitor.exe.config")
        Catch

        End Try

        ' The form closes even when the second file is missing, because SaveConfiguration returns
        ' silently in that case.
        Me.Close()

    End Sub

    Private Sub lnkConnect_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkConnect.LinkClicked
        ' ShowDialog blocks this form until the SQLConnect form is closed.
        SQLConnect.ShowDialog()
    End Sub
End Class
