Imports System.IO
Imports System.Linq
Imports Resco.Controls.SmartGrid

Public Class DataEntryTests

    Private Shared Function NewDataEntry(ByRef host As Form) As mDataEntry
        host = New Form
        Dim de As New mDataEntry
        host.Controls.Add(de)
        Return de
    End Function

    Private Shared Function Grid(ByVal de As mDataEntry) As SmartGrid
        Return de.Controls.OfType(Of SmartGrid)().First()
    End Function

    <Fact>
    Public Sub FormFileLoadsIntoGridWithDefaultsHiddenFieldsAndSections()
        WriteForm("DeTree", "{FeatureType:""Point""}",
                  "{FieldName:""Species"",FieldDesc:""Tree species"",Default:""Oak"",Mandatory:""True""}",
                  "{FieldName:""TreeID"",Default:""!FOID""}",
                  "{FieldName:""Note"",FieldDesc:""-Note""}",
                  "{FieldName:""Height"",FieldType:""Numeric""}")
        Dim host As Form = Nothing
        Dim de As mDataEntry = NewDataEntry(host)
        de.LoadDataEntryGrid(True, "DeTree", "T1", "POINT(1 2 3)", "")
        Dim g As SmartGrid = Grid(de)

        ' A label row and a value row per field, geometry first.
        Assert.Equal("New DeTree", host.Text)
        Assert.Equal(10, g.Rows.Count)
        Assert.Equal("Point Stored", g.Rows(1)(0).ToString.Trim)
        Assert.Equal("Tree species*", g.Rows(2)(0))
        Assert.Equal("Species", g.Rows(3)(1))
        Assert.Equal("Oak", g.Rows(3)(0).ToString.Trim)
        Assert.Equal("T1", g.Rows(5)(0).ToString.Trim)
        Assert.Equal("TreeID", g.Rows(4)(0))
        ' A "-" field without a value is hidden, the others are shown.
        Assert.Equal(0, g.Rows(6).Height)
        Assert.Equal(0, g.Rows(7).Height)
        Assert.True(g.Rows(9).Height > 0)

        ' Fields under a " Section" heading start folded and the heading counts the filled ones.
        WriteForm("DePaged", "{FieldName:""A"",FieldDesc:""Alpha""}",
                  "{FieldName:""S1"",FieldDesc:""Pole Section""}",
                  "{FieldName:""B"",FieldDesc:""Bravo"",Default:""x""}",
                  "{FieldName:""C"",FieldDesc:""Charlie""}")
        de.LoadDataEntryGrid(False, "DePaged", "P1", "", "")
        Assert.Equal("Edit DePaged", host.Text)
        Assert.Equal("Point Required", g.Rows(1)(0).ToString.Trim)
        Assert.Equal("1/2 Completed", g.Rows(5)(0))
        Assert.True(g.Rows(2).Height > 0 And g.Rows(4).Height > 0 And g.Rows(5).Height > 0)
        Assert.True(g.Rows(6).Height = 0 And g.Rows(7).Height = 0 And g.Rows(9).Height = 0)
        host.Dispose()
    End Sub

    <Fact>
    Public Sub GetUpdatedDataGridBuildsTheRecordText()
        WriteForm("DeValve", "{FeatureType:""Point""}",
                  "{FieldName:""Size"",FieldDesc:""Valve size""}",
                  "{FieldName:""Fitted"",Default:""dd/mm/yyyy""}",
                  "{FieldName:""Colour"",Default:""Blue""}")
        Dim host As Form = Nothing
        Dim de As mDataEntry = NewDataEntry(host)
        de.LoadDataEntryGrid(False, "DeValve", "V9", "POINT(5 6 0)", "{_CLASS:""DeValve"",_FOID:""V9"",_STYLE:""Red,2"",Size:""150""},")
        de.SetNewFieldValue("Colour", "Pass[Green]")

        Dim bNew As Boolean = True
        Dim sClass As String = "", sFOID As String = "", sGEOM As String = "", sJSON As String = ""
        de.GetUpdatedDataGrid(bNew, sClass, sFOID, sGEOM, sJSON, False)
        Assert.False(bNew)
        Assert.Equal("DeValve", sClass)
        Assert.Equal("V9", sFOID)
        Assert.Equal("POINT(5 6 0)", sGEOM)
        ' The bracketed colour restyles the record, the date mask saves empty, no trailing comma.
        Assert.StartsWith("_STYLE:""Green,2"",_EDITTED:""", sJSON)
        Assert.EndsWith(""",Size:""150"",Fitted:"""",Colour:""Pass""", sJSON)
        Assert.DoesNotContain("GEOM", sJSON)
        host.Dispose()
    End Sub

    <Fact>
    Public Sub MandatoryCheckListsEmptyMandatoryFields()
        WriteForm("DePole", "{FeatureType:""None""}",
                  "{FieldName:""PoleNo"",FieldDesc:""Pole number"",Mandatory:""True""}",
                  "{FieldName:""Owner"",Mandatory:""True""}",
                  "{FieldName:""Remark""}")
        Directory.CreateDirectory(pelritoUtils.GetMyDaldarixFolder() & "\Cache")   ' made at start-up
        Dim host As Form = Nothing
        Dim de As mDataEntry = NewDataEntry(host)
        de.LoadDataEntryGrid(True, "DePole", "P1", "", "")
        Assert.Equal(6, Grid(de).Rows.Count)

        Assert.Equal("Pole number" & Environment.NewLine & "Owner", de.GetUnfilledMandatoryFields())
        de.SetNewFieldValue("Owner", "Acme")
        Assert.Equal("Pole number", de.GetUnfilledMandatoryFields())
        de.SetNewFieldValue("PoleNo", "P7")
        Assert.Equal("", de.GetUnfilledMandatoryFields())
        host.Dispose()
    End Sub

End Class
