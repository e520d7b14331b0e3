' Runs the data-entry form of a capture control, where each field takes two grid rows: a label row
' whose second cell holds the field's JSON definition, and a value row beneath it whose first cell
' holds the spaced field name and the entered value. The Default entry of that JSON drives most
' behaviour here: names ending ".TXT" tie a field to a text file in the Cache folder, "-AUTOINC"
' makes that file a counter, and "!LASER" or "!NMEA" fill the field from incoming device
' sentences. Sentences arrive through SetNewNMEA and RefillLaserAttributes. A filled list field or
' a complete caliper form starts timerAutoAcceptNMEAList or TimerAutoAccept, which ends by raising
' eImmedieteSave so the host stores the feature. GetUnfilledMandatoryFields also writes the cache
' files and, once nothing mandatory is missing, advances the counters, so calling it has side
' effects.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices

Imports Resco.Controls.SmartGrid
Partial Public Class mDataEntry
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents timerAutoAcceptNMEAList As System.Windows.Forms.Timer 'Used to defer the auto accept by 1 cycle when laser values are re-applied into the datagrid.......

    Public Delegate Sub eAddAddtionalDataEntryButtonEventHandler(ByVal bVis As Boolean, ByVal iBtn As Integer, ByVal sText As String, ByVal sCmd As String)
    Public Delegate Sub eDigitizeNowEventHandler(ByVal sGeomtype As String, ByVal sClass As String, ByVal sFOID As String)
    Public Delegate Sub eDoMenuMenuCommandEventHandler(ByVal sCmd As String)
    Public Delegate Sub eImmedieteSaveEventHandler()
    Public Delegate Sub eSnapToNetworkEventHandler(ByVal dPT As pelritoMaths.dPT3d, ByRef sID As String)
    Public Delegate Sub eStoreConstructionPointEventHandler(ByVal sGEOM As String, ByVal sFOID As String, ByVal sJSOn As String, ByVal sFeature As String)

    ''' <summary>
    ''' eDigitizeNow is raised by RecordGeometryNow with the feature type, class and FOID.
    ''' eImmedieteSave is raised when the auto-accept countdown ends, so the host saves without user
    ''' action.
    ''' </summary>
    Public Event eDigitizeNow As eDigitizeNowEventHandler
    Public Event eImmedieteSave As eImmedieteSaveEventHandler

    ''' <summary>
    ''' Full open a Quick SIP to capture a single response
    ''' </summary>
    ''' <param name="sPrompt">Caption to appear in the SIP</param>
    ''' <param name="sDefault">Default value to show when SIP opens for edit</param>
    ''' <param name="sMethod">Input type: List or Text</param>
    ''' <returns>String respones</returns>
    Public Function QuickSIP(ByVal sPrompt As String, ByVal sDefault As String, ByVal sMethod As String) As String
        ' "PAUSE" is a sentinel: the loop below keeps waiting until another handler stores the
        ' response in _sQuickSIPreturn.
        _sQuickSIPreturn = "PAUSE"
        _bShowNextOnSIP = False
        ShowAppropiateSIP("###SIPEntry###", sPrompt, sDefault, sMethod)
        ' Polls every 0.1 seconds instead of returning, so the function blocks and hands the
        ' answer straight back to its caller.
        Do While _sQuickSIPreturn = "PAUSE"
            pelritoUtils.pauseForSecs(0.1)
        Loop
        Return _sQuickSIPreturn
    End Function

    ''' <summary>
    ''' When the first entry of the possible-child list names a text file, the current FOID is
    ''' written there. For example, "ROUTE.TXT,VALVE" writes _sFOID to Cache\ROUTE.TXT. Here it is
    ''' called only once no mandatory field is missing.
    ''' </summary>
    Private Sub WriteRedirectedFoidField()
        If _sPossibleChildFeatures = "" Then Exit Sub
        Dim sFirstChildFeature As String = pelritoUtils.getCSVField(0, _sPossibleChildFeatures, ",")
        If sFirstChildFeature.EndsWith(".TXT") Then
            pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder & "\Cache\" & sFirstChildFeature, _sFOID)
        End If
    End Sub

    ''' <summary>
    ''' Holds the "PAUSE" sentinel while QuickSIP waits, then the response.
    ''' </summary>
    Dim _sQuickSIPreturn As String = ""
    Dim _OriginalControlHeight As Integer = -1
    ''' <summary>
    ''' Splits at the first digit: r receives the text before it and n everything from it, so "P10"
    ''' gives r "P" and n "10". With no digit, both ByRef arguments keep what the caller put in
    ''' them, which is why callers preset the number to "0".
    ''' </summary>
    Private Sub SplitNumericalParts(ByVal sVal As String, ByRef n As String, ByRef r As String)
        Dim ichar As Integer
        For ichar = 0 To sVal.Length - 1
            If Char.IsDigit(sVal.Substring(ichar, 1)) Then
                r = sVal.Substring(0, ichar)
                n = sVal.Substring(ichar)
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the field's prefix followed by one more than the larger of the two numbers. The
    ''' existing number is lowered by one first, so that adding one reproduces it. For example,
    ''' field "P10" with existing "P15" gives "P15", and with existing "P7" gives "P11". The prefix
    ''' always comes from sFieldValue, and an empty existing value simply adds one.
    ''' </summary>
    Private Function IncrementValue(ByVal sFieldValue As String, ByVal sExistingVal As String, ByVal bReset As Boolean) As String
        Dim sRoot As String = ""
        Dim sNumber As String = "0"
        SplitNumericalParts(sFieldValue, sNumber, sRoot)
        Dim iNum As Integer = pelritoUtils.ToInt(sNumber)

        If sExistingVal <> "" Then
            Dim sExistRoot As String = ""
            Dim sExistNumber As String = "0"
            Dim iExistNum As Integer = 0
            SplitNumericalParts(sExistingVal, sExistNumber, sExistRoot)
            iExistNum = pelritoUtils.ToInt(sExistNumber)
            If iExistNum > iNum Then iNum = iExistNum - 1
        End If

        If bReset Then
            sNumber = "0"
        End If
        Return sRoot & (iNum + 1).ToString
    End Function
    ''' <summary>
    ''' Called by GetUnfilledMandatoryFields for a new record once nothing mandatory is missing. It
    ''' first advances each counter file used by a field of this form, then each other counter file
    ''' of the class.
    ''' </summary>
    Private Sub IncrementAutoIncFields()
        Dim sField As String = ""
        Dim iRow As Integer = 0
        Dim sParentJSON As String = ""
        Dim sFieldValue As String = ""
        Dim lsAdvanced As New List(Of String)
        If Not lstDataEntry.Rows Is Nothing Then
            For Each oRow As Row In lstDataEntry.Rows
                ' Label rows come before their value rows, so sParentJSON already holds the
                ' definition of the field whose value this row carries.
                If isFieldValueRow(iRow) Then
                    Dim sData As String = pelritoUtils.ExtractJSONfield("Default", sParentJSON)
                    If sData.Contains("-AUTOINC") AndAlso sData.EndsWith(".TXT") Then
                        ' Dropping "ALWAYSREAD-" gives the bare cache file name, so
                        ' "ALWAYSREAD-TREE-AUTOINC.TXT" and "TREE-AUTOINC.TXT" share one counter.
                        sData = sData.Replace("ALWAYSREAD-", "")
                        Dim sPrev As String = pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder & "\Cache\" & sData)
                        sFieldValue = oRow(0).ToString.Trim
                        ' The stored counter wins when it is ahead of the field, so a value lower
                        ' than an earlier one cannot move the counter back.
                        sFieldValue = IncrementValue(sFieldValue, sPrev, False)
                        pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder & "\Cache\" & sData, sFieldValue)
                        ' Stored upper-cased because the loop below compares upper-cased file
                        ' names, and these counters must not advance a second time there.
                        lsAdvanced.Add(sData.ToUpper)
                    End If
                Else
                    sParentJSON = oRow(1).ToString.Trim
                End If
                iRow += 1
            Next
        End If

        ' Each other cache file named <class>-AUTOINC*.txt is passed as both arguments, so its
        ' number simply advances by one, e.g. "P10" becomes "P11". A file a field of the form has
        ' just advanced is left alone.
        Dim aoOtherAutoInc As String() = System.IO.Directory.GetFiles(pelritoUtils.GetMyDaldarixFolder & "\Cache", _sClass & "-AUTOINC*.txt")
        For Each sFileinCache As String In aoOtherAutoInc
            If lsAdvanced.Contains(Path.GetFileName(sFileinCache).ToUpper) Then Continue For
            sFieldValue = pelritoUtils.ReadCompleteFile(sFileinCache)
            Dim sExistingVal As String = pelritoUtils.ReadCompleteFile(sFileinCache)
            sFieldValue = IncrementValue(sFieldValue, sExistingVal, True)
            pelritoUtils.WriteCompleteFile(sFileinCache, sFieldValue)
        Next
    End Sub

    ''' <summary>
    ''' Lets callers skip rewriting a cache file whose contents already match. A missing file counts
    ''' as different, so it gets created.
    ''' </summary>
    Private Function FileContentsDifferent(ByVal sTXTfile As String, ByVal sNewContents As String) As Boolean
        If Not File.Exists(sTXTfile) Then Return True
        Dim sExisting As String = pelritoUtils.ReadCompleteFile(sTXTfile)
        If sExisting = sNewContents Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns the names of empty mandatory fields, one per line with the "*" marker removed, or an
    ''' empty string when all are filled. The same pass writes cache files for file-backed fields
    ''' whether or not anything is missing.
    ''' </summary>
    Public Function GetUnfilledMandatoryFields() As String
        Dim sGetUnfilledMandatoryFields As String = ""
        Dim sField As String = ""
        Dim iRow As Integer = 0
        Dim sParentJSON As String = ""
        Dim sFieldValue As String = ""

        If Not lstDataEntry.Rows Is Nothing Then
            For Each oRow As Row In lstDataEntry.Rows
                ' sField and sParentJSON here still come from the label row just above this value
                ' row.
                If isFieldValueRow(iRow) Then
                    sFieldValue = oRow(0).ToString.Trim
                    If sFieldValue = "" AndAlso sField.EndsWith("*") Then
                        sGetUnfilledMandatoryFields &= sField.Trim("*") & Environment.NewLine
                    End If
                    Dim sData As String = pelritoUtils.ExtractJSONfield("Default", sParentJSON)
                    ' Defaults containing "READ-", including "ALWAYSREAD-", are treated as
                    ' read-only and never written here.
                    If sData.EndsWith(".TXT") AndAlso Not sData.Contains("READ-") Then       'Internal or external file field
                        ' For a "|" separated default, only the second part names the file; for
                        ' example, "A|WRITE-B.TXT" writes to B.TXT.
                        If sData.Contains("|") Then sData = pelritoUtils.getCSVField(1, sData, "|")
                        sData = sData.Replace("WRITE-", "")
                        Dim sCacheFileName As String = pelritoUtils.GetMyDaldarixFolder & "\Cache\" & sData
                        ' A counter file is never overwritten with the field value. The value goes
                        ' to the same name without "-AUTOINC" instead, e.g. TREE-AUTOINC.TXT
                        ' writes TREE.TXT. Counters only move in IncrementAutoIncFields.
                        If FileContentsDifferent(sCacheFileName, sFieldValue) AndAlso Not sData.Contains("-AUTOINC") Then pelritoUtils.WriteCompleteFile(sCacheFileName, sFieldValue)
                        If sData.Contains("-AUTOINC") Then pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder & "\Cache\" & sData.Replace("-AUTOINC", ""), sFieldValue)
                    End If
                    If sData = "!JBC" Then       'Just before capture meta data
                        Dim sSourceFile As String = pelritoUtils.GetMyDaldarixFolder & "\Cache\" & _sClass & "MissingFeatCount.TXT"
                        ' Only values beginning with "X" are stored in the class's
                        ' MissingFeatCount file.
                        If sFieldValue.StartsWith("X") Then pelritoUtils.WriteCompleteFile(sSourceFile, sFieldValue)
                    End If
                    If sData = "!JFC" Then       'Just feature captured meta data
                        ' The target cache file is named after the field itself; for example,
                        ' FieldName "LastPole" writes Cache\LastPole.TXT.
                        Dim sTargetFile As String = pelritoUtils.ExtractJSONfield("FieldName", sParentJSON)
                        Dim sSourceFile As String = pelritoUtils.GetMyDaldarixFolder & "\Cache\" & sTargetFile & ".TXT"
                        pelritoUtils.WriteCompleteFile(sSourceFile, sFieldValue)
                    End If

                Else
                    sField = oRow(0).ToString.Trim
                    sParentJSON = oRow(1).ToString.Trim
                End If

                iRow += 1
            Next
        End If
        If sGetUnfilledMandatoryFields = "" Then       'Just before the form is about to close
            WriteRedirectedFoidField()
            ' Each complete call on a new record advances the counters again, so every caller that
            ' checks completeness moves them.
            If _bNew Then IncrementAutoIncFields()
        End If
        ' Trimming removes the newline left after the last name.
        Return sGetUnfilledMandatoryFields.Trim(Environment.NewLine.ToCharArray)

    End Function
    ''' <summary>
    ''' Returns the child feature list without a leading ".TXT" entry, which
    ''' WriteRedirectedFoidField uses instead. The cut keeps the comma, so "ROUTE.TXT,VALVE,PIPE"
    ''' gives ",VALVE,PIPE". A list holding only the file gives "".
    ''' </summary>
    Public Function GetChildList()
        If _sPossibleChildFeatures = "" Then Return ""
        Dim sFirstChild As String = pelritoUtils.getCSVField(0, _sPossibleChildFeatures, ",")
        If sFirstChild.EndsWith(".TXT") Then
            If sFirstChild = _sPossibleChildFeatures Then Return ""
            Return _sPossibleChildFeatures.Substring(sFirstChild.Length)
        End If
        Return _sPossibleChildFeatures
    End Function
    Public Sub SetSIPHeight(ByVal iHeight As Integer)
        _iSIPHeight = iHeight
    End Sub
    ''' <summary>
    ''' Cleared by QuickSIP before it opens the SIP.
    ''' </summary>
    Dim _bShowNextOnSIP As Boolean = True

    Dim _bmpSeparator As Bitmap

    ''' <summary>
    ''' Cleared by TimerAutoAccept_Tick when the auto-accept fires.
    ''' </summary>
    Dim _bImmedieteSave As Boolean = False

#Region "Constructor"
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The separator image is optional; without the file, _bmpSeparator stays Nothing.
        ' Backslashes become forward slashes before loading.
        Dim sSeperatorfilename As String = pelritoUtils.GetMyMobileResourcesFile("Separator.PNG")
        If File.Exists(sSeperatorfilename) Then
            _bmpSeparator = New Bitmap(sSeperatorfilename.Replace("\", "/"))
        End If
        ' The checks are exclusive: the company setting is consulted only when neither workflow
        ' matches, and only the first workflow value is compared case-insensitively.
        If pelritoUtils.GetConfigSetting("WORKFLOW").ToUpper = "PLOTBOX" Then
            _bIsPlotBox = True
        ElseIf pelritoUtils.GetConfigSetting("WORKFLOW") = "Relocation" Then
            _bRelocateMode = True
        ElseIf pelritoUtils.GetConfigSetting("COMPANY") = "MELNEDOR" Then
            _bIsMELNEDOR = True
        End If
        ' These flags stay False unless their settings are exactly "True".
        If pelritoUtils.GetConfigSetting("ABORTONDEFAULT") = "True" Then _bAbortAdvanceOnDefaultFilledField = True
        If pelritoUtils.GetConfigSetting("MULTIPHOTO") = "True" Then _bAllowWidePhotoFields = True
    End Sub
#End Region


    ''' <summary>
    ''' Last sentence passed to SetNewNMEA; !NMEA fields take their values from it.
    ''' </summary>
    Dim _sNMEA As String = ""
    ''' <summary>
    ''' An empty sentence also clears the flag reported by AnyLaserHeights. bPushNow applies the
    ''' sentence to the grid at once; otherwise it is only kept for the next RefillLaserAttributes.
    ''' </summary>
    Public Sub SetNewNMEA(ByVal sNMEA As String, ByVal bPushNow As Boolean)
        _sNMEA = sNMEA
        If sNMEA = "" Then _bContainsLaserAttributes = False
        If bPushNow Then RefillLaserAttributes(sNMEA)
    End Sub
    ''' <summary>
    ''' One-shot: the timer disables itself on its first tick, so enabling TimerAutoAccept gives the
    ''' user one interval to press cancel before eImmedieteSave is raised.
    ''' </summary>
    Private Sub TimerAutoAccept_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerAutoAccept.Tick
        panelAutoAccepting.Visible = False
        TimerAutoAccept.Enabled = False
        _bImmedieteSave = False

        RaiseEvent eImmedieteSave()
    End Sub

    ''' <summary>
    ''' Set through SetSIPHeight; it stays 0 until the host sets it.
    ''' </summary>
    Dim _iSIPHeight As Integer = 0


    ''' <summary>
    ''' GPS quality state written by SetGPSAcc. The starting values match its no-fix values, except
    ''' the coordinates, which start at 0 rather than -1.
    ''' </summary>
    Dim _sQA As String = "" ' or NoGPS
    Dim _dAcc As Double = 999.9
    Dim _iSats As Integer = 0
    Dim _dhDop As Double = 99.9
    Dim _dptLatLng As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(0.0, 0.0, 0.0)
    Dim _dptENZLive As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(0.0, 0.0, 0.0)
    Public Sub SetGPSAcc(ByVal dAcc As Double, ByVal iFixType As Integer, _
                            ByVal iSats As Double, ByVal dHDop As Double, _
                            ByVal dLat As Double, ByVal dLng As Double, ByVal dAlt As Double, _
                            ByVal E As Double, ByVal N As Double, ByVal Z As Double)
        ' Accuracies of 99 m or more count as no fix, and every value is reset to the fixed no-fix
        ' values below instead of keeping the last fix. For example, dAcc 1.5 shows as "1.500m "
        ' followed by the fix-type description.
        If dAcc < 99.0 Then
            _sQA = dAcc.ToString("0.000") & "m " & pelritoUtils.FixTypeDesc(iFixType)
            _dAcc = dAcc
            _iSats = iSats
            _dhDop = dHDop
            ' X holds longitude and Y latitude.
            _dptLatLng.X = dLng
            _dptLatLng.Y = dLat
            _dptLatLng.Z = dAlt
            _dptENZLive.X = E
            _dptENZLive.Y = N
            _dptENZLive.Z = Z
        Else
            _sQA = "NoGPS"
            _dAcc = 999.9
            _iSats = 0
            _dhDop = 99.9
            _dptLatLng.X = -1
            _dptLatLng.Y = -1
            _dptLatLng.Z = -1
            _dptENZLive.X = -1
            _dptENZLive.Y = -1
            _dptENZLive.Z = -1
        End If
    End Sub

    Public Sub RecordGeometryNow()

        RaiseEvent eDigitizeNow(_sFeatureType, _sClass, _sFOID)
    End Sub



    Public Function IsNew() As Boolean
        Return _bNew
    End Function
    ''' <summary>
    ''' Fixed page size of 12 visible grid rows; FindVisibleRow pulls the top row up until this many
    ''' fit below it.
    ''' </summary>
    Private Function CalcPageLength() As Integer
        Return 12
    End Function
    ''' <summary>
    ''' Converts a scroll value counted in fields into the absolute index of the first grid row to
    ''' show. The value is doubled because each field takes a label and a value row. The visible row
    ''' at that position is located, and the visible rows from there down are counted. While fewer
    ''' than 12 remain, the position moves up one and the search repeats, so the last page stays
    ''' full. For example, scroll 20 over 44 visible rows starts at position 40, finds 4 rows and
    ''' settles at position 32.
    ''' </summary>
    Private Function FindVisibleRow(ByVal iScrollPos As Integer) As Integer
        Dim iRow As Integer = 0
        Dim iOnScreen As Integer = 0
        Dim iAbsRow As Integer = 0
        Dim iToppermost As Integer = -1
        iScrollPos *= 2
        Do 'Reduce screen tops until there are 12 fields visible
            iRow = 0
            iOnScreen = 0
            iAbsRow = 0
            iToppermost = -1
            If iScrollPos = 0 Then Return 0
            For Each oRow As Row In lstDataEntry.Rows

                If iRow = iScrollPos And iToppermost = -1 Then '  Found the row I want to top on top....
                    iToppermost = iAbsRow
                End If
                If oRow.Height > 0 Then
                    If iToppermost <> -1 Then iOnScreen += 1
                    iRow += 1    'Sequential index of rows on the screen.......
                End If
                iAbsRow += 1
            Next
            iScrollPos -= 1
        Loop While iOnScreen < CalcPageLength() 'Can fit in screen more rows, so keep raising the topmost row
        If iToppermost = -1 Then Return 0
        Return iToppermost
    End Function

    ''' <summary>
    ''' HighlihgtAndEnsureVisible also lands here by setting the scroll value.
    ''' </summary>
    Private Sub myVScroll_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myVScroll.ValueChanged
        lstDataEntry.TopmostRowIndex = FindVisibleRow(myVScroll.Value)
        lstDataEntry.Refresh()
    End Sub

    ''' <summary>
    ''' Stops a pending auto-accept before the timer ticks, so no save event is raised.
    ''' </summary>
    Private Sub panelCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancel.Click
        TimerAutoAccept.Enabled = False
        panelAutoAccepting.Visible = False
    End Sub

    Private Sub panelCancel_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub lblAutoSaveMessage_ParentChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub lblCancel_ParentChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' For each label row whose Default names a ".TXT" file, a non-empty value from
    ''' ReadRememberField replaces the value row below. Fields with nothing remembered keep their
    ''' current value.
    ''' </summary>
    Public Sub RepeatRemeberedFields()
        Dim iRow As Integer = 0
        For Each oRow As Row In lstDataEntry.Rows
            If Not isFieldValueRow(iRow) Then
                Dim sJSON As String = oRow(1).ToString.Trim
                Dim sFieldname As String = pelritoUtils.ExtractJSONfield("FieldName", sJSON)
                Dim sDefault As String = pelritoUtils.ExtractJSONfield("Default", sJSON)
                If sDefault.EndsWith(".TXT") Then       'External file 
                    Dim sRemeberedValue As String = ""
                    ReadRememberField(sRemeberedValue, sDefault)
                    If sRemeberedValue <> "" Then
                        lstDataEntry.Rows(iRow + 1).Item(0) = sTabSpacer(sFieldname) & sRemeberedValue
                    End If
                End If
            End If
            iRow += 1
        Next
        lstDataEntry.Refresh()
    End Sub

    Dim _sNMEAdrivenSelectionList As String = "" 'Inx of row,selection...CSV format
    ''' <summary>
    ''' Puts entry iSelectionInx of the field's comma-separated ListEntries into the value row under
    ''' label row iRow. It wraps to the first entry when the requested one comes back empty; for
    ''' example, with "Oak,Ash,Elm", index 3 gives "Oak". Disabling and re-enabling
    ''' timerAutoAcceptNMEAList restarts its countdown. The stored row and index let
    ''' RefillLaserAttributes step to the next entry if another sentence arrives first.
    ''' </summary>
    Private Sub SelectFromList(ByVal iRow As Integer, ByVal iSelectionInx As Integer)
        timerAutoAcceptNMEAList.Enabled = False
        Dim oListRow As Row = lstDataEntry.Rows(iRow)
        Dim sJson As String = oListRow(1).ToString.Trim
        Dim sFieldName As String = pelritoUtils.ExtractJSONfield("FieldName", sJson)
        Dim sListEntries As String = pelritoUtils.ExtractJSONfield("ListEntries", sJson)
        Dim sSelection As String = pelritoUtils.getCSVField(iSelectionInx, sListEntries, ",")
        If sSelection = "" Then
            iSelectionInx = 0
            sSelection = pelritoUtils.getCSVField(iSelectionInx, sListEntries, ",")
        End If
        lstDataEntry.Rows(iRow + 1).Item(0) = sTabSpacer(sFieldName) & sSelection
        lstDataEntry.Refresh()
        _sNMEAdrivenSelectionList = iRow & "," & iSelectionInx.ToString
        timerAutoAcceptNMEAList.Enabled = True
    End Sub

    Dim _gbLoadedGeomAsAttributes As Boolean = False


    Dim _bRelocateMode As Boolean = False
    Dim _bIsPlotBox As Boolean = False
    Dim _bIsMELNEDOR As Boolean = False
    Dim _bManualRepeat As Boolean = False

    ''' <summary>
    ''' Cleared when an empty sentence arrives; AnyLaserHeights reports it.
    ''' </summary>
    Dim _bContainsLaserAttributes As Boolean = False
    ''' <summary>
    ''' When set, RefillLaserAttributes fills only the next empty !NMEA field for each sentence.
    ''' </summary>
    Dim _bFillNextBlankNMEAAttribute As Boolean = False
    ''' <summary>
    ''' Copies values from a device sentence into fields whose Default starts "!LASER" or "!NMEA".
    ''' While a list selection is still waiting to be auto-accepted, a new sentence steps that list
    ''' on by one entry instead, and nothing else is filled.
    ''' </summary>
    Public Sub RefillLaserAttributes(ByVal sNMEA As String)
        Dim iRow As Integer = 0
        Dim sField As String = ""
        If timerAutoAcceptNMEAList.Enabled = True Then  'Race condition if last triggered value was selection from NMEA driven list....watch out for this.
            SelectFromList(pelritoUtils.getCSVField(0, _sNMEAdrivenSelectionList, ","), pelritoUtils.getCSVField(1, _sNMEAdrivenSelectionList, ",") + 1)
            Exit Sub
        End If
        Dim bSkipFilledLaserFields As Boolean = False
        If pelritoUtils.GetConfigSetting("SKIPFILLEDLASERFIELDS") = "True" Then
            bSkipFilledLaserFields = True
        End If
        For Each oRow As Row In lstDataEntry.Rows
            If Not isFieldValueRow(iRow) Then       'Not interested in data values rows, just parse it beacuse it might trigger an auto-accept event
                Dim sParentJSON As String = oRow(1).ToString.Trim
                Dim sFieldname As String = pelritoUtils.ExtractJSONfield("FieldName", sParentJSON)
                Dim sLaserKey As String = pelritoUtils.ExtractJSONfield("Default", sParentJSON)

                If sLaserKey.StartsWith("!LASER") Then
                    ' Keys containing HA, VA and SD take fields 1, 2 and 3 of a $RAWLASER
                    ' sentence; other sentences leave these fields untouched.
                    If sLaserKey.Contains("HA") And sNMEA.StartsWith("$RAWLASER") Then lstDataEntry.Rows(iRow + 1).Item(0) = sTabSpacer(sFieldname) & pelritoUtils.getCSVField(1, sNMEA, ",")
                    If sLaserKey.Contains("VA") And sNMEA.StartsWith("$RAWLASER") Then lstDataEntry.Rows(iRow + 1).Item(0) = sTabSpacer(sFieldname) & pelritoUtils.getCSVField(2, sNMEA, ",")
                    If sLaserKey.Contains("SD") And sNMEA.StartsWith("$RAWLASER") Then lstDataEntry.Rows(iRow + 1).Item(0) = sTabSpacer(sFieldname) & pelritoUtils.getCSVField(3, sNMEA, ",")
                ElseIf sLaserKey.StartsWith("!NMEA") Then
                    Dim bPopulateGridField As Boolean = True
                    ' In fill-next-blank mode, only empty fields are filled, and the sentence-type
                    ' filter below is not applied.
                    If _bFillNextBlankNMEAAttribute Then
                        If lstDataEntry.Rows(iRow + 1).Item(0).ToString.Trim <> "" Then bPopulateGridField = False
                    ElseIf sLaserKey.Contains("-") Then 'If more than 1 type of NMEA can be received in this line then specified, NMEA string must be prefixed with that NMEA String
                        ' The text after the first six characters of the key's first part must
                        ' occur in the sentence; for example, key "!NMEA-GPGGA,4" requires
                        ' "GPGGA".
                        Dim sMustbePresentInNmeaString As String = pelritoUtils.getCSVField(0, sLaserKey, ",").Substring(6)
                        If Not sNMEA.Contains(sMustbePresentInNmeaString) Then bPopulateGridField = False
                    End If
                    Dim sExistingValue As String = lstDataEntry.Rows(iRow + 1).Item(0).ToString.Trim

                    ' With SKIPFILLEDLASERFIELDS set, fields that already hold a value are never
                    ' overwritten.
                    If sExistingValue <> "" And bSkipFilledLaserFields = True Then bPopulateGridField = False

                    If bPopulateGridField Then
                        ' The key's second part gives the field index to copy from the stored
                        ' _sNMEA; for example, "!NMEA-GPGGA,4" takes field 4.
                        Dim sNMEAField As String = pelritoUtils.getCSVField(1, sLaserKey, ",")
                        lstDataEntry.Rows(iRow + 1).Item(0) = sTabSpacer(sFieldname) & pelritoUtils.getCSVField(pelritoUtils.ToInt(sNMEAField), _sNMEA, ",")
                        ' Fill-next-blank mode stops after the first field it fills, so each
                        ' sentence fills one field. A list field then goes through SelectFromList
                        ' to start its deferred auto-accept.
                        If _bFillNextBlankNMEAAttribute Then
                            If pelritoUtils.ExtractJSONfield("FieldType", sParentJSON) = "List" Then
                                SelectFromList(iRow, 0)
                                Exit For
                            End If
                            ' For a caliper class, GetUnfilledMandatoryFields here also writes the
                            ' cache files it maintains.
                            If _sClass.ToUpper.StartsWith("CALIPER") AndAlso GetUnfilledMandatoryFields() = "" Then TimerAutoAccept.Enabled = True
                            Exit For
                        End If
                        If bSkipFilledLaserFields Then iRow += 1 : Continue For
                    End If
                End If
            End If
            iRow += 1
        Next
        lstDataEntry.Refresh()
    End Sub
    Public Function AnyLaserHeights() As Boolean
        Return _bContainsLaserAttributes
    End Function
    Public Sub JumpToCameraNow()
        JumpToPhotoField()
    End Sub
    ''' <summary>
    ''' Walks up from iRow, counting visible rows until 12 have been passed or row 0 is reached. It
    ''' returns the row where it stopped, so iRow appears near the bottom of that page.
    ''' </summary>
    Private Function FindBestTopRowToShow(ByVal iRow As String) As Integer
        Dim iLine As Integer
        Do While iRow > 0 And iLine < 12
            If lstDataEntry.Rows(iRow).Height > 0 Then iLine += 1
            iRow -= 1
        Loop
        Return iRow
    End Function
    Private Sub HighlihgtAndEnsureVisible(ByVal iRow As Integer)
        ' Any exception here is discarded.
        Try
            iRow = FindBestTopRowToShow(iRow)
            ' The scroll value counts fields on the screen, so the visible rows above that top
            ' row are counted and halved.
            Dim iVisibleRows As Integer = 0
            For i As Integer = 0 To iRow - 1
                If lstDataEntry.Rows(i).Height > 0 Then iVisibleRows += 1
            Next
            iRow = iVisibleRows \ 2
            If iRow > myVScroll.Maximum Then iRow = myVScroll.Maximum
            ' Clamped to the scroll bar's maximum first. Setting the value fires
            ' myVScroll_ValueChanged, which re-tops the grid.
            myVScroll.Value = iRow

        Catch
        End Try
    End Sub
    Public Sub ReturnToMainView()
        ToggleExpansion(_iCurrentSubSection)
    End Sub

    ''' <summary>
    ''' After a Yes, each visible empty value row gets "-", so hidden rows of collapsed sections
    ''' stay empty. Section counts are then refreshed and the subsection is closed through
    ''' ReturnToMainView.
    ''' </summary>
    Public Sub CompleteSubSection()
        Dim dRes As DialogResult = MessageBox.Show("Mark all subsection as complete", pelritoUtils.GetAppName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If dRes <> DialogResult.Yes Then Exit Sub
        Dim iRow As Integer = 0
        Dim bInSection As Boolean = False
        Do
            Dim oRow As Row = lstDataEntry.Rows(iRow)
            If isFieldValueRow(iRow) And oRow.Height > 0 Then
                If oRow(0).ToString.Trim = "" Then
                    oRow(0) = sTabSpacer("") & "-"
                End If
            End If
            iRow += 1
        Loop Until iRow >= lstDataEntry.Rows.Count

        UpdateSectionCounts()
        ReturnToMainView()
    End Sub

    ''' <summary>
    ''' One-shot: on its first tick it disables itself, then starts the main auto-accept countdown
    ''' if nothing mandatory is missing, and otherwise only plays Save.WAV. Because
    ''' GetUnfilledMandatoryFields writes cache files, this check also stores them.
    ''' </summary>
    Private Sub timerAutoAcceptNMEAList_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerAutoAcceptNMEAList.Tick
        timerAutoAcceptNMEAList.Enabled = False
        If GetUnfilledMandatoryFields() = "" Then
            TimerAutoAccept.Enabled = True
        Else
            pelritoUtils.PlaySoundFile("Save.WAV")
        End If
    End Sub

#Region "Scripting stuff"

#Region "Inserting fields"
    ''' <summary>
    ''' Joins entries with a "&lt;cr&gt;" marker, so "A" then "B" gives "A&lt;cr&gt;B". An empty
    ''' field gets no marker.
    ''' </summary>
    Public Sub AppendFieldContents(ByVal sField As String, ByVal sNewEntry As String)
        Dim sOriginalVal As String = GetGridField(sField)
        If sOriginalVal <> "" Then sOriginalVal &= "<cr>"
        sOriginalVal &= sNewEntry
        SetGridField(sField, sOriginalVal)
    End Sub
#End Region

#Region "Child and Inline data entry "
    Public Sub SetIsChildFlag(ByVal bIsChild As Boolean, ByVal sParentFOID As String)
        _bIsChild = bIsChild
        _sParentFOID = sParentFOID
    End Sub
    ''' <summary>
    ''' The parent FOID is handed back only when RETURNTOPARENT is "True". Otherwise the ByRef
    ''' argument is cleared, while the child flag is still returned.
    ''' </summary>
    Public Function GetIsChildFlag(ByRef sParentFOID As String) As Boolean
        sParentFOID = ""
        If pelritoUtils.GetConfigSetting("RETURNTOPARENT") = "True" Then sParentFOID = _sParentFOID
        Return _bIsChild
    End Function
    Public Function getCurrentFoid() As String
        Return _sFOID
    End Function
#End Region

#End Region

    Private Sub Label1_ParentChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' Shows the trimmed data of the cell under the pointer; nothing happens when the pointer is
    ''' not over a cell.
    ''' </summary>
    Private Sub ContextMenu1_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs)
        With lstDataEntry
            Dim oCellContext As Cell = lstDataEntry.GetCellAtPoint(.PointToClient(MousePosition))
            If oCellContext Is Nothing Then Exit Sub
            Dim sData As String = oCellContext.Data.ToString.Trim
            MessageBox.Show(sData)
        End With
    End Sub

    Dim _bAbortAdvanceOnDefaultFilledField As Boolean = False
    Dim _sDelayedCaptureField As String = ""

    Dim _bPhotoThenSave As Boolean = False

    Dim _bIsChild As Boolean = False
    Dim _bAllowWidePhotoFields As Boolean = False

End Class
