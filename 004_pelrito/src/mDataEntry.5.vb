Imports System.IO
Imports System.Text.RegularExpressions
Imports Resco.Controls.SmartGrid

Partial Public Class mDataEntry
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Runs at the start of every load, since one control is reused for every form: timers and the
    ''' open subsection from the last form are cleared and the value column takes the grid's width.
    ''' </summary>
    Private Sub InitialSetup()
        TimerAutoAccept.Enabled = False
        TimerAutoAccept.Interval = 500
        timerAutoAcceptNMEAList.Enabled = False
        _iCurrentSubSection = -1
        lstDataEntry.Columns(0).Width = lstDataEntry.Width
        lstDataEntry.Columns(1).Width = 0
        lstDataEntry.SelectionBackColor = pelritoUtils.GetHeroColor
    End Sub

    ''' <summary>
    ''' Each field takes two rows: the label row holds the description and the field's JSON, the
    ''' value row below it holds the spaced value and the field name. bHide gives both height 0.
    ''' </summary>
    Private Sub AddDataEntryRow(ByVal sFieldName As String, ByVal sDesc As String, ByVal sDefault As String, ByVal sJSN As String, ByVal bHide As Boolean)
        Dim rLabel As New Row(2)
        rLabel(0) = sDesc
        rLabel(1) = sJSN
        rLabel.Height = If(bHide, 0, pelritoUtils.pixels(26))
        Dim rValue As New Row(2)
        rValue(0) = sTabSpacer(sFieldName) & sDefault
        rValue(1) = sFieldName
        rValue.Height = If(bHide, 0, pelritoUtils.pixels(44))
        lstDataEntry.Rows.Add(rLabel)
        lstDataEntry.Rows.Add(rValue)
    End Sub

    ''' <summary>
    ''' "!CALC,expression" works out the expression with each [FieldName] replaced by that field's
    ''' value, e.g. "!CALC,[UpInv]-[DnInv]". With "!CALCFUNC" every entry of sList is such an
    ''' expression and the results make the list. An empty field or a bad expression gives "".
    ''' </summary>
    Private Function CalcEntry(ByVal sDefault As String, ByVal sList As String) As String
        If Not sDefault.StartsWith("!CALCFUNC") Then
            If Not sDefault.Contains(",") Then Return ""
            Return CalcExpression(sDefault.Substring(sDefault.IndexOf(",") + 1))
        End If
        Dim sResult As String = ""
        For Each sExpr As String In sList.Split(","c)
            sResult &= CalcExpression(sExpr) & ","
        Next
        Return sResult.TrimEnd(","c)
    End Function

    Private Function CalcExpression(ByVal sExpr As String) As String
        If sExpr.Trim = "" Then Return ""
        Dim bMissing As Boolean = False
        sExpr = Regex.Replace(sExpr, "\[([^\]]+)\]", Function(m As Match)
                                                         Dim sValue As String = GetGridField(m.Groups(1).Value)
                                                         If sValue = "" Then bMissing = True
                                                         Return pelritoUtils.ToDouble(sValue).ToString(Globalization.CultureInfo.InvariantCulture)
                                                     End Function)
        If bMissing Then Return ""
        Try
            Dim dResult As Double = Convert.ToDouble(New DataTable().Compute(sExpr, ""))
            If Double.IsNaN(dResult) Or Double.IsInfinity(dResult) Then Return ""
            Return dResult.ToString("0.###")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' "!SUM,Field", "!AVE,Field" and "!SDV,Field" give the total, mean and standard deviation of
    ''' the field's numeric values over the records of the current job. No values gives "".
    ''' </summary>
    Private Function CalcSummaryEntry(ByVal sDefault As String) As String
        Dim sField As String = pelritoUtils.getCSVField(1, sDefault, ",")
        If sField = "" Then Return ""
        Dim lValues As New List(Of Double)
        For Each sLine As String In pelritoUtils.ReadAllLines(pelritoUtils.GetConfigSetting("CURRENTJOB"))
            Dim sValue As String = pelritoUtils.ExtractJSONfield(sField, sLine)
            If IsNumeric(sValue) Then lValues.Add(pelritoUtils.ToDouble(sValue))
        Next
        If lValues.Count = 0 Then Return ""
        Dim dSum As Double = 0
        For Each d As Double In lValues
            dSum += d
        Next
        Dim dMean As Double = dSum / lValues.Count
        If sDefault.StartsWith("!SUM") Then Return dSum.ToString("0.000")
        If sDefault.StartsWith("!AVE") Then Return dMean.ToString("0.000")
        Dim dSquares As Double = 0
        For Each d As Double In lValues
            dSquares += (d - dMean) ^ 2
        Next
        Return Math.Sqrt(dSquares / lValues.Count).ToString("0.000")
    End Function

    ''' <summary>
    ''' "!JOIN,Field1,Field2" gives the non-empty values of those fields joined by spaces.
    ''' </summary>
    Private Function JoinFields(ByVal sDefault As String) As String
        Dim lParts As New List(Of String)
        For Each sField As String In sDefault.Split(","c).Skip(1)
            Dim sValue As String = GetGridField(sField)
            If sValue <> "" Then lParts.Add(sValue)
        Next
        Return String.Join(" ", lParts.ToArray)
    End Function

    ''' <summary>
    ''' Photos in the EXTERNALPHOTOFOLDER, newest first, as "name(time taken)"; the SIP copies the
    ''' chosen one into the job. No folder gives "".
    ''' </summary>
    Private Function CompileAvailableRecentPhotos() As String
        Dim sFolder As String = pelritoUtils.GetConfigSetting("EXTERNALPHOTOFOLDER")
        If sFolder = "" OrElse Not Directory.Exists(sFolder) Then Return ""
        Dim lPhotos As New List(Of FileInfo)
        For Each f As FileInfo In New DirectoryInfo(sFolder).GetFiles()
            If f.Extension.ToUpper = ".JPG" Then lPhotos.Add(f)
        Next
        lPhotos.Sort(Function(a, b) b.LastWriteTime.CompareTo(a.LastWriteTime))
        Dim sList As String = ""
        For Each f As FileInfo In lPhotos
            sList &= f.Name & "(" & f.LastWriteTime.ToString("HH:mm dd/MM") & "),"
        Next
        Return sList.TrimEnd(","c)
    End Function

    ''' <summary>
    ''' The feature forms in the forms folder, by name, for building a "+" SCHEMA or FeatureList.
    ''' The group file and the Settings and job card forms are not features.
    ''' </summary>
    Private Function CompileAvailablefeatureList(ByVal sMultiSelect As String, ByVal sFieldName As String) As String
        Dim sFormFile As String = pelritoUtils.GetFormFilePath("ManagedGroup")
        Dim sFolder As String = Path.GetDirectoryName(sFormFile)
        If Not Directory.Exists(sFolder) Then Return ""
        Dim lForms As New List(Of String)
        For Each sFile As String In Directory.GetFiles(sFolder)
            If Path.GetExtension(sFile).ToUpper <> Path.GetExtension(sFormFile).ToUpper Then Continue For
            Dim sForm As String = Path.GetFileNameWithoutExtension(sFile)
            If sForm = "ManagedGroup" Or sForm = "Settings" Or sForm.EndsWith("JobCard") Then Continue For
            lForms.Add(sForm)
        Next
        lForms.Sort()
        Return String.Join(",", lForms.ToArray)
    End Function

    ''' <summary>
    ''' Forms\Stations.ILU holds one station a line followed by its platforms: "Station,P1,P2".
    ''' </summary>
    Private Function CompileAvailableStationList() As String
        Dim sList As String = ""
        For Each sLine As String In pelritoUtils.ReadAllLines(pelritoUtils.GetMyDaldarixFormsFolder() & "\Stations.ILU")
            If sLine <> "" Then sList &= pelritoUtils.getCSVField(0, sLine, ",") & ","
        Next
        Return sList.TrimEnd(","c)
    End Function

    ''' <summary>
    ''' "!PLATFORMS,StationField" lists the platforms of the station chosen in that field.
    ''' </summary>
    Private Function CompileAvailablePlatformList(ByVal sToken As String) As String
        Dim sStation As String = GetGridField(pelritoUtils.getCSVField(1, sToken, ","))
        If sStation = "" Then Return ""
        For Each sLine As String In pelritoUtils.ReadAllLines(pelritoUtils.GetMyDaldarixFormsFolder() & "\Stations.ILU")
            If pelritoUtils.getCSVField(0, sLine, ",") = sStation Then Return sLine.Substring(sStation.Length).TrimStart(","c)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A "!PIXEL" field starts from the default picture; a photo already there is kept.
    ''' </summary>
    Private Sub CopyDeafultPicture(ByVal sPhotoPath As String)
        If File.Exists(sPhotoPath) Then Exit Sub
        Dim sDefaultPicture As String = pelritoUtils.GetMyMobileResourcesFile("DefaultPicture.JPG")
        If File.Exists(sDefaultPicture) Then pelritoUtils.CopyFile(sDefaultPicture, sPhotoPath)
    End Sub

    ''' <summary>
    ''' A stored value (one photo or a ";" list) is reused so a retake replaces it; otherwise the
    ''' name is "class-FOID-field.JPG", the form that sketches and markups also use.
    ''' </summary>
    Private Function GenerateNicePhotoName(ByVal sFieldName As String, ByVal sFieldValue As String) As String
        If sFieldValue <> "" Then Return sFieldValue
        Return _sClass & "-" & _sFOID & "-" & sFieldName & ".JPG"
    End Function

End Class
