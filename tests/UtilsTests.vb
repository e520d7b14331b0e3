Imports System.IO
Imports Xunit

''' <summary>
''' Each test goes through public pelritoUtils calls only, and any test that touches the Daldarix
''' folder puts back or deletes what it made in its Finally block.
''' </summary>
Public Class UtilsTests

    ' A folder of the test's own under the Daldarix folder, removed afterwards.
    Private Shared Function NewFolder() As String
        ' The GUID in "N" format is 32 hex digits with no hyphens, so each run gets a folder name
        ' of its own and leftovers from an earlier run do not clash with it.
        Dim s As String = pelritoUtils.GetMyDaldarixFolder() & "\UtilsTest" & Guid.NewGuid.ToString("N")
        Directory.CreateDirectory(s)
        Return s
    End Function

    <Fact>
    Public Sub ConfigRoundTripAndUnsetKey()
        Dim sConfig As String = pelritoUtils.GetMyDaldarixFolder() & "\K-Config.txt"
        ' SetConfigSetting writes to the real config file, so its presence and text are saved
        ' here; Finally either writes the old text back or deletes the file if there was none
        ' before.
        Dim bHad As Boolean = File.Exists(sConfig)
        Dim sOld As String = pelritoUtils.ReadCompleteFile(sConfig)
        Dim sDir As String = NewFolder()
        Try
            pelritoUtils.SetConfigSetting("UTESTA", "a,b:c")
            pelritoUtils.SetConfigSetting("UTESTB", "kept")
            ' The lower-case key replaces the value set two lines up, and the mixed-case read
            ' below finds it, so config keys match without regard to case; commas, colons and
            ' spaces in values come back unchanged.
            pelritoUtils.SetConfigSetting("utesta", "x, y")
            Assert.Equal("x, y", pelritoUtils.GetConfigSetting("UTestA"))
            Assert.Equal("kept", pelritoUtils.GetConfigSetting("UTESTB"))
            ' An unset key reads as an empty string.
            Assert.Equal("", pelritoUtils.GetConfigSetting("UTESTUNSET"))
            ' the same one-record text the Settings form loads
            Dim sText As String = pelritoUtils.ReadCompleteFile(sConfig)
            ' The config is kept as one JSON-like record beginning with "{", which is why
            ' ExtractJSONfield can read a key straight from the file text.
            Assert.StartsWith("{", sText)
            Assert.Equal("kept", pelritoUtils.ExtractJSONfield("UTESTB", sText))

            ' a named settings file starts empty and keeps its other keys
            Dim sFile As String = sDir & "\K-Overlay.txt"
            ' The file does not exist yet, and reading from it gives an empty string.
            Assert.Equal("", pelritoUtils.GetSetting("LEVEL1", sFile, -1))
            pelritoUtils.SetSetting("LEVEL1", "Roads,Rivers", sFile)
            pelritoUtils.SetSetting("L1-INV FW", "BITM 2.0 Chn12", sFile)
            ' Writing LEVEL1 again overwrites its value, while the key whose name holds a space
            ' and a hyphen keeps its own value.
            pelritoUtils.SetSetting("LEVEL1", "Roads", sFile)
            Assert.Equal("Roads", pelritoUtils.GetSetting("LEVEL1", sFile, -1))
            Assert.Equal("BITM 2.0 Chn12", pelritoUtils.GetSetting("L1-INV FW", sFile))
            Assert.Equal("", pelritoUtils.GetSetting("LEVEL2", sFile, -1))
        Finally
            If bHad Then pelritoUtils.WriteCompleteFile(sConfig, sOld) Else pelritoUtils.DeleteFile(sConfig)
            Directory.Delete(sDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub JsonExtractReplaceRemove()
        ' The Note value holds an embedded quote followed by a comma, and the last field name is
        ' itself quoted, so a parse cannot simply stop at the first quote or comma.
        Dim s As String = "{_CLASS:""Pole"",_STYLE:""Red,3"",Note:""12"" pipe, old"",_GEOM:""POINT(1 2)"",""q"":""v""},"
        Assert.Equal(New List(Of String) From {"_CLASS", "_STYLE", "Note", "_GEOM", "q"}, pelritoUtils.ExtractJSONFieldNames(s))
        Assert.Equal("Red,3", pelritoUtils.ExtractJSONfield("_STYLE", s))
        ' "note" finds Note, so field lookups ignore case.
        Assert.Equal("12"" pipe, old", pelritoUtils.ExtractJSONfield("note", s))
        Assert.Equal("v", pelritoUtils.ExtractJSONfield("q", s))
        Assert.Equal("", pelritoUtils.ExtractJSONfield("Missing", s))
        ' "Pole" appears only as a value, so it is not found as a field.
        Assert.Equal("", pelritoUtils.ExtractJSONfield("Pole", s))

        Dim r As String = pelritoUtils.ReplaceJSONfield("_STYLE", "Blue,1", s)
        Assert.Equal(s.Replace("Red,3", "Blue,1"), r)
        r = pelritoUtils.ReplaceJSONfield("COMPANY", "Acme", s)
        ' A field that is not there yet is added as a new pair just before the closing "},".
        Assert.Equal(s.Replace("},", ",COMPANY:""Acme""},"), r)
        Assert.Equal("a:""1"",b:""2""", pelritoUtils.ReplaceJSONfield("b", "2", "a:""1"""))
        ' In an empty record the new pair goes in with no leading comma.
        Assert.Equal("{b:""2""},", pelritoUtils.ReplaceJSONfield("b", "2", "{},"))

        ' A removed field takes its trailing comma with it, but the last field takes its leading
        ' comma instead, and an absent field leaves the text unchanged.
        Assert.Equal(s.Replace("_CLASS:""Pole"",", ""), pelritoUtils.RemoveJSONfield("_CLASS", s))
        Assert.Equal(s.Replace(",""q"":""v""", ""), pelritoUtils.RemoveJSONfield("q", s))
        Assert.Equal(s.Replace("Note:""12"" pipe, old"",", ""), pelritoUtils.RemoveJSONfield("Note", s))
        Assert.Equal(s, pelritoUtils.RemoveJSONfield("Missing", s))

        Assert.Equal("Name:""A b""", pelritoUtils.mkJSONpair("Name", "A b"))
    End Sub

    <Fact>
    Public Sub CsvFields()
        ' Indexes start at zero, and an index past the end, a negative index or empty text all
        ' give an empty string.
        Assert.Equal("b", pelritoUtils.getCSVField(1, "a,b,c", ","))
        Assert.Equal("", pelritoUtils.getCSVField(3, "a,b,c", ","))
        Assert.Equal("", pelritoUtils.getCSVField(-1, "a,b,c", ","))
        Assert.Equal("", pelritoUtils.getCSVField(1, "", ","))
        Assert.Equal("3", pelritoUtils.getCSVField(1, "FW|3", "|"))
        ' The numeric form parses the field as a Double, and a missing field gives 0.
        Assert.Equal(343000.5, pelritoUtils.getCSVFieldN(1, "366000,343000.5,4", ","))
        Assert.Equal(0.0, pelritoUtils.getCSVFieldN(5, "366000,343000.5,4", ","))
        Assert.Equal(480, pelritoUtils.getCSVFieldI(0, "480,800", ","))
        ' The count is of separators, so "a,b,c" gives 2.
        Assert.Equal(2, pelritoUtils.getCharCount("a,b,c", ","))
        Assert.Equal(0, pelritoUtils.getCharCount("", ","))
    End Sub

    <Fact>
    Public Sub MkUniqueNamesAFreeFile()
        Dim sDir As String = NewFolder()
        Try
            Dim sFile As String = sDir & "\Job.undo"
            ' With no file present, GetLastUnique gives "" and MkUnique returns the path
            ' unchanged.
            Assert.Equal("", pelritoUtils.GetLastUnique(sFile))
            Assert.Equal(sFile, pelritoUtils.MkUnique(sFile))
            For i As Integer = 1 To 3
                ' The three passes write Job.undo, Job1.undo and Job2.undo, because the number
                ' goes before the extension.
                pelritoUtils.WriteCompleteFile(pelritoUtils.MkUnique(sFile), i.ToString)
            Next
            Assert.Equal(sDir & "\Job3.undo", pelritoUtils.MkUnique(sFile))
            ' The newest existing name is Job2.undo, which holds the text "3" from the third pass.
            Assert.Equal(sDir & "\Job2.undo", pelritoUtils.GetLastUnique(sFile))
            Assert.Equal("3", pelritoUtils.ReadCompleteFile(pelritoUtils.GetLastUnique(sFile)))
            pelritoUtils.WriteCompleteFile(sDir & "\notes", "")
            ' With no extension, the number goes at the end of the name.
            Assert.Equal(sDir & "\notes1", pelritoUtils.MkUnique(sDir & "\notes"))
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub GeneratePINPerCompanyAndUser()
        ' Company and user together decide the four-digit PIN: the same pair repeats it, and
        ' changing either one gives a different PIN for these inputs.
        Dim s As String = pelritoUtils.GeneratePIN("Acme Survey", "jsmith")
        Assert.Matches("^[0-9]{4}$", s)
        Assert.Equal(s, pelritoUtils.GeneratePIN("Acme Survey", "jsmith"))
        Assert.NotEqual(s, pelritoUtils.GeneratePIN("Acme Survey", "jbrown"))
        Assert.NotEqual(s, pelritoUtils.GeneratePIN("Other Co", "jsmith"))
    End Sub

    <Fact>
    Public Sub DateFormats()
        Dim d As New Date(2024, 3, 5, 14, 7, 9)
        ' Dates come out day first, with a 24-hour time added when asked, and ToDate reads either
        ' form back.
        Assert.Equal("05/03/2024", pelritoUtils.StandardDate(d, False))
        Assert.Equal("05/03/2024 14:07:09", pelritoUtils.StandardDate(d, True))
        Assert.Equal(d, pelritoUtils.ToDate(pelritoUtils.StandardDate(d, True)))
        Assert.Equal(d.Date, pelritoUtils.ToDate("05/03/2024"))
        ' Text that cannot be parsed gives Date.MinValue.
        Assert.Equal(Date.MinValue, pelritoUtils.ToDate("not a date"))
        ' The URL form puts the year first with a "T" before the time, and the readable forms use
        ' the short English month name.
        Assert.Equal("2024-03-05T14:07:09", pelritoUtils.StandardURLDate(d))
        Assert.Equal("2024-Mar-05", pelritoUtils.ShortReadableDate(d))
        Assert.Equal("2024-Mar-05 14:07:09", pelritoUtils.LongReadableDateAndTime(d))
    End Sub

End Class
