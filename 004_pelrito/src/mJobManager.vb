' Lists the job folders in a grid, colours each row by its status, and carries out the opening,
' finishing, deleting and duplicating of jobs for the form. LoadJobGrid first builds the columns
' and styles once, then turns any waiting CSV files into jobs, and then adds one row per job
' folder. The hidden third column holds the raw job name that the selection, highlighting and open
' methods read back. Opening and finishing a job leave .STS or .FIN marker files beside its JFL.
' Finishing can also copy the job into the Outbox or leave a link file there for the sync process,
' depending on the SYNC setting.
Option Explicit On
Imports Resco.Controls.SmartGrid
Imports System.Drawing

Public Class mJobManager

#Region "module_Variables"
    ''' <summary>
    ''' When False, AddJobViewRow skips rows whose status is "Finished". ToggleShowAll flips it and
    ''' reloads the grid.
    ''' </summary>
    Dim _bShowAll As Boolean = False
    ''' <summary>
    ''' Remembers the job passed to the last non-empty LoadJobGrid call, so reloads with "" still
    ''' highlight it and GetJobNameToOpen can tell whether the selection changed.
    ''' </summary>
    Dim _sCurrentJobOnEntry As String

#End Region

#Region "LoadList"
    Private Sub AddColoum(ByVal sName As String, ByVal iWidth As Integer, ByVal bCustom As Boolean)
        Dim newColumn As Resco.Controls.SmartGrid.Column
        newColumn = New Resco.Controls.SmartGrid.Column()
        newColumn.HeaderText = sName
        newColumn.Width = iWidth
        newColumn.CustomizeCells = bCustom
        lstJobView.Columns.Add(newColumn)
    End Sub

    ''' <summary>
    ''' Styles are stored by index in the order they are added. CustomizeCell relies on index 0
    ''' being black, 1 red and 2 gray, so the calls in SetupCols must keep that order.
    ''' </summary>
    Private Sub AddFeatureColStyle(ByVal c As System.Drawing.Color)

        Dim newstyle As Resco.Controls.SmartGrid.Style
        newstyle = New Resco.Controls.SmartGrid.Style()
        newstyle.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(8), FontStyle.Regular)
        newstyle.ForeColor = c
        newstyle.TextAlignment = CType(0, Resco.Controls.SmartGrid.Alignment)
        lstJobView.Styles.Add(newstyle)
    End Sub
    Private Sub SetupCols()
        Dim i As Integer
        i = lstJobView.Columns.Count
        ' Columns and styles are added only on the first call. Later calls from LoadJobGrid or
        ' ClearJobGrid would otherwise duplicate them and shift the style indexes.
        If i > 1 Then Exit Sub
        AddFeatureColStyle(Color.Black)
        AddFeatureColStyle(Color.Red)
        AddFeatureColStyle(Color.Gray)
        AddColoum("Name", pelritoUtils.pixels(360), False)
        ' Only the Status column raises CustomizeCell, so only status cells get the coloured
        ' styles.
        AddColoum("Status", pelritoUtils.pixels(100), True)
        ' A width of 0 hides this column, but its cells still hold the unformatted job name that
        ' is matched against job files.
        AddColoum("FullName", 0, False)
    End Sub

    Private Sub AddJobViewRow(ByVal sJobName As String, ByVal sStatus As String)
        ' Finished jobs are dropped before any row is built unless show-all is on, so they never
        ' enter the grid and cannot be selected.
        If sStatus = "Finished" And _bShowAll = False Then
            Exit Sub
        End If

        Dim newRow As Resco.Controls.SmartGrid.Row
        newRow = New Resco.Controls.SmartGrid.Row(3)
        newRow.Height = pelritoUtils.pixels(56)
        newRow.Item(0) = pelritoUtils.FormatedJobName(sJobName)
        newRow.Item(1) = sStatus
        newRow.Item(2) = sJobName

        'set a higher row height if job name is longer....
        If sJobName.Length > 25 Then
            ' A long name gets pixels(50) for every started block of 25 characters, replacing the
            ' default of pixels(56). For example, a 60-character name gives Ceiling(2.4) = 3, so
            ' the height is three times pixels(50).
            newRow.Height = pelritoUtils.pixels(50) * Math.Ceiling((sJobName.Length / 25))
        End If
        lstJobView.Rows.Add(newRow)
    End Sub


    Private Sub lstDataView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstJobView.Click

    End Sub

    Private Sub lstDataView_CustomizeCell(ByVal sender As Object, ByVal e As Resco.Controls.SmartGrid.CustomizeCellEventArgs) Handles lstJobView.CustomizeCell
        If e.Cell.Header = True Then Exit Sub
        e.Cell.Style = Me.lstJobView.Styles(0)
        ' A status of "New" shows red and "Finished" shows gray. Any other value keeps the black
        ' style set just above.
        If e.Cell.Data.ToString = "New" Then
            e.Cell.Style = Me.lstJobView.Styles(1)
        End If
        If e.Cell.Data.ToString = "Finished" Then
            e.Cell.Style = Me.lstJobView.Styles(2)
        End If
    End Sub

    Private Sub LoadJobs(ByVal sFolder As String)
        Dim sJobFolder As String
        Dim l As List(Of String)
        Dim sJobname As String
        Dim sJFL As String
        Dim sState As String

        ' Subfolders are sorted by full path before rows are added, so the grid lists jobs
        ' alphabetically within the folder.
        l = IO.Directory.GetDirectories(sFolder).ToList
        l.Sort()

        For Each sJobFolder In l
            ' The job name is the folder name with any extension-like suffix removed. A folder
            ' "Job.A" gives "Job", and its file is expected at Job.A\Job.JFL.
            sJobname = IO.Path.GetFileNameWithoutExtension(sJobFolder)
            sJFL = sJobFolder & "\" & sJobname & ".JFL"
            sState = pelritoUtils.GetJobStatus(sJFL)
            AddJobViewRow(IO.Path.GetFileNameWithoutExtension(sJFL), sState)
        Next
    End Sub

    ''' <summary>
    ''' Compares case-insensitively against the hidden full-name column. The loop does not stop at a
    ''' match, so if several rows match, the last one stays active. If nothing matches, the active
    ''' row is left unchanged.
    ''' </summary>
    Private Sub HilightCurrentJob(ByVal sCurrentFileName As String)
        Dim iRow As Integer
        Dim r As Resco.Controls.SmartGrid.Row
        Dim sRowFile As String
        iRow = 0
        sCurrentFileName = sCurrentFileName.ToUpper
        For Each r In lstJobView.Rows
            sRowFile = r(2).ToString.ToUpper
            If sRowFile = sCurrentFileName Then
                Me.lstJobView.ActiveRowIndex = iRow
            End If
            iRow = iRow + 1
        Next

    End Sub

#End Region

#Region "Finished_Jobs"

    Private Sub AddtoSyncQueue(ByVal sCurrentJOB As String)
        Dim sOutBoxFolder As String
        Dim sJobName As String
        Dim sLinkFile As String
        Dim sSyncSetting As String
        sOutBoxFolder = pelritoUtils.GetMyDaldarixFolder & "\Outbox"
        ' The link file is written only when the lower-cased SYNC setting contains both "cloud"
        ' and "change". Its content is the job path, and it is named after the job.
        sSyncSetting = pelritoUtils.GetConfigSetting("SYNC").ToLower

        If sSyncSetting.Contains("cloud") And sSyncSetting.Contains("change") Then
            sJobName = IO.Path.GetFileNameWithoutExtension(sCurrentJOB)
            sLinkFile = sOutBoxFolder & "\" & sJobName & ".lnk"
            pelritoUtils.WriteCompleteFile(sLinkFile, sCurrentJOB)

        End If


    End Sub
    Private Function doAlwaysSync() As Boolean
        Dim sAlwaysSync As String
        sAlwaysSync = pelritoUtils.GetConfigSetting("ALWAYSSYNC")
        ' An empty setting is filled in once and saved: "True" for one configured company-name
        ' prefix, "False" otherwise. Later calls read the stored value. The match is
        ' case-sensitive, so only the exact text "True" enables syncing.
        If sAlwaysSync = "" Then
            sAlwaysSync = "False"
            If pelritoUtils.GetConfigSetting("COMPANY").ToLower.StartsWith("melraren") Then
                sAlwaysSync = "True"
            End If
            pelritoUtils.SetConfigSetting("ALWAYSSYNC", sAlwaysSync)
        End If


        If sAlwaysSync = "True" Then Return True

        Return False
    End Function

    Private Function ConvertCSVtoJFL(ByVal sCSV As String) As Boolean
        Dim sJFL As String

        ' The output is MobileData\<csv name>\<csv name>.JFL under the app data folder, so each
        ' CSV becomes its own job folder.
        sJFL = pelritoUtils.GetMyDaldarixFolder & "\MobileData\" & IO.Path.GetFileNameWithoutExtension(sCSV) & "\" & IO.Path.GetFileNameWithoutExtension(sCSV) & ".JFL"
        Dim bFirstRecord As Boolean = True

        If IO.File.Exists(sJFL) Then
            ' An existing job is never overwritten. The CSV is left in place, so it is tried again
            ' on each later load until that job is removed.
            Return False
        End If

        'Output folder does not exist...
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sJFL))

        Dim oReader As New IO.StreamReader(sCSV)
        Dim oWriter As New IO.StreamWriter(sJFL)

        Dim sHeadderLine As String = ""
        Dim iIncludeHeaders As Integer = 1

        Dim sline As String

        Do
            sline = oReader.ReadLine
            If sline Is Nothing Then Exit Do
            ' The first line read is kept as the header. A file whose first line starts with
            ' "NAME" is read in headed mode (2). Any other file is treated as headerless (1), and
            ' that first line is also processed as data.
            If sHeadderLine = "" Then
                sHeadderLine = sline
                If sHeadderLine.StartsWith("NAME") Then iIncludeHeaders = 2
            End If

            Dim sLineBits() As String = sline.Split(",")

            Dim sName As String = ""
            Dim sWKT As String = ""
            Dim sClass As String = ""
            Dim sTags As String = ""
            If iIncludeHeaders = 1 Then
                ' Headerless rows are name, x, y, z, class, so at least five fields are needed.
                ' Shorter rows leave the name empty and are skipped at the check below.
                If sLineBits.Count > 4 Then
                    sName = sLineBits(0)
                    Dim PT As New pelritoMaths.dPT3d(pelritoUtils.ToDouble(sLineBits(1)), pelritoUtils.ToDouble(sLineBits(2)), pelritoUtils.ToDouble(sLineBits(3)))
                    sWKT = pelritoMaths.PTtoWKT(PT)
                    sClass = sLineBits(4)

                    If bFirstRecord = True Then
                        ' The record also carries a cover-level tag, with Z to three decimals, and
                        ' a manhole reference made by prefixing the name with "MH".
                        sTags = pelritoUtils.mkJSONpair(pelritoUtils.GetSpecialFieldName("CoverLevel"), PT.Z.ToString("0.000")) & "," & pelritoUtils.mkJSONpair(pelritoUtils.GetSpecialFieldName("MHRef"), "MH" & sName)

                    End If

                End If
            ElseIf iIncludeHeaders = 2 Then
                'Name,z,x,y,LID
                'Manhole,Ground,Mhref,Detectionid,Code,Shape,Subtype,Material,Gully Type,Column Quantity
                'MH8001693,409.390,5402607.930,1152562.260,Gull Trap,SQU,1010,HDPE
                If sline = sHeadderLine Then Continue Do
                ' In headed mode, a row such as "7,12.5,100,200,A" becomes point PT7 at (100, 200,
                ' 0). Its class is the header's second field name, and a tag pairs that name with
                ' 12.5.
                If sLineBits.Count > 4 Then

                    sName = "PT" & sLineBits(0)
                    Dim PT As New pelritoMaths.dPT3d(pelritoUtils.ToDouble(sLineBits(2)), pelritoUtils.ToDouble(sLineBits(3)), 0)
                    sWKT = pelritoMaths.PTtoWKT(PT)
                    sClass = pelritoUtils.getCSVField(1, sHeadderLine, ",")
                    sTags = pelritoUtils.mkJSONpair(sClass, sLineBits(1))
                End If
            End If

            ' Rows that produced no name are short or otherwise unusable, and they are not
            ' written.
            If sName = "" Then Continue Do

            ' Each feature goes on its own line as a brace record with unquoted keys and a
            ' trailing comma, which is the same layout AddJobComment appends.
            Dim sJSON As String = "{"
            sJSON = sJSON & "_CLASS:" & Chr(34) & sClass & Chr(34) & ","
            sJSON = sJSON & "_FOID:" & Chr(34) & sName & Chr(34) & ","
            sJSON = sJSON & "_GEOM:" & Chr(34) & sWKT & Chr(34)
            If sTags <> "" Then
                sJSON = sJSON & "," & sTags
            End If
            sJSON = sJSON & "},"
            oWriter.WriteLine(sJSON)
        Loop
        oReader.Close()
        oWriter.Close()

        ' The CSV is kept as a .processedCSV copy and then deleted, so the next import does not
        ' convert it again.
        pelritoUtils.CopyFile(sCSV, IO.Path.ChangeExtension(sCSV, ".processedCSV"))

        pelritoUtils.DeleteFile(sCSV)

        Return True
    End Function

    Private Sub ImportAnyCSVs()
        Dim sCSVfolder As String
        ' Only .csv files directly in the documents "CSV Files" folder are imported. A missing
        ' folder means nothing to do.
        sCSVfolder = pelritoUtils.GetMyDocsFolder & "\CSV Files"

        If Not IO.Directory.Exists(sCSVfolder) Then Exit Sub


        Dim sCSVfiles() As String
        sCSVfiles = IO.Directory.GetFiles(sCSVfolder, "*.csv")
        For Each sCSV As String In sCSVfiles
            ConvertCSVtoJFL(sCSV)
        Next
    End Sub

    Public Sub LoadJobGrid(ByVal sCurrentJob As String)
        ' The order matters. The columns must exist before rows are added, and CSV files are
        ' converted before the folders are listed so that new jobs appear in the same load.
        SetupCols()
        ClearJobGrid()
        ImportAnyCSVs()
        LoadJobs(pelritoUtils.GetMyJobDataFolder)

        If sCurrentJob <> "" Then
            ' An empty argument keeps the job remembered from an earlier call, which is how
            ' ToggleShowAll reloads without losing the highlight.
            _sCurrentJobOnEntry = sCurrentJob
        End If
        HilightCurrentJob(IO.Path.GetFileNameWithoutExtension(_sCurrentJobOnEntry))
        If doAlwaysSync() Then
            AddtoSyncQueue(_sCurrentJobOnEntry)
        End If

    End Sub

    Public Sub ClearJobGrid()
        SetupCols()
        lstJobView.Rows.Clear()
    End Sub


    Public Sub ToggleShowAll()
        _bShowAll = Not _bShowAll
        ' The reload re-reads every folder, and the remembered entry job is highlighted again.
        LoadJobGrid("")
    End Sub

    Public Sub PortalAssignment()
        Dim sLoginURL As String
        Dim sURL As String
        sLoginURL = "https://portal.example/tracker/portalLogin?scompany=<COMPANY>&suser=<USER>&spassword=<PASSWORD>&bCheckRole=false"


        sURL = "https://portal.example/dev/dashboardpages/schedassignmentsmobile.html"

        ' Launches an external app with the login address, waits five seconds, then launches it
        ' again with the assignments page, so the login page is always opened first.
        pelritoUtils.StartNewApp("iexplore", sLoginURL, False, False, False)
        pelritoUtils.pauseForSecs(5)
        pelritoUtils.StartNewApp("iexplore", sURL, False, False, False)

    End Sub

    ''' <summary>
    ''' Both marker files are removed before the requested one is written, so a job carries at most
    ''' one of .STS or .FIN. The marker holds the current time. Nothing happens if the job file is
    ''' missing.
    ''' </summary>
    Private Sub DropJobMarkers(ByVal sJOB As String, ByVal sMarkerType As String)
        Dim sFile As String = pelritoUtils.GetJobPath(sJOB)
        If Not IO.File.Exists(sFile) Then Exit Sub
        pelritoUtils.DeleteFile(IO.Path.ChangeExtension(sFile, "STS"))
        pelritoUtils.DeleteFile(IO.Path.ChangeExtension(sFile, "FIN"))
        pelritoUtils.WriteCompleteFile(IO.Path.ChangeExtension(sFile, sMarkerType), "Time " & DateTime.Now.ToString)
    End Sub
    Public Function GetJobNameToOpen(ByVal bOnlyifChanged As Boolean) As String
        ' Returns "" when no row is selected. When bOnlyifChanged is set, it also returns "" if
        ' the selection is the job that was current on entry, compared case-insensitively.
        If lstJobView.ActiveRowIndex < 0 Then Return ""
        Dim r As Resco.Controls.SmartGrid.Row
        r = lstJobView.Rows(lstJobView.ActiveRowIndex)
        Dim sJOB As String = r(2).ToString

        If bOnlyifChanged And (sJOB.ToUpper = IO.Path.GetFileNameWithoutExtension(_sCurrentJobOnEntry).ToUpper) Then
            Return ""
        End If
        ' Opening a job marks it with .STS, which also clears any earlier .FIN marker.
        DropJobMarkers(sJOB, ".STS")


        Return sJOB
    End Function
    Public Sub AddJobComment(ByVal sJOBFile As String, ByVal sCommentName As String, ByVal sComment As String)
        Dim sLine As String
        ' Writes one line of the form {Name:"value"}, with the value inserted as given.
        sLine = "{" & sCommentName & ":" & Chr(34) & sComment & Chr(34) & "},"
        pelritoUtils.AppendToFile(sJOBFile, sLine)
    End Sub

    Private Sub CopyAnySSFfiles(ByVal sJob As String, ByVal sOutBoxFolder As String)
        Dim asSSFfiles() As String
        Dim sOutSSFfile As String
        Dim sBakSSFfile As String
        ' Every .SSF file in the job's folder is copied into the Outbox, replacing any file of the
        ' same name there.
        asSSFfiles = System.IO.Directory.GetFiles(IO.Path.GetDirectoryName(sJob), "*.SSF")

        For Each sSSF As String In asSSFfiles
            sOutSSFfile = sOutBoxFolder & "\" & IO.Path.GetFileName(sSSF)
            IO.File.Copy(sSSF, sOutSSFfile, True)
            ' Once copied to the Outbox, each SSF is renamed so a later finish does not send it
            ' again. An older .backupSSF of that name, from an earlier finish, is replaced.
            sBakSSFfile = IO.Path.ChangeExtension(sSSF, ".backupSSF")
            pelritoUtils.DeleteFile(sBakSSFfile)
            IO.File.Move(sSSF, sBakSSFfile)
        Next
    End Sub

    Private Function AppendLogToProjectOverview(ByVal sLOG As String) As Boolean
        Dim sProjectCode As String
        Dim sProjappendFolder As String

        Dim sProjectOverviewPath As String
        ' Without a project code in Cache\Project.txt, no track is built and False is returned.
        sProjectOverviewPath = pelritoUtils.GetMyDaldarixFolder & "\Cache\Project.txt"
        sProjectCode = pelritoUtils.ReadCompleteFile(sProjectOverviewPath)
        If sProjectCode = "" Then Return False
        Dim sSurveyType As String
        Dim sSurveyTypePath As String
        sSurveyTypePath = pelritoUtils.GetMyDaldarixFolder & "\Cache\SurveyType.txt"
        sSurveyType = pelritoUtils.ReadCompleteFile(sSurveyTypePath)
        MessageBox.Show("Building " & sProjectCode & " type " & sSurveyType)
        ' Tracks go into a job named after the project code. Its folder is created if needed, and
        ' each finished log adds one record to its JFL.
        sProjappendFolder = pelritoUtils.GetMyJobDataFolder() & "\" & sProjectCode
        IO.Directory.CreateDirectory(sProjappendFolder)
        sProjappendFolder = sProjappendFolder & "\" & sProjectCode & ".JFL"

        Dim oLOG As New IO.StreamReader(sLOG)
        Dim aVerts As List(Of pelritoMaths.dPT3d)
        aVerts = New List(Of pelritoMaths.dPT3d)
        Dim iInterestingLineCounter As Integer = 99
        Dim sLastRecord As String = ""

        Do
            Dim sline As String
            sline = oLOG.ReadLine
            If sline Is Nothing Then Exit Do
            If iInterestingLineCounter > 9 Then
                ' Fields 15, 16 and 17 of each sampled line, as getCSVFieldN numbers them, give
                ' the vertex coordinates.
                Dim PT As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(15, sline, ","), pelritoUtils.getCSVFieldN(16, sline, ","), pelritoUtils.getCSVFieldN(17, sline, ","))
                aVerts.Add(PT)
                iInterestingLineCounter = 0
                sLastRecord = ""
            Else
                sLastRecord = sline
            End If
            iInterestingLineCounter = iInterestingLineCounter + 1
        Loop
        oLOG.Close()

        ' A track needs two vertices. No samples, or one sample with no later line, gives nothing
        ' to draw.
        If aVerts.Count = 0 Or (aVerts.Count = 1 And sLastRecord = "") Then Return False

        If sLastRecord <> "" Then
            Dim PT As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(15, sLastRecord, ","), pelritoUtils.getCSVFieldN(16, sLastRecord, ","), pelritoUtils.getCSVFieldN(17, sLastRecord, ","))
            aVerts.Add(PT)
        End If


        Dim sWKT As String
        sWKT = pelritoMaths.PolyLinetoWKT(aVerts, False)

        Dim sStyle As String
        sStyle = "Blue,1"
        ' Survey types containing "Edge" draw as red with width 3. All others draw as blue with
        ' width 1.
        If sSurveyType.Contains("Edge") Then
            sStyle = "Red,3"
        End If
        Dim sID As String
        ' Clock ticks give each appended track a distinct feature id.
        sID = DateTime.Now.Ticks.ToString()
        Dim sLinebit As String
        sLinebit = "{_CLASS:" & Chr(34) & "TRACK" & Chr(34) & ",_FOID:" & Chr(34) & sID & Chr(34) & ",_GEOM:" & Chr(34) & sWKT & Chr(34) & ",_STYLE:" & Chr(34) & sStyle & Chr(34) & ",},"
        pelritoUtils.AppendToFile(sProjappendFolder, sLinebit)

    End Function

    Public Sub FinishJob(ByVal sJOB As String, ByVal bCopyToQueue As Boolean)
        Dim sJobFullPath As String
        Dim sLOGfile As String
        Dim sOutBoxFolder As String
        sJobFullPath = pelritoUtils.GetJobPath(sJOB)
        sOutBoxFolder = pelritoUtils.GetMyDaldarixFolder & "\Outbox"


        If Not IO.File.Exists(sJobFullPath) Then Exit Sub

        ' The finish time is appended to the job file before any copy, so the copies sent to the
        ' Outbox include it.
        AddJobComment(sJobFullPath, "FinishedTime", pelritoUtils.StandardDate(DateTime.Now, True))

        sLOGfile = IO.Path.ChangeExtension(sJobFullPath, ".LOG")

        ' For one configured company prefix, a job that already has a .syncd file beside it is not
        ' queued again.
        If IO.File.Exists(IO.Path.ChangeExtension(sJobFullPath, ".syncd")) And pelritoUtils.GetConfigSetting("COMPANY").StartsWith("SSE") Then
            bCopyToQueue = False
        End If

        If bCopyToQueue Then

            Dim sSetting As String = pelritoUtils.GetConfigSetting("SYNC").ToLower
            ' With "direct" and "complete" in SYNC, the JFL, any LOG and all SSF files are copied
            ' into the Outbox. Otherwise a QueuedTime comment is added and a .lnk file holding the
            ' job path is left for later sending.
            If sSetting.Contains("direct") And sSetting.Contains("complete") Then
                Dim sOutputFILE As String
                sOutputFILE = sOutBoxFolder & "\" & sJOB & ".JFL"
                IO.File.Copy(sJobFullPath, sOutputFILE, True)
                If IO.File.Exists(sLOGfile) Then
                    IO.File.Copy(sLOGfile, IO.Path.ChangeExtension(sOutputFILE, ".LOG"), True)
                End If
                CopyAnySSFfiles(sJobFullPath, sOutBoxFolder)
            Else
                AddJobComment(sJobFullPath, "QueuedTime", pelritoUtils.StandardDate(DateTime.Now, True))

                Dim sLinkFile As String
                sLinkFile = sOutBoxFolder & "\" & sJOB & ".lnk"
                pelritoUtils.WriteCompleteFile(sLinkFile, sJobFullPath)
            End If
        End If


        ' The log track is built whether or not the job was queued.
        If IO.File.Exists(sLOGfile) Then
            AppendLogToProjectOverview(sLOGfile)
        End If
        ' .FIN is written last, after any Outbox copy or link exists. DeleteAllFinishedJobs uses
        ' that link to keep jobs still waiting to sync.
        DropJobMarkers(sJOB, ".FIN")

        If pelritoUtils.GetConfigSetting("DELFINJOBS") = "True" Then
            DeleteAllFinishedJobs()
        End If

    End Sub

    Private Sub AddToEventLog(ByVal sEventMsg As String)
        sEventMsg = pelritoUtils.StandardDate(DateTime.Now, True) & "   " & sEventMsg
        ' Each event is one timestamped line appended to ElroVo.txt in the temp folder.
        pelritoUtils.AppendToFile(pelritoUtils.GetTempFolder & "\ElroVo.txt", sEventMsg)
    End Sub

    ''' <summary>
    ''' Does nothing when the job file is missing. Otherwise it logs the deletion, removes every
    ''' file in the job's folder, and then removes the folder itself. IO.Directory.Delete without
    ''' the recursive flag throws if the folder still holds subfolders.
    ''' </summary>
    Public Sub DeleteJob(ByVal sJOB As String)
        Dim sJobFullPath As String
        sJobFullPath = pelritoUtils.GetJobPath(sJOB)
        If Not IO.File.Exists(sJobFullPath) Then Exit Sub
        AddToEventLog(sJOB & " Deleted by user")
        Dim sJobsFolder As String
        sJobsFolder = IO.Path.GetDirectoryName(sJobFullPath)
        Dim asFilesInFolder() As String
        asFilesInFolder = IO.Directory.GetFiles(sJobsFolder)

        For Each sFile As String In asFilesInFolder
            pelritoUtils.DeleteFile(sFile)
        Next

        IO.Directory.Delete(sJobsFolder)
    End Sub
    Public Sub DeleteAllFinishedJobs()

        Dim asJobFolders As String() = IO.Directory.GetDirectories(pelritoUtils.GetMyJobDataFolder)
        Dim sOutBoxFolder As String
        sOutBoxFolder = pelritoUtils.GetMyDaldarixFolder & "\Outbox"
        AddToEventLog("Finished jobs deleted by user")
        For Each sFolder As String In asJobFolders
            Dim sFIN As String
            ' The job path is derived from each folder name, and only jobs with a .FIN marker are
            ' candidates.
            sFIN = pelritoUtils.GetJobPath(IO.Path.GetFileNameWithoutExtension(sFolder))
            If IO.File.Exists(IO.Path.ChangeExtension(sFIN, ".FIN")) Then
                Dim sLinkFile As String
                sLinkFile = sOutBoxFolder & "\" & IO.Path.GetFileNameWithoutExtension(sFIN) & ".lnk"

                ' A job whose .lnk is still in the Outbox has not been sent, so it is kept.
                If Not IO.File.Exists(sLinkFile) Then
                    MessageBox.Show("Del" & sFIN)
                    DeleteJob(IO.Path.GetFileNameWithoutExtension(sFIN))
                End If
            End If
        Next

    End Sub

    Private Function mkUniqueJobName(ByVal sJobToDuplicate As String) As String
        Dim sJobsFolder As String = pelritoUtils.GetMyJobDataFolder
        Dim sBasejobName As String = IO.Path.GetFileNameWithoutExtension(sJobToDuplicate)

        Dim sExtension As String = ""
        ' A "~suffix" is split off and re-attached after the part number, but only when "~" is not
        ' the first character. Any existing " Pt" part is dropped from the base.
        Dim iIndex As Integer = sBasejobName.IndexOf("~")
        If iIndex > 0 Then
            sExtension = sBasejobName.Substring(iIndex)
            sBasejobName = sBasejobName.Substring(0, iIndex)
        End If

        Dim iPtIdx As Integer = sBasejobName.IndexOf(" Pt")
        If iPtIdx > 0 Then
            sBasejobName = sBasejobName.Substring(0, iPtIdx)
        End If

        Dim sUnique As String = ""
        Dim iLoop As Integer
        iLoop = 2
        ' Tries " Pt 2" up to " Pt 100" and stops at the first name with no folder. For example,
        ' "Survey Pt 3~1234" first tries "Survey Pt 2~1234".
        Do
            sUnique = sBasejobName & " Pt " & iLoop.ToString
            If sExtension <> "" Then
                sUnique = sUnique & sExtension
            End If
            If Not IO.Directory.Exists(sJobsFolder & "\" & sUnique) Then
                Exit Do
            End If
            iLoop = iLoop + 1
        Loop Until iLoop > 100


        Dim sNewJobfullPath As String
        sNewJobfullPath = ""
        sNewJobfullPath = sJobsFolder & "\" & sUnique & "\" & sUnique & ".JFL"


        Return sNewJobfullPath
    End Function

    Private Sub CopyFileHeader(ByVal sJobToDuplicate, ByVal sNewJob)
        Dim sJobline As String
        Dim NowDateTime As DateTime
        ' The new file holds only the source's header line, with its Name set to the new job and
        ' the creation date and 24-hour time set to now, so no features are copied.
        sJobline = pelritoUtils.GetJobHeaderLine(sJobToDuplicate)
        NowDateTime = DateTime.Now
        sJobline = pelritoUtils.ReplaceJSONfield("Name", IO.Path.GetFileNameWithoutExtension(sNewJob), sJobline)
        sJobline = pelritoUtils.ReplaceJSONfield("DateCreated", pelritoUtils.StandardDate(NowDateTime, False), sJobline)
        sJobline = pelritoUtils.ReplaceJSONfield("TimeCreated", (NowDateTime.ToString("HH:mm")), sJobline)
        pelritoUtils.WriteCompleteFile(CStr(sNewJob), sJobline & Environment.NewLine)

    End Sub

    Private Function GenRandomJobSuffix() As String
        Dim r As System.Random = New System.Random()
        ' Random.Next excludes the upper bound, so the result is always four digits from 1000 to
        ' 9998. Each call builds a new clock-seeded Random.
        Dim j As Integer = r.Next(1000, 9999)
        Dim s1 As String = j.ToString("0000")
        Return s1
    End Function
    Public Sub DuplicateCurrentJob(ByVal sJobToDuplicate As String, ByVal sNewJobname As String)
        Dim sJobsFolder As String
        ' Path separators and "%" are replaced with "-" so the name can serve as both folder and
        ' file name.
        sNewJobname = sNewJobname.Replace("\", "-")
        sNewJobname = sNewJobname.Replace("/", "-")
        sNewJobname = sNewJobname.Replace("%", "-")

        sJobsFolder = pelritoUtils.GetMyJobDataFolder
        Dim sJobPrefix As String = GenRandomJobSuffix()
        Dim sNewJobfullPath As String
        ' The random "~" suffix goes on both the folder and the file, following the
        ' <name>\<name>.JFL layout that LoadJobs expects.
        sNewJobfullPath = sJobsFolder & "\" & sNewJobname & "~" & sJobPrefix & "\" & sNewJobname & "~" & sJobPrefix & ".JFL"
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sNewJobfullPath))
        CopyFileHeader(sJobToDuplicate, sNewJobfullPath)
        ' Reloads only the rows, without importing CSV files or syncing as LoadJobGrid does, and
        ' then selects the new job.
        lstJobView.Rows.Clear()
        LoadJobs(pelritoUtils.GetMyJobDataFolder)
        HilightCurrentJob(IO.Path.GetFileNameWithoutExtension(sNewJobfullPath))

    End Sub

#End Region

    Public Function ValidateCurrentJob() As Boolean
        Dim sCurrentJob As String
        ' The CURRENTJOB setting holds a full file path. The result is True only when that file
        ' exists.
        sCurrentJob = pelritoUtils.GetConfigSetting("CURRENTJOB")
        'Do we have a current job...
        If IO.File.Exists(sCurrentJob) Then
            Return True
        End If

        Return False
    End Function

#Region "Initilise"
    Private Sub PersonaliseMe()
        ' On the mobile build that isELTARELMobile detects, the grid's selection colour follows
        ' the configured hero colour.
        If pelritoUtils.isELTARELMobile() Then
            lstJobView.SelectionBackColor = pelritoUtils.GetHeroColor()
        End If
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' On a PC the grid font is set to Tahoma at FixedFontSize(8), the same size the cell
        ' styles use.
        If pelritoUtils.isPC Then lstJobView.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(8), FontStyle.Regular)
        PersonaliseMe()
        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

End Class
