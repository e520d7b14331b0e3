Imports System.IO

' Outside programs that a job starts and waits on, from k-mobile's side.
Public Class ProgramsTests

    ' View PDF: the viewer is told the class's PDF folder and what it reports read goes into
    ' the "PDF QA" field.
    <Fact>
    Public Sub ViewPdfFillsQaField()
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "PDFVIEW=Active", "SCHEMA=Inspect")
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetFormFilePath("Inspect"), "{FeatureType:""None""}," & vbCrLf &
            "{FieldName:""PDF QA"",FieldDesc:""PDF QA"",FieldType:""Text"",FieldLength:""200""}," & vbCrLf)
        Dim sStore As String = pelritoUtils.GetMyDaldarixFolder() & "\PDFStore\Inspect"
        pelritoUtils.WriteCompleteFile(sStore & "\Manual.txt", "Page one")
        Answer()
        Dim f As frmMain = StartMain()
        Menu(f, "DoRecord Inspect")
        Assert.Equal("New Inspect", f.Text)
        Assert.Contains("QuickSwitch", Tiles(f))
        Menu(f, "View PDF")
        Assert.Equal(sStore, pelritoUtils.ReadCompleteFile(pelritoUtils.GetTempFolder() & "\PDFinstruction.txt"))
        Assert.True(Started("pelritoPDFviewer.exe"))

        pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder() & "\PDFread.txt", "Read Manual.txt")
        Assert.True(WaitFor(Function() Not File.Exists(pelritoUtils.GetTempFolder() & "\PDFread.txt"), 5))
        Dim sFOID As String = "", sClass As String = "", sGeom As String = "", sJSON As String = ""
        f.myDataEntry.GetUpdatedDataGrid(False, sFOID, sClass, sGeom, sJSON, True)
        Assert.Equal("Read Manual.txt", pelritoUtils.ExtractJSONfield("PDF QA", sJSON))
        f.Close()
    End Sub

    ' Map Sync: the WMS program is asked for each WMS layer on at the map's level; the tile set it
    ' leaves is read back when it asks for a redraw.
    <Fact>
    Public Sub MapSyncFetchesWmsLayer()
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "LASTEN=366000,343000")
        Dim sMaps As String = pelritoUtils.GetMyDocsFolder() & "\OS Data"
        pelritoUtils.WriteCompleteFile(sMaps & "\Aerial.TXT", "Aerial photography")
        pelritoUtils.SetSetting("LEVEL4", "Aerial", pelritoUtils.GetMyDaldarixFolder() & "\K-Overlay.txt")
        Dim sRedraw As String = pelritoUtils.GetTempFolder() & "\WMSRedraw.TXT"
        Dim f As frmMain = StartMain()
        Menu(f, "MapView")
        Menu(f, "Map Sync")
        Assert.True(WaitFor(Function() File.Exists(sMaps & "\Aerial\index.inx"), 20))
        Assert.True(WaitFor(Function() Not File.Exists(sRedraw), 10))
        Assert.StartsWith("wms", pelritoUtils.ReadCompleteFile(sMaps & "\Aerial\index.inx"))
        f.Close()
        Directory.Delete(sMaps, True)
    End Sub

End Class
