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

    ' Form rules the data entry job's forms don't use: a "!FOID" default takes the feature's ID, and a "-"
    ' field without a value is hidden while the others show.
    <Fact>
    Public Sub FoidDefaultAndHiddenField()
        WriteForm("DeTree", "{FeatureType:""Point""}",
                  "{FieldName:""TreeID"",Default:""!FOID""}",
                  "{FieldName:""Note"",FieldDesc:""-Note""}",
                  "{FieldName:""Height"",FieldType:""Numeric""}")
        Dim host As Form = Nothing
        Dim de As mDataEntry = NewDataEntry(host)
        de.LoadDataEntryGrid(True, "DeTree", "T1", "POINT(1 2 3)", "")
        Dim g As SmartGrid = Grid(de)
        Assert.Equal({"TreeID", "T1"}, {g.Rows(2)(0).ToString, g.Rows(3)(0).ToString.Trim})
        Assert.Equal(0, g.Rows(4).Height)
        Assert.Equal(0, g.Rows(5).Height)
        Assert.True(g.Rows(7).Height > 0)
        host.Dispose()
    End Sub

    ' The record text of an edit: a bracketed colour restyles the record and a date mask saves
    ' empty.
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

End Class
