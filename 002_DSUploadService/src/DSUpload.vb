Imports System.ServiceProcess
Imports System.IO
Imports System.Web.Services
Imports System.Configuration
Imports System.Reflection
Imports BrinoTor.GeneralRoutines
Imports LorneZa.OLEDBDataServices
Imports DalneTec.ErrorLog
Imports BradaTor.EmailManager
Imports System.Configuration.ConfigurationSettings
Imports RDMFTPClient.FtpClient
Imports System.Collections.Specialized

''' <summary>
''' Windows service that, on each timer tick, applies the returned status file to the staging
''' database, uploads the next batch of documents and metadata by FTP, and then calls the remote web
''' service.
''' </summary>
Public Class DSUpload
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New DSUpload}

        ' Blocks until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents EventLog1 As System.Diagnostics.EventLog
    Friend WithEvents Timer1 As System.Timers.Timer
    ''' <summary>
    ''' Set to True once the stall email has been attempted in this run. The Catch block checks it
    ''' to avoid sending a second, error email.
    ''' </summary>
    Dim blnGenEmail As Boolean

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog
        Me.Timer1 = New System.Timers.Timer
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()

        '
        'EventLog1
        '
        Me.EventLog1.Log = "DSUpload Log"
        Me.EventLog1.Source = "DSUpload Service"

        '
        'Timer1
        '
        Me.Timer1.Enabled = False

        '
        'DSUpload
        '
        Me.ServiceName = "DSUpload"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    ''' <summary>
    ''' Recreated on each run, so a change to blnTraceSwitch in the config takes effect without
    ''' restarting the service. The switch is off when the config does not define it.
    ''' </summary>
    Private swBoolean As BooleanSwitch
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' The Interval setting is in milliseconds. A missing or non-numeric value throws here, and
        ' the service fails to start.
        Timer1.Interval = CDbl(ConfigurationSettings.AppSettings("Interval"))
        Timer1.Enabled = True
        Timer1.Start()
    End Sub

    ''' <summary>
    ''' A run that is already in progress is not interrupted. It finishes on its own thread.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Timer1.Enabled = False
    End Sub
    ''' <summary>
    ''' Raised on a thread-pool thread every Interval. The timer does not wait for the previous run
    ''' to finish first.
    ''' </summary>
    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        EventLog1.WriteEntry("DSUpload service started on " & Date.Now.ToString(), EventLogEntryType.Information)
        Dim fs As FileStream, tl As TextWriterTraceListener
        ' The name is built from day, month and two-digit year, so there is one trace file per day
        ' and every run that day appends to it.
        Dim strLogFile As String = "\DSUpload" & Date.Now.ToString("ddMMyy") & ".txt"
        swBoolean = New BooleanSwitch("blnTraceSwitch", "Controls DSUpload Tracing")
        ' This is opened before the Try block. If the file cannot be opened, nothing is logged or
        ' emailed by the handler below, and the Finally block does not run.
        fs = New FileStream(ConfigurationSettings.AppSettings("ErrorLogPath") & strLogFile, FileMode.Append)
        tl = New TextWriterTraceListener(fs)
        Try
            ' Trace.Listeners is shared by the whole process. The Finally block removes this
            ' listener so listeners do not pile up across runs.
            Trace.Listeners.Add(tl)
            Trace.AutoFlush = True
            Trace.WriteLineIf(swBoolean.Enabled, "----------------------------------------------------------------")
            Trace.WriteLineIf(swBoolean.Enabled, "1- DSUpload service started on " & Date.Now.ToString)

            Dim PublishPath As String = ConfigurationSettings.AppSettings("PublishDocPath")
            Dim StagingUpdatePath As String = ConfigurationSettings.AppSettings("StagingUpdatePath")
            Dim PublishDB As String = ConfigurationSettings.AppSettings("dbStaging")
            Dim PublishTblName As String = ConfigurationSettings.AppSettings("PublishTableName")
            Dim strField As String = ConfigurationSettings.AppSettings("FilePathField")
            Dim intBatchSize As Integer = CInt(ConfigurationSettings.AppSettings("BatchSize"))

            Trace.WriteLineIf(swBoolean.Enabled, "2- Retrive Application Configuration Settings.")
            ' Reset on every run, because the field outlives the run.
            blnGenEmail = False

            Dim m_objStaging As RDMWebService.PlanNetDocManagement
            Dim m_strCmd, m_strUpdateFile As String
            'Read update xml file, remotely, to update staging database with newly returned status file
            ftpDownloadFile(StagingUpdatePath)

            ' This path must match the target that ftpDownloadFile writes.
            m_strUpdateFile = StagingUpdatePath + "\UpdateStagingData.xml"
            ' The missing-folder check comes after the download attempt. It aborts the whole run,
            ' uploads included.
            If Directory.Exists(StagingUpdatePath) = True Then
                If File.Exists(m_strUpdateFile) = True Then
                    Trace.WriteLineIf(swBoolean.Enabled, "5- Staging database update is available.")
                    Dim dsUpdateFile As New dsUpdateStaging
                    dsUpdateFile.ReadXml(m_strUpdateFile, System.Data.XmlReadMode.IgnoreSchema)

                    Trace.WriteLineIf(swBoolean.Enabled, "6- Populate dataset with returned XML file (update file for dbstaging).")
                    Dim VTblRow As dsUpdateStaging.VTblUpdateStagingRow
                    Dim intStatus As Integer
                    ' Returned status 1 becomes 2 and 3 becomes 4. Any other value gives 0.
                    For Each VTblRow In dsUpdateFile.Tables(0).Rows
                        intStatus = 0
                        'Update with new status, if it is success(2 on staging db) or fail(4 on staging db)
                        If VTblRow.PublishStatus = 1 Then
                            intStatus = 2
                        ElseIf VTblRow.PublishStatus = 3 Then
                            intStatus = 4
                        End If

                        m_strCmd = "Update " & PublishTblName & " SET PublishStatus = " & intStatus & ", StatusDate=Now() Where FileID = " & VTblRow.FileID
                        RunActionQuery(m_strCmd)
                        ' The audit row stores the returned status as OldStatus and the mapped
                        ' staging status as NewStatus.
                        m_strCmd = "Insert into PublishAuditEvents(FileID, OldStatus, NewStatus) values (" & VTblRow.FileID & "," & VTblRow.PublishStatus & "," & intStatus & ")"
                        RunActionQuery(m_strCmd)
                    Next
                    ' The file is deleted only after every row is applied. If a query throws, the
                    ' file stays in the folder.
                    File.Delete(m_strUpdateFile)

                    ' Clearing the flag on every row releases the lock set after the last upload,
                    ' so the next batch may be sent.
                    m_strCmd = "UPDATE TblWebServiceStatus SET ServiceStatus = 0"
                    RunActionQuery(m_strCmd)

                    Trace.WriteLineIf(swBoolean.Enabled, "7- Update staging database with returned XML file and set ServiceStatus flag = 0.")
                    EventLog1.WriteEntry("Update staging database with returned XML file", EventLogEntryType.Information)
                End If
            Else
                Trace.WriteLineIf(swBoolean.Enabled, "5- Folder for staging database update, with returned XML file does not exist.")
                Throw New Exception("Folder for staging database update, with returned XML file does not exist.")
            End If
            'first check switch transferFile. If true, transfer published files to remote server
            If ConfigurationSettings.AppSettings("transferFile").ToLower = "true" And Directory.Exists(PublishPath) Then
                'Get a record set of the publish staging database
                Dim DS As New DataSet
                ' Uploads go ahead only when the table has no row or ServiceStatus is 0. Otherwise
                ' the previous batch is still waiting for its returned status file.
                RunDatasetQuery("Select * from TblWebServiceStatus", DS)

                Trace.WriteLineIf(swBoolean.Enabled, "8- Check web service status flag")
                'Check the ServiceStatus flag first, If it is no or first time execute, proceed with this service
                If DS.Tables(0).Rows.Count = 0 OrElse DS.Tables(0).Rows(0).Item("ServiceStatus") = 0 Then
                    '--------------------------------------------------------------------------------------------------
                    Dim strSpecificDocumentIDs As String = ""
                    ' Counts documents whose file is missing. These are taken off the query2 batch
                    ' size so that both queries stay within BatchSize.
                    Dim intNumOfInvalidDocuments As Integer = 0

                    '1. Run query1 to find the first XXXX published documents that need to be uploadded. Next time it runs: It will get the next...
                    '2. Run query2 to find the first XXXX published documents that need to be uploadded and another run for unpublished meta data
                    '3. Set ServiceStatus flag = 1
                    '4. Generate the load file.
                    '5. Call UpdateData, XXXX times, to upload metadata into the planet database.
                    '__________________________________________________________________________________________________
                    '6. Run a query to check on Response file with the updated the Publish table if needed
                    Dim m_strSql As String
                    '1. Run query1 (it is select top XXXXXX record of complete transcripts to upload from the Publish table, 
                    'for newly published documents only that will periodically run: get all the newly published documents ( that the PublishStatus = 1, 
                    'and for each document that has a valid destination and has a file path
                    m_strSql = "SELECT TOP " & intBatchSize & " * from " & PublishTblName & " WHERE " & strField & " <>  """" and PublishStatus not in (2,4) Order BY FileID"

                    ' Query1 takes at most BatchSize rows with a file path and a status other than
                    ' 2 or 4. It orders them by FileID, so each run takes the lowest pending IDs.
                    Dim Query1 As New DataSet

                    RunDatasetQuery(m_strSql, Query1)
                    If Query1.Tables(0).Rows.Count = 0 Then
                        Trace.WriteLineIf(swBoolean.Enabled, "9- There is no published documnet to transfer.")
                    Else
                        Trace.WriteLineIf(swBoolean.Enabled, "10- Run query1 and get all the newly published documents.")

                        '2. Transfer the published docs that meets all previous criterias on the staging server to the APS server using FTP
                        Dim row As DataRow
                        Dim strSql As String
                        ' Only status 1 rows carry a document file. Other statuses send metadata
                        ' only, through query2.
                        For Each row In Query1.Tables(0).Select("PublishStatus = 1")
                            ' A missing file keeps its status, so it is picked up again next run.
                            ' Its FileID is excluded from query2 so its metadata is not sent
                            ' without the document.
                            If File.Exists(CStr(row(strField))) Then
                                'transfer this file
                                ftpTransferFile(CStr(row(strField))) 'Transfer file to the remote server via FTP
                                'Save the new published status in the Audit table
                                strSql = "insert into PublishAuditEvents(FileID, NewStatus) values (" & row("FileID") & "," & row("PublishStatus") & ")"
                                RunActionQuery(strSql)
                            Else
                                'Do not transfer this file, I will try later (invalid destination for now) add FileId to SpecificDocumentIDs; to excute query2 with a subset
                                strSpecificDocumentIDs = strSpecificDocumentIDs & row("FileID") & ","
                                intNumOfInvalidDocuments += 1
                            End If
                        Next

                        If strSpecificDocumentIDs.Length > 0 Then
                            ' Drops the trailing comma for the IN list, so "12,15," becomes
                            ' "12,15".
                            strSpecificDocumentIDs = Left(strSpecificDocumentIDs, Len(strSpecificDocumentIDs) - 1)
                        End If

                        ' Written even when some files were skipped for being missing.
                        Trace.WriteLineIf(swBoolean.Enabled, "10- Successfully transfered all published documnet")
                        EventLog1.WriteEntry("Successfully transfered all published documnet", EventLogEntryType.Information)

                    End If
                    Query1.Dispose()

                    '3. Second run query2 (it is select the rest of top XXXXXX record of metadata only records from the Publish table, for both newly published documents and unpublish requested. Newly published documents (that PublishStatus = 1), and unpublish requested (that has PublishStatus in (3, 5))
                    m_strSql = "SELECT TOP " & intBatchSize - intNumOfInvalidDocuments & " * from " & PublishTblName
                    m_strSql = m_strSql & " WHERE PublishStatus in (1,3)"
                    If strSpecificDocumentIDs.Length > 0 Then
                        m_strSql = m_strSql & " AND FileID Not IN (" & strSpecificDocumentIDs & ")"
                    End If
                    m_strSql = m_strSql & " AND " & strField & " <> """" Order BY FileID"
                    Dim Query2 As New DataSet
                    RunDatasetQuery(m_strSql, Query2)
                    If Query2.Tables(0).Rows.Count = 0 Then
                        Trace.WriteLineIf(swBoolean.Enabled, "12- There is no published documnet metadata to transfer.")
                    Else
                        Trace.WriteLineIf(swBoolean.Enabled, "13- Run query2 and get all the [newly published] and [unpublish requested] documents.")
                        Dim m_strOSFileName As String
                        m_strOSFileName = PublishPath & "\DSUploadMetaData.xml"
                        ' The returned path, not the one built above, is the one transferred and
                        ' deleted.
                        m_strOSFileName = TransformDSIntoXMLFile(Query2, m_strOSFileName)
                        Trace.WriteLineIf(swBoolean.Enabled, "14- Transformed it into DSUploadMetaData.xml file.")
                        '4. Transfer Meta Data XML documents that are not missing to the APS server using FTP
                        ftpTransferFile(m_strOSFileName) 'Transfer metadata file for database update
                        Trace.WriteLineIf(swBoolean.Enabled, "15- Successfully transfered DSUploadMetaData.XML file to populate the plannet database.")
                        'Write an entry to the event log.
                        EventLog1.WriteEntry("Successfully transfered MetaDataXML file to populate the plannet database", EventLogEntryType.Information)
                        'Delete the metedata file after transfer
                        File.Delete(m_strOSFileName)
                        'Set ServiceStatus flag = 1 (for each run)
                        Dim m_dsServiceStatus As New DataSet
                        ' The flag is set to 1 only after the metadata file is sent. It blocks
                        ' further uploads until a returned status file resets it to 0.
                        RunDatasetQuery("Select * from TblWebServiceStatus", m_dsServiceStatus)
                        If m_dsServiceStatus.Tables(0).Rows.Count > 0 Then
                            m_strCmd = "UPDATE TblWebServiceStatus SET ServiceStatus = 1, LastExecuted=Now()"
                        Else
                            ' On the first run the table is empty, so the flag row is created.
                            m_strCmd = "INSERT INTO TblWebServiceStatus(ServiceStatus, LastExecuted) VALUES (1,Now())"
                        End If
                        m_dsServiceStatus.Dispose()
                        RunActionQuery(m_strCmd)

                        Trace.WriteLineIf(swBoolean.Enabled, "16- Set web service status flag = 1.")
                        '6. Once the metadata loaded into the palnet database successfully, start a web service to update publish table.
                        Trace.WriteLineIf(swBoolean.Enabled, "17- RDM-Webservice started on " & Date.Now.ToString())
                        EventLog1.WriteEntry("RDM-Webservice started on " & Date.Now.ToString(), EventLogEntryType.Information)
                        m_objStaging = New RDMWebService.PlanNetDocManagement
                        ' The timeout is in milliseconds, so 120000 is two minutes. StartService
                        ' blocks until the server replies or the timeout expires.
                        m_objStaging.Timeout = 120000
                        m_objStaging.StartService()
                        ' If StartService throws, the flag stays at 1 and later runs take the
                        ' stall branch.
                        m_objStaging.Dispose()
                        m_objStaging = Nothing
                        Trace.WriteLineIf(swBoolean.Enabled, "18- RDM-Webservice completed successfully on " & Date.Now.ToString())
                        EventLog1.WriteEntry("RDM-Webservice completed successfully on " & Date.Now.ToString(), EventLogEntryType.Information)
                    End If
                    Query2.Dispose()
                Else
                    Dim dtStartDate As Date
                    ' A null LastExecuted makes CDate throw, and the run ends in the error
                    ' handler.
                    dtStartDate = CDate(DS.Tables(0).Rows(0).Item("LastExecuted"))
                    ' Example: a flag set 121 minutes ago sends the stall email. The email repeats
                    ' on every run until the flag is reset.
                    If DateDiff(DateInterval.Minute, dtStartDate, Now()) > 120 Then
                        blnGenEmail = True
                        Sendemail(ConfigurationSettings.AppSettings("wsto"), ConfigurationSettings.AppSettings("wsfrom"), _
                                    ConfigurationSettings.AppSettings("wssubject"), ConfigurationSettings.AppSettings("wsdynamiccontent"), _
                                    ConfigurationSettings.AppSettings("wsfilename"))
                    End If
                End If
                DS.Dispose()
                Trace.WriteLineIf(swBoolean.Enabled, "19- DSUpload service completed successfully on " & Date.Now.ToString() & vbCrLf)
                EventLog1.WriteEntry("DSUpload service completed successfully on " & Date.Now.ToString(), EventLogEntryType.SuccessAudit)
            Else
                Trace.WriteLineIf(swBoolean.Enabled, "8- Folder for publish documents does not exist.")
                ' Any staging update from this run has already been applied before this throw.
                Throw New Exception("Folder for publish documents does not exist.")
            End If
        Catch ex As Exception
            Dim strError As String = "Error occur in DSUpload service : " & ex.Message
            Dim m_objError As Object = New DalneTec.ErrorLog("DSError", _
                                ConfigurationSettings.AppSettings("ErrorLogPath"), "DSUploadService")
            EventLog1.WriteEntry(strError, EventLogEntryType.Error)
            m_objError.WriteError(strError)

            ' If the stall email itself threw, no error email is tried, so one run sends at most
            ' one email.
            If blnGenEmail = False Then
                ' Nested so that a mail failure is logged here and cannot escape the timer
                ' handler.
                Try
                    Sendemail(ConfigurationSettings.AppSettings("erto"), _
                                ConfigurationSettings.AppSettings("erfrom"), _
                                ConfigurationSettings.AppSettings("ersubject"), _
                                strError, _
                                ConfigurationSettings.AppSettings("erfilename"))
                Catch err As Exception
                    Dim strErr As String = "Error occur in DSUpload service : " & err.Message
                    Dim m_objErrLog As Object = New DalneTec.ErrorLog("DSError", _
                                ConfigurationSettings.AppSettings("ErrorLogPath"), "DSUploadService")
                    EventLog1.WriteEntry(strErr, EventLogEntryType.Error)
                    m_objErrLog.WriteError(strErr)
                End Try
            End If
        Finally
            Trace.Listeners.Remove(tl)
            tl.Close()
            tl = Nothing
            ' Closing the stream releases the daily log file so other runs and readers can open
            ' it.
            fs.Close()
            fs = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new FTP connection for every file. A refused login or upload throws, so the caller
    ''' neither writes its audit row nor goes on as if the file were sent.
    ''' </summary>
    Private Sub ftpTransferFile(ByVal strFileName As String)
        Dim config As NameValueCollection = ConfigurationSettings.AppSettings
        Dim client As New RDMFTPClient.FtpClient(config("ftpHost"), config("ftpPath"), _
                                                 config("ftpUsername"), config("ftpPassword"), _
                                                 CInt(config("ftpPort")))

        Try
            'Upload the file to the remote server
            If client.Login() = True Then
                client.UploadFile(strFileName)
            End If
            If client.MessageString.Length > 0 Then
                Throw New Exception("FTP transfer of [" & strFileName & "] failed : " & client.MessageString)
            End If
            Trace.Indent()
            Trace.WriteLineIf(swBoolean.Enabled, "- Successfully transfered [" & strFileName & _
                                                     "] file to remote server." & Date.Now.ToString())
            Trace.Unindent()
        Finally
            If client.Connected = True Then
                client.CloseConnection()
                client = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the returned status file and then deletes it on the server, so the same update is
    ''' not fetched again. It is deleted only once it has arrived.
    ''' </summary>
    Private Sub ftpDownloadFile(ByVal strStagingUpdatePath As String)
        Dim config As NameValueCollection = ConfigurationSettings.AppSettings
        Dim client As New RDMFTPClient.FtpClient(config("ftpHost"), config("ftpPath"), _
                                                 config("ftpUsername"), config("ftpPassword"), _
                                                 CInt(config("ftpPort")))

        Try
            'Start downloading ftp staging update file to local staging update directory
            If client.Login() = True Then
                Trace.WriteLineIf(swBoolean.Enabled, "3- Start downloading UpdateStagingData.xml file from remote server to update staging database.")
                ' The remote name is fixed and must match the file the run looks for under the staging
                ' update path.
                client.DownloadFile("UpdateStagingData.xml", strStagingUpdatePath & "\UpdateStagingData.xml")
                If client.MessageString.Length > 0 Then
                    Trace.Indent()
                    Trace.WriteLineIf(swBoolean.Enabled, "3.1- FTP client message : " & client.MessageString)
                    Trace.Unindent()
                Else
                    'Start deleting uploaded ftp staging update file from remote server
                    Trace.WriteLineIf(swBoolean.Enabled, "4- Delete UpdateStagingData.xml file from remote server.")
                    client.DeleteFile("UpdateStagingData.xml")
                    If client.MessageString.Length > 0 Then
                        Trace.Indent()
                        Trace.WriteLineIf(swBoolean.Enabled, "4.1- FTP client message : " & client.MessageString)
                        Trace.Unindent()
                    End If
                End If
            End If
        Finally
            If client.Connected = True Then
                client.CloseConnection()
                client = Nothing
            End If
        End Try
    End Sub
End Class
