Imports System.IO
Imports System.Linq
Imports Resco.Controls.SmartGrid

' Jobs and records as a user runs them from k-mobile's start: job manager, record, data entry,
' edit and delete, Data View.
Public Class JobsTests

    ''' <summary>
    ''' Reads a private field by name with "_" put in front, so Grid(x, "lstJobView") returns the
    ''' field _lstJobView.
    ''' </summary>
    Private Shared Function Grid(o As Object, sName As String) As SmartGrid
        Return CType(GetField(o, "_" & sName), SmartGrid)
    End Function

    ' The job manager rows, as "name status".
    Private Shared Function JobRows(f As frmMain) As List(Of String)
        ' Column 2 holds the job name and column 1 its status, so a row reads like "Pegs New".
        Return Grid(f.myJobManager, "lstJobView").Rows.Cast(Of Row)().Select(Function(r) r(2).ToString & " " & r(1).ToString).ToList()
    End Function

    Private Shared Function Engine(f As frmMain) As pelritoDataEngine
        Return CType(GetField(f, "_myDataEngine"), pelritoDataEngine)
    End Function

    ' Taps a job manager row.
    Private Shared Sub PickJob(f As frmMain, sJob As String)
        Dim g As SmartGrid = Grid(f.myJobManager, "lstJobView")
        ' The first row whose name matches becomes active; the job commands that follow act on the
        ' active row.
        g.ActiveRowIndex = g.Rows.Cast(Of Row)().ToList().FindIndex(Function(r) r(2).ToString = sJob)
    End Sub

    ' Taps the value row of a data entry field (the geometry row is "GEOM").
    Private Shared Sub TapField(f As frmMain, sField As String)
        Dim g As SmartGrid = Grid(f.myDataEntry, "lstDataEntry")
        ' The value row carries the field's name in column 1; rows with nothing there are skipped,
        ' then the click handler runs as a tap would.
        g.ActiveRowIndex = g.Rows.Cast(Of Row)().ToList().FindIndex(Function(r) r(1) IsNot Nothing AndAlso r(1).ToString = sField)
        Invoke(f.myDataEntry, "lstDataEntry_Click", Nothing, EventArgs.Empty)
    End Sub

    ' Types into the open on-screen entry and taps Accept.
    Private Shared Sub Type(f As frmMain, sText As String)
        ' The text goes straight into the entry box of the SIP, skipping its keys.
        f.myDataEntry.mySIP.txtText.Text = sText
        Accept(f)
    End Sub

    ' Taps a list entry of the open on-screen entry; a single choice accepts itself.
    Private Shared Sub Pick(f As frmMain, sEntry As String)
        Dim g As SmartGrid = Grid(f.myDataEntry.mySIP, "gridList")
        ' Entries are compared without the "+" that marks a ticked entry and without padding
        ' spaces.
        g.ActiveRowIndex = g.Rows.Cast(Of Row)().ToList().FindIndex(Function(r) r(0).ToString.Trim("+"c, " "c) = sEntry)
        SetField(f.myDataEntry.mySIP, "giGridMouseDown", 5)
        Invoke(f.myDataEntry.mySIP, "gridList_Click", Nothing, EventArgs.Empty)
        ' The wait ends once the auto-accept timer has stopped, so a single-choice list has
        ' written its value before the caller goes on; its result is not checked.
        WaitFor(Function() Not f.myDataEntry.mySIP.TimerAutoAccept.Enabled, 10)
    End Sub

    ' A pen tap on the map canvas.
    Private Shared Sub TapMap(f As frmMain, x As Integer, y As Integer)
        ' A down and an up at the same canvas pixel make one tap.
        Invoke(f.myMapView, "picCanvas_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        Invoke(f.myMapView, "picCanvas_MouseUp", Nothing, New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Private Shared Function JobLines() As String()
        Return File.ReadAllLines(pelritoUtils.GetConfigSetting("CURRENTJOB"))
    End Function

    Private Shared Sub Accept(f As frmMain)
        Invoke(f.myDataEntry.mySIP, "DoAcceptProcess", False)
    End Sub

    Private Shared Sub RecordTree(f As frmMain, sSpecies As String, sWKT As String)
        Menu(f, "DoRecord Tree")
        ' The point goes in directly as a pen geometry, without map taps.
        f.myDataEntry.SetNewGeom(sWKT, "", "PEN")
        f.myDataEntry.SetNewFieldValue("Species", sSpecies)
        Menu(f, "DataEntrySave")
    End Sub

    ' The Data View rows as FOIDs, top down, visible rows only.
    Private Shared Function ViewRows(f As frmMain) As List(Of String)
        ' Column 2 holds the index into the engine's feature list; rows a filter hides have height
        ' 0 and are left out.
        Return Grid(f.myDataView, "lstDataView").Rows.Cast(Of Row)().Where(Function(r) r.Height > 0).Select(Function(r) Engine(f).pelritoFeatureList(CInt(r(2))).sFOID).ToList()
    End Function

    ' Taps the Data View row of a feature.
    Private Shared Sub PickRow(f As frmMain, sFOID As String)
        Dim g As SmartGrid = Grid(f.myDataView, "lstDataView")
        g.ActiveRowIndex = g.Rows.Cast(Of Row)().ToList().FindIndex(Function(r) Engine(f).pelritoFeatureList(CInt(r(2))).sFOID = sFOID)
    End Sub

    ' The list imports the CSV files; Open; the next segment; New from the JobCard; Finish &
    ' Queue; Show All; Duplicate; Delete; Delete All Finished (queued jobs kept); the day job.
    <Fact>
    Public Sub JobManager()
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann")
        Dim sCsv As String = pelritoUtils.GetMyDocsFolder() & "\CSV Files"
        Directory.CreateDirectory(sCsv)
        ' Each CSV line is ID, X, Y, Z and class, so P2 is imported as a Peg at POINT(110.000
        ' 210.000 6.000).
        File.WriteAllLines(sCsv & "\Pegs.csv", {"P1,100.5,200.25,5,Peg", "P2,110,210,6,Peg"})
        ' A job file holds one JSON object per line, each ending in a comma: a header line first,
        ' then the records.
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetJobPath("My First Job"), "{Comment:""Day one""}," & Environment.NewLine & "{_CLASS:""Tree"",_FOID:""T9"",_GEOM:""POINT(1 2 0)""}," & Environment.NewLine)
        Answer()
        Dim f As frmMain = StartMain()
        Menu(f, "JobManager")
        ' Opening the job manager does the import: Pegs is listed as New and its CSV is renamed
        ' .processedCSV.
        Assert.Equal({"My First Job Ongoing", "Pegs New"}, JobRows(f))
        Assert.True(File.Exists(sCsv & "\Pegs.processedCSV") And Not File.Exists(sCsv & "\Pegs.csv"))
        Assert.Contains("_CLASS:""Peg"",_FOID:""P2"",_GEOM:""POINT(110.000 210.000 6.000)""", File.ReadAllText(pelritoUtils.GetJobPath("Pegs")))

        PickJob(f, "Pegs")
        Menu(f, "OpenJob")
        Assert.Equal(pelritoUtils.GetJobPath("Pegs"), pelritoUtils.GetConfigSetting("CURRENTJOB"))
        Assert.Equal(2, Engine(f).pelritoFeatureList.Count)
        Menu(f, "JobManager")
        PickJob(f, "My First Job")
        Menu(f, "OpenJob")
        ' Opening a job replaces the loaded features with its own, here only T9.
        Assert.Equal("T9", Engine(f).pelritoFeatureList.Single().sFOID)

        ' The next segment finishes and queues the job and goes on in a new one with its header.
        Answer(1)
        ' The new segment is named after the old job with "1" appended; the old job goes to the
        ' Outbox as a .lnk and the new one starts with its header only.
        Menu(f, "QuickNextJob")
        Assert.Equal(pelritoUtils.GetJobPath("My First Job1"), pelritoUtils.GetConfigSetting("CURRENTJOB"))
        Assert.Equal("Day one", pelritoUtils.ExtractJSONfield("Comment", File.ReadAllLines(pelritoUtils.GetJobPath("My First Job1")).Single()))
        Assert.True(File.Exists(pelritoUtils.GetMyDaldarixFolder() & "\Outbox\My First Job.lnk"))
        Assert.Empty(Engine(f).pelritoFeatureList)

        Menu(f, "JobManager")
        Menu(f, "NewJob")
        Assert.Equal("New JobCard", f.Text)
        f.myDataEntry.SetNewFieldValue("Name", "Site B")
        Menu(f, "MakeNewJob")
        Assert.Equal(pelritoUtils.GetJobPath("Site B"), pelritoUtils.GetConfigSetting("CURRENTJOB"))
        ' The JobCard's fields become the header in form order, followed by COMPANY from the
        ' configuration.
        Assert.StartsWith("{Name:""Site B"",Description:"""",Client:"""",VideoSurvey:"""",COMPANY:""ACME""}", File.ReadAllText(pelritoUtils.GetJobPath("Site B")))

        ' Finish & Queue: the job gets its times, a FIN marker and an Outbox link, and leaves the
        ' list until Show All.
        Menu(f, "JobManager")
        PickJob(f, "Site B")
        ' Choice 2 finishes and queues; choice 1, used for Pegs further down, finishes without an
        ' Outbox link.
        Answer(2)
        Menu(f, "FinishJob")
        Dim sSiteB As String = File.ReadAllText(pelritoUtils.GetJobPath("Site B"))
        Assert.Contains("{FinishedTime:", sSiteB)
        Assert.Contains("{QueuedTime:", sSiteB)
        Assert.True(File.Exists(Path.ChangeExtension(pelritoUtils.GetJobPath("Site B"), ".FIN")))
        ' The .lnk holds the full job path, which is what pelritoSync reads to find the file to
        ' send.
        Assert.Equal(pelritoUtils.GetJobPath("Site B"), File.ReadAllText(pelritoUtils.GetMyDaldarixFolder() & "\Outbox\Site B.lnk"))
        Assert.Equal({"My First Job1 Ongoing", "Pegs Ongoing"}, JobRows(f))
        Menu(f, "Show All/Hide Finished")
        ' Show All adds the finished jobs; rows are in name order.
        Assert.Equal({"My First Job Finished", "My First Job1 Ongoing", "Pegs Ongoing", "Site B Finished"}, JobRows(f))

        ' Duplicate makes a job with the current job's header only, listed and opened by its name.
        AnswerSIP("Copy")
        ' The typed "Copy" gets "~" and four digits appended; " New" is cut off the row to leave
        ' the job name.
        Menu(f, "Duplicate Job")
        Dim sCopy As String = JobRows(f).Single(Function(r) r.StartsWith("Copy~")).Replace(" New", "")
        Assert.Matches("^\{Name:""Copy~\d{4}"",Description:"""",Client:"""",VideoSurvey:"""",COMPANY:""ACME"",DateCreated:", File.ReadAllLines(pelritoUtils.GetJobPath(sCopy)).Single())
        PickJob(f, sCopy)
        Menu(f, "OpenJob")
        Assert.Equal(pelritoUtils.GetJobPath(sCopy), pelritoUtils.GetConfigSetting("CURRENTJOB"))
        Assert.Single(File.ReadAllLines(pelritoUtils.GetJobPath(sCopy)))

        Menu(f, "JobManager")
        PickJob(f, sCopy)
        Answer(1)
        Menu(f, "Delete Job")
        ' Delete removes the job's whole folder, not just its file.
        Assert.False(Directory.Exists(Path.GetDirectoryName(pelritoUtils.GetJobPath(sCopy))))

        ' In direct mode Finish & Queue copies the job's SSF to the Outbox, also when the job is
        ' finished again with a new SSF of that name.
        pelritoUtils.SetConfigSetting("SYNC", "Direct Complete")
        ' With SYNC set to "Direct Complete", each Finish & Queue copies the job's .SSF over any
        ' earlier copy in the Outbox, so the second round must leave "two" there.
        Dim sSSF As String = Path.ChangeExtension(pelritoUtils.GetJobPath("Pegs"), ".SSF")
        For Each sSession As String In {"one", "two"}
            File.WriteAllText(sSSF, sSession)
            PickJob(f, "Pegs")
            Answer(2)
            Menu(f, "FinishJob")
            Assert.True(File.Exists(Path.ChangeExtension(sSSF, ".FIN")))
            Assert.Equal(sSession, File.ReadAllText(pelritoUtils.GetMyDaldarixFolder() & "\Outbox\Pegs.SSF"))
        Next
        ' SYNC is cleared so the later Finish runs are not direct.
        pelritoUtils.SetConfigSetting("SYNC", "")

        ' A plain Finish queues nothing, so Delete All Finished removes that job and keeps the
        ' queued ones.
        PickJob(f, "Pegs")
        Answer(1)
        Menu(f, "FinishJob")
        Assert.False(File.Exists(pelritoUtils.GetMyDaldarixFolder() & "\Outbox\Pegs.lnk"))
        Answer(1)
        Menu(f, "Delete All Finished")
        ' Pegs (finished, not queued) and the deleted copy are gone; the queued finished jobs stay
        ' with the ongoing one.
        Assert.Equal({"My First Job", "My First Job1", "Site B"}, Directory.GetDirectories(pelritoUtils.GetMyJobDataFolder()).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(d) d).ToArray())
        f.Close()

        ' JOBCONTROL "New Day/New Job": the start finishes the old job and opens today's.
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "JOBCONTROL=New Day/New Job")
        ' With JOBCONTROL "New Day/New Job" the start opens a job named by today's date as
        ' ddMMMyyyy, after finishing and queuing the job that was current.
        Answer()
        f = StartMain()
        Assert.Equal(pelritoUtils.GetJobPath(Date.Now.ToString("ddMMMyyyy")), pelritoUtils.GetConfigSetting("CURRENTJOB"))
        Assert.True(File.Exists(Path.ChangeExtension(pelritoUtils.GetJobPath("My First Job"), ".FIN")))
        Assert.True(File.Exists(pelritoUtils.GetMyDaldarixFolder() & "\Outbox\My First Job.lnk"))
        ' Messages holds the messages shown, where the start reports the job it finishes.
        Assert.Contains("Finishing My First Job", Messages)
        f.Close()
    End Sub

    ' Record, a class from SCHEMA (the list pages), geometry from map taps, the class's
    ' form, Save appends the record to the job's .JFL. A shift start hour written "06" is read as 6.
    <Fact>
    Public Sub RecordPointLineAndArea()
        ' Eleven classes do not fit one page: Tree to Field are on the first and C11 only on the
        ' next, reached by MenuRecord+1; the hour "06" must be accepted at start.
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "SCHEMA=Tree+Hedge+Field+C4+C5+C6+C7+C8+C9+C10+C11", "SHFFTSTARTTIMES=06")
        Answer()
        Dim f As frmMain = StartMain()
        Menu(f, "MenuRecord")
        Assert.Subset(Tiles(f).ToHashSet(), New HashSet(Of String)({"MenuRecord+1", "CancelRecord", "DoRecord Tree", "DoRecord Hedge", "DoRecord Field"}))
        Assert.DoesNotContain("DoRecord C11", Tiles(f))
        Menu(f, "MenuRecord+1")
        Assert.Subset(Tiles(f).ToHashSet(), New HashSet(Of String)({"MenuRecord-1", "DoRecord C11"}))
        Assert.DoesNotContain("DoRecord Tree", Tiles(f))
        Menu(f, "MenuRecord-1")
        Assert.Contains("DoRecord Tree", Tiles(f))
        ' With no symbol file, a repainted tile asks again for its class's preview.
        Dim bTree As mButton = f.myMenu.Controls.OfType(Of mButton)().First(Function(b) CStr(GetField(b, "_sCmd")) = "DoRecord Tree")
        ' The picture shows before the handler is added, so any request counted below comes from
        ' the repaint.
        Assert.True(WaitFor(Function() bTree.picBtn.Visible, 5))
        Dim asPreviews As New List(Of String)
        ' The handler collects the names the menu asks previews for; the assertions need the class
        ' "Tree", not the tile command.
        AddHandler f.myMenu.eMenuRequestFeaturePreview, Sub(ByRef pic As System.Windows.Forms.PictureBox, sFeature As String) asPreviews.Add(sFeature)
        bTree.picBtn.Refresh()
        Pump(0.3)
        Assert.Contains("Tree", asPreviews)
        Assert.DoesNotContain("DoRecord Tree", asPreviews)

        Menu(f, "DoRecord Tree")
        Assert.Equal("New Tree", f.Text)
        Assert.Equal("Point Required", FieldValue(f, "GEOM"))
        TapField(f, "GEOM")
        ' Tapping the GEOM field opens digitising; one map tap and DigitiseAccept store the point.
        TapMap(f, 100, 100)
        Menu(f, "DigitiseAccept")
        Assert.Equal("Point Stored", FieldValue(f, "GEOM"))
        TapField(f, "Species")
        Pick(f, "Ash")
        Assert.Equal("Ash", FieldValue(f, "Species"))
        Menu(f, "DataEntrySave")
        Dim sTree As String = JobLines().Last
        ' FOIDs join DEVICE and the running number PTNUM: the first record is D1-1 and PTNUM then
        ' reads 2; Hedge and Field below get D1-2 and D1-3.
        Assert.StartsWith("{_CLASS:""Tree"",_FOID:""D1-1"",_GEOM:""POINT(", sTree)
        Assert.Contains("Species:""Ash""", sTree)
        Assert.Equal("2", pelritoUtils.GetConfigSetting("PTNUM"))

        Menu(f, "MenuRecord")
        Menu(f, "DoRecord Hedge")
        TapField(f, "GEOM")
        TapMap(f, 100, 150)
        TapMap(f, 200, 180)
        Menu(f, "DigitiseAccept")
        ' Two taps make a line of two nodes.
        Assert.Equal("2 Nodes Stored", FieldValue(f, "GEOM"))
        f.myDataEntry.SetNewFieldValue("Type", "Mixed")
        Menu(f, "DataEntrySave")
        Assert.StartsWith("{_CLASS:""Hedge"",_FOID:""D1-2"",_GEOM:""LINESTRING(", JobLines().Last)

        Menu(f, "MenuRecord")
        Menu(f, "DoRecord Field")
        TapField(f, "GEOM")
        TapMap(f, 100, 250)
        TapMap(f, 200, 250)
        TapMap(f, 150, 320)
        Menu(f, "DigitiseAccept")
        f.myDataEntry.SetNewFieldValue("Crop", "Wheat")
        Menu(f, "DataEntrySave")
        Dim sField As String = JobLines().Last
        Assert.StartsWith("{_CLASS:""Field"",_FOID:""D1-3"",_GEOM:""POLYGON((", sField)
        Dim pts As New List(Of pelritoMaths.dPT3d)
        ' Three taps make a polygon whose ring is closed by repeating the first node, so WKTtoPTS
        ' counts 4 points.
        Assert.Equal(4, pelritoMaths.WKTtoPTS(pelritoUtils.ExtractJSONfield("_GEOM", sField), pts))
        Assert.Equal(3, Engine(f).pelritoFeatureList.Count)
        f.Close()
    End Sub

    ' Each field type through the on-screen entry, "!" defaults, remembered values, .ILU
    ' lookups, the mandatory check and cancel.
    <Fact>
    Public Sub DataEntryFieldTypes()
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "SCHEMA=Survey+Tree")
        ' Species lists Oak, Ash and Elm1 to Elm99, 101 entries; Count is a number from 1 to 50;
        ' the "!D" and "!USER" defaults give today's date and the user; Marks allows several
        ' choices joined by ";".
        WriteForm("Survey", "{FeatureType:""Point"",FeatureStyling:""Red,1""},",
                  "{FieldName:""Code"",FieldDesc:""Code"",Mandatory:""True"",FieldType:""Text"",FieldLength:""10"",Default:""Code.TXT""},",
                  "{FieldName:""Species"",FieldDesc:""Species"",FieldType:""List"",ListEntries:""Oak,Ash" & String.Concat(Enumerable.Range(1, 99).Select(Function(i) ",Elm" & i)) & """},",
                  "{FieldName:""Latin"",FieldDesc:""Latin"",FieldType:""Text""},",
                  "{FieldName:""Leaf"",FieldDesc:""Leaf"",FieldType:""Text""},",
                  "{FieldName:""Count"",FieldDesc:""Count"",FieldType:""Numeric"",FieldLength:""3"",FieldDecimals:""-1"",Min:""1"",Max:""50""},",
                  "{FieldName:""Seen"",FieldDesc:""Seen"",FieldType:""Date/Time"",FieldLength:""10"",Default:""!D""},",
                  "{FieldName:""Marks"",FieldDesc:""Marks"",FieldType:""List"",ListEntries:""Bark,Leaf,Root,<Add Other>"",MultiSelect:"";""},",
                  "{FieldName:""Photo"",FieldDesc:""Photo"",FieldType:""Photo""},",
                  "{FieldName:""Plan"",FieldDesc:""Plan"",FieldType:""Sketch""},",
                  "{FieldName:""Tag"",FieldDesc:""Scan Barcode"",FieldType:""Text""},",
                  "{FieldName:""Who"",FieldDesc:""Who"",FieldType:""Text"",Default:""!USER""},")
        ' The first column matches the Species value and the next two go to Latin and Leaf, in
        ' file order.
        File.WriteAllText(pelritoUtils.GetMyDaldarixFormsFolder() & "\Species.ILU", "Ash,Fraxinus,Pinnate" & vbCrLf & "Oak,Quercus,Lobed" & vbCrLf)
        ' The Tag field, described "Scan Barcode", must receive this value.
        Environment.SetEnvironmentVariable("K_SCANNER_CODE", "TAG-0042")
        Answer()
        Dim f As frmMain = StartMain()
        Menu(f, "DoRecord Survey")
        Assert.Equal("Ann", FieldValue(f, "Who"))
        Assert.Equal(Date.Now.ToString("dd/MM/yyyy"), FieldValue(f, "Seen"))

        ' The heading's links and length figure lie inside it; a tap on a link does its work (the
        ' figure takes none).
        Dim sip As pelritoSIPControl = f.myDataEntry.mySIP
        ' Checks that a heading control is shown and lies inside its parent's width, then calls
        ' its protected OnClick through reflection.
        Dim tap = Sub(c As Control)
                      Assert.True(c.Visible AndAlso c.Left >= 0 AndAlso c.Right <= c.Parent.Width, c.Name & " outside the heading")
                      Invoke(c, "OnClick", EventArgs.Empty)
                  End Sub
        ' Pixel (150, 40) lies on the stroke "20,40 300,40" given to the sketchpad, which draws in
        ' red 3 px wide; the check asks for strong red and little green.
        Dim red = Function(img As Image) img IsNot Nothing AndAlso CType(img, Bitmap).GetPixel(150, 40).R > 200 AndAlso CType(img, Bitmap).GetPixel(150, 40).G < 100
        TapField(f, "Code")
        tap(sip.lblLength)
        ' The length figure shows the field's FieldLength, 10.
        Assert.Equal("10", sip.lblLength.Text)
        Type(f, "C7")
        TapField(f, "Species")
        tap(sip.lnkFilter)
        Type(f, "O")
        ' Filtering on "O" leaves only Oak visible among the 101 entries.
        Assert.Equal({"Oak"}, Grid(sip, "gridList").Rows.Cast(Of Row)().Where(Function(r) r.Height > 0).Select(Function(r) r(0).ToString))
        Pick(f, "Oak")
        Assert.Equal({"Oak", "Quercus", "Lobed"}, {FieldValue(f, "Species"), FieldValue(f, "Latin"), FieldValue(f, "Leaf")})

        TapField(f, "Count")
        Type(f, "99")
        Assert.Contains("Entry above maximum(50)", Messages)
        ' 99 is above Max 50, so the entry is refused with a message and the field stays empty.
        Assert.Equal("", FieldValue(f, "Count"))
        Type(f, "12")
        Assert.Equal("12", FieldValue(f, "Count"))
        TapField(f, "Seen")
        Type(f, "01/02/2025")
        Assert.Equal("01/02/2025", FieldValue(f, "Seen"))

        TapField(f, "Marks")
        ' Leaf is ticked and then cleared again, so it must not reach the value.
        Pick(f, "Leaf")
        tap(sip.lnkClear)
        Assert.DoesNotContain(Grid(sip, "gridList").Rows.Cast(Of Row)(), Function(r) r(0).ToString.StartsWith("+"))
        Pick(f, "Bark")
        Pick(f, "Root")
        Pick(f, "<Add Other>")
        Type(f, "Moss")                                         ' joins the ticks made before it
        Accept(f)
        ' Ticks keep their list order and the typed Moss comes last, joined by the form's ";".
        Assert.Equal("Bark;Root;Moss", FieldValue(f, "Marks"))

        Environment.SetEnvironmentVariable("PELRITO_SKETCH_STROKES", "20,40 300,40")
        ' With PELRITO_SKETCH_STROKES set the sketchpad draws the stroke and saves without a
        ' window; the photo preview has no red until markup runs the sketchpad on it.
        TapField(f, "Photo")
        Assert.True(WaitFor(Function() sip.picPreview.Image IsNot Nothing, 30))
        Assert.False(red(sip.picPreview.Image))
        tap(sip.lnkMarkup)
        Assert.True(WaitFor(Function() red(sip.picPreview.Image), 30))
        Accept(f)
        ' Pictures are named from class, FOID and field name: Survey, D1-1, Photo.
        Assert.Equal("Survey-D1-1-Photo.JPG", FieldValue(f, "Photo"))

        TapField(f, "Plan")
        ' A Sketch field starts the sketchpad with no picture, which draws on a blank page and
        ' saves that as the picture.
        Invoke(sip, "panelCamera_Click", Nothing, EventArgs.Empty)
        Assert.True(WaitFor(Function() red(sip.picPreview.Image), 30))
        Accept(f)
        Assert.Equal("Survey-D1-1-Plan.JPG", FieldValue(f, "Plan"))
        Environment.SetEnvironmentVariable("PELRITO_SKETCH_STROKES", Nothing)

        TapField(f, "Tag")
        ' Up to 30 s for the scanned code to arrive in the entry box.
        Assert.True(WaitFor(Function() f.myDataEntry.mySIP.txtText.Text = "TAG-0042", 30))
        Accept(f)
        Assert.Equal("TAG-0042", FieldValue(f, "Tag"))
        Environment.SetEnvironmentVariable("K_SCANNER_CODE", Nothing)
        ' The scanner's output file in Temp is removed once its code has been read.
        File.Delete(pelritoUtils.GetTempFolder() & "\BarCodeScanner.TXT")

        ' No geometry yet: the save is refused; with a point it is stored with every value.
        Answer(1)
        ' No geometry yet: choice 1 answers the refusal and the data entry stays open.
        Menu(f, "DataEntrySave")
        Assert.True(f.myDataEntry.Visible)
        f.myDataEntry.SetNewGeom("POINT(10 20 0)", "", "PEN")
        Menu(f, "DataEntrySave")
        Dim sRec As String = JobLines().Last
        For Each s As String In {"Code:""C7""", "Species:""Oak""", "Latin:""Quercus""", "Count:""12""", "Seen:""01/02/2025""", "Marks:""Bark;Root;Moss""", "Photo:""Survey-D1-1-Photo.JPG""", "Plan:""Survey-D1-1-Plan.JPG""", "Tag:""TAG-0042""", "Who:""Ann"""}
            Assert.Contains(s, sRec)
        Next
        Dim sJobDir As String = pelritoUtils.GetCurrentJobFolder()
        Assert.True(File.Exists(sJobDir & "\Survey-D1-1-Plan.JPG"))
        ' The path's backslashes become slashes before Image.FromFile; Using releases the file
        ' once read.
        Using img As Image = Image.FromFile(sJobDir.Replace("\", "/") & "/Survey-D1-1-Photo.JPG")
            Assert.True(red(img))
        End Using

        ' The next record remembers Code; a missing mandatory value is refused; cancel stores
        ' nothing.
        Menu(f, "DoRecord Survey")
        ' Code's default is Code.TXT, and the last saved value, C7, comes back in the next record.
        Assert.Equal("C7", FieldValue(f, "Code"))
        f.myDataEntry.SetNewFieldValue("Code", "")
        f.myDataEntry.SetNewGeom("POINT(11 21 0)", "", "PEN")
        ' With Code empty and mandatory, the save is refused although the record has a point.
        Answer(1)
        Menu(f, "DataEntrySave")
        Assert.True(f.myDataEntry.Visible)
        Answer(1)
        Menu(f, "DataEntryCancel")
        Assert.False(f.myDataEntry.Visible)
        ' Cancel stored nothing, so only the first Survey record is in the job.
        Assert.Single(JobLines().Where(Function(l) l.Contains("_CLASS:""Survey""")))
        f.Close()
    End Sub

    ' A sectioned form (fold, counts, Back), a child feature recorded on the parent's point
    ' and back to the parent, Repeat of remembered values, auto-accept of an ImmediateSave form.
    <Fact>
    Public Sub DataEntrySectionsChildRepeatAutoAccept()
        ' MANUALREPEAT=Active shows the DataEntryRepeat tile on a new record.
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "SCHEMA=Pole+Peg", "MANUALREPEAT=Active", "RETURNTOPARENT=True")
        ' S1 has no FieldType and heads a section holding Cap and Wire, hence "0/2 Completed";
        ' ChildFeatures names Stay as the child.
        WriteForm("Pole", "{FeatureType:""Point"",ChildFeatures:""Stay""},",
                  "{FieldName:""Ref"",FieldDesc:""Ref"",FieldType:""Text"",Default:""Ref.TXT""},",
                  "{FieldName:""S1"",FieldDesc:""Top Section""},",
                  "{FieldName:""Cap"",FieldDesc:""Cap"",FieldType:""Text""},",
                  "{FieldName:""Wire"",FieldDesc:""Wire"",FieldType:""Text""},")
        WriteForm("Stay", "{FeatureType:""Point""},", "{FieldName:""Kind"",FieldDesc:""Kind"",FieldType:""Text""},")
        WriteForm("Peg", "{FeatureType:""Point""},", "{FieldName:""ImmediateSave"",FieldDesc:""-Auto"",Default:""True""},", "{FieldName:""Note"",FieldDesc:""Note"",FieldType:""Text""},")
        Answer()
        Dim f As frmMain = StartMain()
        Menu(f, "DoRecord Pole")
        Dim g As SmartGrid = Grid(f.myDataEntry, "lstDataEntry")
        Assert.Equal("0/2 Completed", FieldValue(f, "S1"))
        Dim iCap As Integer = g.Rows.Cast(Of Row)().ToList().FindIndex(Function(r) r(1) IsNot Nothing AndAlso r(1).ToString = "Cap")
        ' Rows inside a folded section have height 0 until its heading is tapped.
        Assert.Equal(0, g.Rows(iCap).Height)
        TapField(f, "S1")
        Assert.True(g.Rows(iCap).Height > 0)
        Assert.Contains("DataEntryReturnToMain", Tiles(f))
        TapField(f, "Cap")
        Type(f, "Steel")
        ' Filling Cap raises the count to 1/2.
        Assert.Equal("1/2 Completed", FieldValue(f, "S1"))
        Menu(f, "DataEntryReturnToMain")
        ' Back folds the section again.
        Assert.Equal(0, g.Rows(iCap).Height)
        TapField(f, "Ref")
        Type(f, "P-1")

        ' Save offers the child; with no GPS fix (beyond tolerance) it gets its own point, and its
        ' save returns to the parent (RETURNTOPARENT).
        f.myDataEntry.SetNewGeom("POINT(5 6 0)", "", "PEN")
        ' Two answers are queued, in order, for the two questions this save raises.
        Answer(2, 1)
        Menu(f, "DataEntrySave")
        Assert.Equal("New Stay", f.Text)
        Assert.Equal("Point Required", FieldValue(f, "GEOM"))
        TapField(f, "GEOM")
        TapMap(f, 120, 160)
        Menu(f, "DigitiseAccept")
        f.myDataEntry.SetNewFieldValue("Kind", "Guy")
        Menu(f, "DataEntrySave")
        ' Saving the child reopens the parent as an edit, which is saved again with choice 1.
        Assert.Equal("Edit Pole", f.Text)
        Answer(1)
        Menu(f, "DataEntrySave")
        Assert.False(f.myDataEntry.Visible)
        ' Pole took D1-1, so its child is D1-2.
        Assert.StartsWith("{_CLASS:""Stay"",_FOID:""D1-2"",_GEOM:""POINT(", JobLines().Single(Function(l) l.Contains("Stay")))
        ' The second save of Pole leaves one Pole line, the earlier one having been emptied as
        ' edits do in EditDeleteAndUndo.
        Assert.Single(JobLines().Where(Function(l) l.StartsWith("{_CLASS:""Pole""")))

        ' Repeat fills the remembered Ref again.
        Menu(f, "DoRecord Pole")
        Assert.Contains("DataEntryRepeat", Tiles(f))
        f.myDataEntry.SetNewFieldValue("Ref", "")
        Menu(f, "DataEntryRepeat")
        Assert.Equal("P-1", FieldValue(f, "Ref"))
        Answer(1)
        Menu(f, "DataEntryCancel")

        ' An ImmediateSave form saves itself once it has its point.
        Menu(f, "DoRecord Peg")
        ' Peg's ImmediateSave field is hidden by its "-" description and set True by default; the
        ' record saves itself after DigitiseAccept, waited for up to 15 s.
        TapField(f, "GEOM")
        TapMap(f, 120, 160)
        Menu(f, "DigitiseAccept")
        Assert.True(WaitFor(Function() JobLines().Any(Function(l) l.StartsWith("{_CLASS:""Peg""")), 15))
        Assert.False(f.myDataEntry.Visible)
        f.Close()
    End Sub

    ' Edit and delete from the Data View and from the map (a tap selects), Undo Last, in a
    ' job the program wrote and loaded again at its next start.
    <Fact>
    Public Sub EditDeleteAndUndo()
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann")
        Answer()
        Dim f As frmMain = StartMain()
        For i As Integer = 1 To 5
            RecordTree(f, "Oak", "POINT(" & (1000 + i * 50) & " 2000 0)")
        Next
        f.Close()
        ' The second start loads the job from its file.
        f = StartMain()

        Menu(f, "DataView")
        PickRow(f, "D1-4")
        Menu(f, "DataViewEdit")
        Assert.Equal("Edit Tree", f.Text)
        Assert.Equal("Oak", FieldValue(f, "Species"))
        TapField(f, "Species")
        Pick(f, "Beech")
        Menu(f, "DataEntrySave")
        Assert.True(f.myDataView.Visible)
        Dim lines As String() = JobLines()
        Assert.Equal(1, lines.Count(Function(l) l.Contains("_FOID:""D1-4""")))
        Assert.Equal("", lines(4).Trim)
        Assert.Contains("Species:""Beech""", lines.Last)

        Menu(f, "DataViewToolbox")
        PickRow(f, "D1-2")
        Answer(1)
        Menu(f, "Delete")
        ' Delete empties D1-2's line and appends a FEATUREDELETE entry naming class and FOID.
        Assert.Equal("", JobLines()(2).Trim)
        Assert.Contains("{FEATUREDELETE:""Tree,D1-2""},", JobLines())
        ' Newest first by file position: the edited D1-4 is now last in the file, so it leads,
        ' followed by D1-5, D1-3 and D1-1.
        Assert.Equal({"D1-4", "D1-5", "D1-3", "D1-1"}, ViewRows(f))

        ' On the map: the Data View's Map button centres the feature, a tap there selects it.
        PickRow(f, "D1-3")
        Menu(f, "DataViewMap")
        ' DataViewMap centres D1-3, so a tap at the canvas centre selects it.
        TapMap(f, f.myMapView.picCanvas.Width \ 2, f.myMapView.picCanvas.Height \ 2)
        Assert.Equal("D1-3", f.myMapView.GetSelectedFeature().sFOID)
        Menu(f, "MapViewEdit")
        Assert.Equal("Oak", FieldValue(f, "Species"))
        f.myDataEntry.SetNewFieldValue("Species", "Ash")
        Menu(f, "DataEntrySave")
        Assert.Contains("_FOID:""D1-3""", JobLines().Last)
        Assert.Contains("Species:""Ash""", JobLines().Last)
        ' An edit started from the map returns to the map.
        Assert.True(f.myMapView.Visible)

        Menu(f, "DataView")
        PickRow(f, "D1-3")
        Menu(f, "DataViewMap")
        TapMap(f, f.myMapView.picCanvas.Width \ 2, f.myMapView.picCanvas.Height \ 2)
        Menu(f, "MapToolbox")
        Answer(1)
        Menu(f, "Delete")
        ' Deleted from the map toolbox, D1-3 leaves the engine's list.
        Assert.DoesNotContain(Engine(f).pelritoFeatureList, Function(x) x.sFOID = "D1-3")

        ' Undo Last takes away the last feature recorded.
        RecordTree(f, "Birch", "POINT(1400 2000 0)")
        ' Numbering goes on after the restart: the next tree is D1-6.
        Assert.Contains(Engine(f).pelritoFeatureList, Function(x) x.sFOID = "D1-6")
        Menu(f, "MapView")
        Menu(f, "MapDeleteLast")
        Assert.Equal({"D1-1", "D1-4", "D1-5"}, Engine(f).pelritoFeatureList.Select(Function(x) x.sFOID).OrderBy(Function(x) x).ToArray())
        ' Undo Last removes the record from the list and its line from the file, where Delete
        ' appends a FEATUREDELETE entry instead.
        Assert.DoesNotContain(JobLines(), Function(l) l.Contains("Birch"))
        f.Close()
    End Sub

    ' The Data View list (newest first, preview text), the filters (all, hide updated, single
    ' class, attribute, plot), search, the distance column, row moves and zoom to a feature.
    <Fact>
    Public Sub DataView()
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "SCHEMA=Plant+Hedge")
        WriteForm("Plant", "{FeatureType:""Point"",Preview:""Species,DBH"",FeatureShortName:""P""},",
                  "{FieldName:""Species"",FieldDesc:""Species"",FieldType:""Text""},", "{FieldName:""DBH"",FieldDesc:""DBH"",FieldType:""Numeric""},")
        ' One edit stamp shared by all the records.
        Dim sAt As String = ",_EDITTED:""01/03/2026 10:00:00"","
        Directory.CreateDirectory(pelritoUtils.GetMyJobDataFolder() & "\My First Job")
        ' P2 alone is styled Gray, the record the "hide updated" filter drops.
        File.WriteAllLines(pelritoUtils.GetJobPath("My First Job"), {"{Comment:""Plots""},",
            "{_CLASS:""Plant"",_FOID:""P1"",_GEOM:""POINT(1000 2000 0)"",_STYLE:""Green,1""" & sAt & "Species:""Oak"",DBH:""40"",PlotNo:""7""},",
            "{_CLASS:""Plant"",_FOID:""P2"",_GEOM:""POINT(1030 2040 0)"",_STYLE:""Gray,1""" & sAt & "Species:""Oak"",DBH:""55"",PlotNo:""7""},",
            "{_CLASS:""Plant"",_FOID:""P3"",_GEOM:""POINT(1300 2000 0)"",_STYLE:""Green,1""" & sAt & "Species:""Ash"",DBH:""20"",PlotNo:""8""},",
            "{_CLASS:""Plant"",_FOID:""P4"",_GEOM:""POINT(1000 2300 0)"",_STYLE:""Green,1""" & sAt & "Species:""Oak"",DBH:""10"",PlotNo:""7""},",
            "{_CLASS:""Hedge"",_FOID:""H1"",_GEOM:""LINESTRING(1000 2100 0,1100 2100 0)"",_STYLE:""Blue,1""" & sAt & "Type:""Mixed""},"})
        ' The cached plot number is 7.
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\PlotNo.txt", "7")
        Answer()
        Dim f As frmMain = StartMain()
        Menu(f, "DataView")
        Pump(0.5)
        ' Newest first is the reverse of file order.
        Assert.Equal({"H1", "P4", "P3", "P2", "P1"}, ViewRows(f))
        Dim g As SmartGrid = Grid(f.myDataView, "lstDataView")
        ' The last row is P1: column 0 shows the short name P, column 1 the Preview fields as
        ' "name:value".
        Assert.Equal({"P", "Species:Oak DBH:40"}, {g.Rows(4)(0).ToString, g.Rows(4)(1).ToString.Trim})

        ' The Toolbox filters: hide updated (grey), single class, attribute, plot, show all.
        Dim filter = Sub(iChoice As Integer)
                         Menu(f, "DataViewToolbox")
                         Answer(iChoice)
                         Menu(f, "Filter")
                     End Sub
        ' Each filter call opens the Toolbox, queues the choice and runs Filter; choices 1 to 5
        ' are show all, hide updated, single class, attribute and plot.
        filter(2)
        Assert.Equal({"H1", "P4", "P3", "P1"}, ViewRows(f))
        filter(3)
        Assert.Contains("DoSelect Hedge", Tiles(f))
        Menu(f, "DoSelect Hedge")
        Assert.Equal({"H1"}, ViewRows(f))
        ' The attribute's entry shows the Exact box with its label; ticked, "ash" matches the whole value.
        Dim sip As pelritoSIPControl = f.myDataEntry.mySIP
        Dim bLabelShown As Boolean
        ' The attribute entry only appears inside filter(4), so a timer checks the Exact box,
        ' ticks it and types "ash" from there.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               If Not sip.chkReview.Visible Then Return
                               t.Stop()
                               bLabelShown = sip.chkReview.Text = "Exact" AndAlso sip.chkReview.Height >= sip.chkReview.Font.Height
                               sip.chkReview.Checked = True
                               Type(f, "ash")
                           End Sub
        t.Start()
        filter(4)
        Assert.True(bLabelShown, "the Exact box is too low for Mono to draw its label")
        ' "ash" matches P3's "Ash" although the case differs, and no other Plant.
        Assert.Equal({"P3"}, ViewRows(f))
        filter(5)
        ' Only P2 and P1 are expected, not P4, although P4 also carries PlotNo 7.
        Assert.Equal({"P2", "P1"}, ViewRows(f))
        filter(1)
        Assert.Equal({"H1", "P4", "P3", "P2", "P1"}, ViewRows(f))
        AnswerSIP("oak")
        Menu(f, "DataViewSearch")
        ' The search matches Species Oak on P4, P2 and P1, in view order.
        Assert.Equal({"P4", "P2", "P1"}, ViewRows(f))
        filter(1)

        ' Distances from the position; the arrow keys move over shown rows only.
        f.myDataView.SetCurrentLocation(1000, 2000)
        Menu(f, "DataViewToolbox")
        Menu(f, "Show Distance")
        ' Distances from (1000, 2000) in row order: H1's line runs along Y 2100, so 100m; P4 and
        ' P3 are 300m away; P2 is √(30² + 40²) = 50m; P1 sits on the position and shows "0.0m".
        Assert.Equal({"100m", "300m", "300m", "50m", "0.0m"}, g.Rows.Cast(Of Row)().Select(Function(r) r(4).ToString).ToArray())
        filter(2)
        PickRow(f, "P3")
        ' With P2 hidden by filter(2), Down from P3 skips to P1, and two Ups go back over P3 to
        ' P4.
        Invoke(f, "frmMain_KeyUp", f, New KeyEventArgs(Keys.Down))
        Assert.Equal("P1", Engine(f).pelritoFeatureList(CInt(g.Rows(g.ActiveRowIndex)(2))).sFOID)
        Invoke(f, "frmMain_KeyUp", f, New KeyEventArgs(Keys.Up))
        Invoke(f, "frmMain_KeyUp", f, New KeyEventArgs(Keys.Up))
        Assert.Equal("P4", f.myDataView.GetSelectedFeature().sFOID)

        Menu(f, "DataViewMap")
        Assert.True(f.myMapView.Visible)
        ' The map takes over the Data View's selection.
        Assert.Equal("P4", f.myMapView.GetSelectedFeature().sFOID)
        f.Close()
    End Sub

End Class
