' Routes position, bearing, logging and start-up requests on the main form to the NMEA receiver or
' the GPStsip receiver, depending on _bUseNMEAgps, and strips antenna height from heights. It also
' averages several fixes into one point behind a progress panel, and drives post-processing point
' recording on the GPStsip path. It relays events between the data entry form, map view, data view
' and drive-line controls. Timer1 runs deferred work chosen by _iTimerFunction, and timerPDFopened
' polls for a temporary file. State is shared through form fields such as _bUseNMEAgps, _dAH,
' _dTargetAccuracy, _iAveragingCnt and _bAvCaptureCancel.
Option Explicit On
Imports System
Imports System.IO
Imports System.Diagnostics
Imports Microsoft.VisualBasic
Imports pelritoCPLib
Imports renderVector

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Global Variables"

    'PP capture process

    'Connectivity

    'Point averaging

#End Region


#Region "NMEA Form function wrappers"
    ''' <summary>
    ''' Handles a laser range measurement. During recording, a form that takes laser heights gets it
    ''' as a "$RAWLASER,ha,va,sd" text line; otherwise the map view gets it flagged as recording.
    ''' Outside recording, the map view gets it unflagged and the MapRecord menu function starts a
    ''' recording.
    ''' </summary>
    Private Sub NMEA_eNewLaser(ByVal dHa As Double, ByVal dVA As Double, ByVal dSD As Double) Handles NMEA.eNewLaser
        'New Laser MEASUREMENT coming in
        If _bInRecordingProcess Then
            If myDataEntry.AnyLaserHeights = True Then
                myDataEntry.SetNewNMEA("$RAWLASER," & dHa.ToString & "," & dVA.ToString & "," & dSD.ToString, True)
            Else
                PlaySoundFile("Laser.WAV")
                myMapView.IncomingLaserMeasurement(dHa, dVA, dSD, True)
            End If
        Else
            PlaySoundFile("Laser.WAV")
            myMapView.IncomingLaserMeasurement(dHa, dVA, dSD, False)
            myMenu.DoFunction("MapRecord")
        End If
    End Sub

    Private Function GPSkmtRequestLastLatLng(ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double) As Boolean
        If _bUseNMEAgps Then
            Return NMEA.pelritoRequestLastLatLng(dLat, dLng, dAlt)
        Else
            Return GPStsip.pelritoRequestLastLatLng(dLat, dLng, dAlt)
        End If
    End Function

    ''' <summary>
    ''' _bLoggingAllGPS ends up True only on the NMEA path with a non-empty log name. An empty name
    ''' on either path resets it to False.
    ''' </summary>
    Private Sub GPSkmtStartLogging(ByVal sLOG As String)
        _bLoggingAllGPS = False
        If _bUseNMEAgps Then
            If sLOG <> "" Then
                _bLoggingAllGPS = True
            End If
            NMEA.pelritoStartTracklog(sLOG)
        Else
            GPStsip.pelritoStartTracklog(sLOG)
        End If
    End Sub

    ''' <summary>
    ''' Returns the larger of the east-west and north-south extents of the points' bounding
    ''' rectangle. Fewer than two points gives 0. Example: (0,0) and (0.03,0.01) give extents 0.03
    ''' and 0.01, so 0.03 is returned.
    ''' </summary>
    Private Function CalcdPtListSpread(ByVal dpts As List(Of pelritoMaths.dPT3d)) As Double
        'N/S or E/W spread of the radius of the cenroid of a nodelist
        Dim dRECT As pelritoMaths.dRECT3d
        Dim dEWspread As Double
        Dim dNSspread As Double

        If dpts.Count < 2 Then Return 0
        dRECT = pelritoMaths.GetNodeListRectangle(dpts)
        dEWspread = Math.Abs(dRECT.pUR.X - dRECT.pLL.X)
        dNSspread = Math.Abs(dRECT.pUR.Y - dRECT.pLL.Y)
        If dEWspread > dNSspread Then Return dEWspread
        Return dNSspread
    End Function
    ''' <summary>
    ''' Loops once a second, taking the latest ENZ fix from the active receiver and keeping it only
    ''' if it is new, has a fix type above 0 and an accuracy within _dTargetAccuracy. It stops when
    ''' _iAveragingCnt fixes are kept or the cancel button sets _bAvCaptureCancel. It returns True
    ''' only on completion. On cancel the ByRef outputs are left unchanged.
    ''' </summary>
    Private Function AverageIncomingGPS(ByVal iAveragingCnt As Integer, ByRef dAvE As Double, ByRef dAvN As Double, _
      ByRef dAvZ As Double) As Boolean
        'Give User a progress screen - counting from 0 to X incoming position fixes
        Dim iNewCount As Integer = 0
        Dim dE As Double
        Dim dN As Double
        Dim dZ As Double
        Dim bSucc As Boolean
        Dim bAllover As Boolean = False
        Dim dSumE As Double = 0
        Dim dSumN As Double = 0
        Dim dSumZ As Double = 0
        Dim dpts As New List(Of pelritoMaths.dPT3d)
        Dim dSpread As Double

        AverageIncomingGPS = False

        iAveragingCnt = pelritoUtils.ToInt(pelritoUtils.GetConfigSetting("AVERAGINGCNT"))

        'Set user screen
        panelAveraging.Top = (Me.Height - panelAveraging.Height) / 2
        panelAveraging.Left = (Me.Width - panelAveraging.Width) / 2
        ' The counter and target labels show the form fields _iAveragingCnt and _dTargetAccuracy.
        ' Metres are shown as whole centimetres, so 0.025 shows as "25cm".
        lblAvCount.Text = "0/" & _iAveragingCnt.ToString
        lblAvTargetAcc.Text = (_dTargetAccuracy * 100).ToString("0") & "cm"
        lblAvAcc.Text = ""
        lblAvSpread.Text = ""
        panelAveraging.Visible = True
        panelAveraging.BringToFront()
        panelAveraging.Refresh()
        pauseForMilliSecs(100)

        ' Cleared before the loop so an earlier cancel does not end this run at once.
        ' btnAveragingCancel_Click sets it, and the end of each pass checks it.
        _bAvCaptureCancel = False
        Do
            'Init
            bSucc = True

            'Req new fix
            If _bUseNMEAgps Then
                If NMEA.pelritoRequestLastENZ(dE, dN, dZ) = False Then bSucc = False
            Else
                If GPStsip.pelritoRequestLastENZ(dE, dN, dZ) = False Then bSucc = False
            End If
            lblAvAcc.Text = (_dGPSacc * 100).ToString("0") & "cm"
            ' The spread covers only the fixes kept so far, not the current one.
            dSpread = CalcdPtListSpread(dpts)
            lblAvSpread.Text = (dSpread * 100).ToString("0") & "cm"

            ' In a single-line If, both statements after Then run only when the condition holds. A
            ' later failing check overwrites the label, so "NoFix" wins over "NoNew".
            If _bNewPosForAveraging = False Then bSucc = False : lblAvAcc.Text = "NoNew"
            If _iFixType <= 0 Then bSucc = False : lblAvAcc.Text = "NoFix"
            If _dGPSacc > _dTargetAccuracy Then bSucc = False
            ' If the kept fixes span more than the target accuracy, all sums and the count
            ' restart. Example: target 0.02 and a spread of 0.03 discard the set. The current fix
            ' can still pass and become the first of a new set.
            If dSpread > _dTargetAccuracy Then
                'The spread has moved more than the target accuracy
                lblAvAcc.Text = "Moved"
                dpts.Clear()
                dSumE = 0
                dSumN = 0
                dSumZ = 0
                iNewCount = 0
            End If

            If bSucc Then
                'Increment the process count succesfuly
                iNewCount = iNewCount + 1
                lblAvCount.Text = iNewCount.ToString & "/" & _iAveragingCnt.ToString
                lblAvCount.Refresh()
                'Accumulate the position
                dSumE = dSumE + dE
                dSumN = dSumN + dN
                dSumZ = dSumZ + dZ
                dpts.Add(New pelritoMaths.dPT3d(dE, dN, dZ))

                PlaySoundFile("GoodGPS.WAV")

                ' Example: five kept Z values summing to 502.5 average to 100.5. With _dAH at 2.0
                ' the result is 98.5, matching the antenna-height removal in GPSkmtRequestLastENZ.
                If iNewCount = _iAveragingCnt Then
                    'We have successfully collected all
                    dAvE = dSumE / iNewCount
                    dAvN = dSumN / iNewCount
                    dAvZ = dSumZ / iNewCount
                    dAvZ = dAvZ - _dAH
                    bAllover = True
                    AverageIncomingGPS = True
                End If
                ' Clearing the flag means the next pass only accepts a fix after the flag is set
                ' True again, so one fix is not counted twice.
                _bNewPosForAveraging = False
            End If
            If bAllover = False Then pauseForSecs(1)

            If _bAvCaptureCancel Then
                bAllover = True
            End If
        Loop Until bAllover

        panelAveraging.Visible = False
    End Function


    ''' <summary>
    ''' Returns False as soon as the active receiver has no position; otherwise dZ is reduced by the
    ''' antenna height _dAH.
    ''' </summary>
    Private Function GPSkmtRequestLastENZ(ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double) As Boolean
        If _bUseNMEAgps Then If NMEA.pelritoRequestLastENZ(dE, dN, dZ) = False Then Return False
        If _bUseNMEAgps = False Then If GPStsip.pelritoRequestLastENZ(dE, dN, dZ) = False Then Return False

        dZ = dZ - _dAH    'Remove antenna height
        Return True
    End Function

    ''' <summary>
    ''' Both branches return a height with antenna height already removed: the single fix through
    ''' GPSkmtRequestLastENZ, the average inside AverageIncomingGPS.
    ''' </summary>
    Private Function GPSkmtRequestLastENZAveraged(ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double) As Boolean
        'Like GPSkmtRequestLastENZ but averages several fixes when averaging is turned on

        If _iAveragingCnt <= 1 Then
            'Average count is 1 so return non averaged result.
            GPSkmtRequestLastENZAveraged = GPSkmtRequestLastENZ(dE, dN, dZ)
            Exit Function
        End If

        Return AverageIncomingGPS(_iAveragingCnt, dE, dN, dZ)

    End Function

    ''' <summary>
    ''' Returns True without recording when the NMEA receiver is in use or _bRecordSSF is off.
    ''' Otherwise it shows the capture panel at the top right and sends the receiver a string
    ''' "X|Y|Z|antennaHeight|USERNAME|", with numbers to three decimals.
    ''' </summary>
    Private Function GPSRecordPPdata(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double) As Boolean
        If _bUseNMEAgps Then Return True
        If _bRecordSSF = False Then Return True

        Dim bSucc As Boolean

        Dim sSSF As String
        sSSF = dX.ToString("0.000") & "|" & dY.ToString("0.000") & "|" & dZ.ToString("0.000") & _
                    "|" & _dAH.ToString("0.000") & "|" & GetConfigSetting("USERNAME") & "|"
        'Show "recording" on the screen !
        PanelPPcapture.Top = 48
        PanelPPcapture.Left = Me.Width - PanelPPcapture.Width
        PanelPPcapture.Visible = True
        PanelPPcapture.BringToFront()

        bSucc = GPStsip.StartAutoRecordSSFPoint(sSSF)
        GPSRecordPPdata = bSucc

    End Function

    ''' <summary>
    ''' Ends the session begun by GPSRecordPPdata, using the same receiver call with the command
    ''' text "STOPSESSION". The same early True returns apply.
    ''' </summary>
    Private Function GPSStopPPdata() As Boolean
        Dim bSucc As Boolean
        If _bUseNMEAgps Then Return True
        If _bRecordSSF = False Then Return True
        bSucc = GPStsip.StartAutoRecordSSFPoint("STOPSESSION")
        GPSStopPPdata = bSucc
    End Function
    ''' <summary>
    ''' NMEA is stopped unconditionally, while GPStsip is called only when the object exists.
    ''' </summary>
    Private Sub GPSkdsStopTracking()
        NMEA.kdsStopTracking()
        If GPStsip Is Nothing = False Then GPStsip.kdsStopTracking()
    End Sub

    Private Sub GPSkmtRelease()
        NMEA.pelritoRelease()
        If GPStsip Is Nothing = False Then GPStsip.pelritoRelease()
    End Sub
    Private Function GPSkmtRequestBrgSpeed(ByRef dBrg As Double, ByRef dSpeed As Double) As Boolean
        'Request Bearing/Speed fix if available
        If _bUseNMEAgps Then
            Return NMEA.pelritoRequestBrgSpeed(dBrg, dSpeed)
        Else
            Return GPStsip.pelritoRequestBrgSpeed(dBrg, dSpeed)
        End If

    End Function
    Private Sub GPSkmtLoadGPS()
        If _bUseNMEAgps Then
            NMEA.pelritoLoadConfig()
        Else
            GPStsip.pelritoLoadGPS()
        End If
    End Sub
    Private Sub GPSkmtLoadCoordTransformer()
        If _bUseNMEAgps Then
            NMEA.pelritoLoadCoordTransformer()
        Else
            GPStsip.pelritoLoadCoordTransformer()
        End If
    End Sub
    Private Function GPSkmtStartTracking() As Boolean
        Dim bsuc As Boolean
        If _bUseNMEAgps Then
            bsuc = NMEA.pelritoStartTracking()
        Else
            bsuc = GPStsip.pelritoStartTracking()
        End If
        Return bsuc
    End Function

#End Region
    ''' <summary>
    ''' Does nothing when the data engine reports no log name. Otherwise it asks the user and
    ''' resumes logging into that log only when askQuestion returns 1.
    ''' </summary>
    Private Sub RestoreTrackLogging()
        Dim sLOG As String
        Dim sJob As String
        sLOG = pelritoDataEngine.LoggingRequired()
        If sLOG = "" Then Exit Sub
        sJob = System.IO.Path.GetFileNameWithoutExtension(sLOG)
        If myPopup.askQuestion("Continue logging into current '" & sJob & "' job", "Yes,No") = 1 Then
            GPSkmtStartLogging(sLOG)    'start logging back into the current job
        End If

    End Sub

    Private Sub ShowBigPanel()
        panelBigXYZ.Top = 0
        panelBigXYZ.Left = 0
        panelBigXYZ.Width = myMenu.Width
        panelBigXYZ.Height = myMenu.Height
        Me.panelBigXYZ.Visible = True
    End Sub


    ''' <summary>
    ''' _iTimerFunction picks the job. Codes 1 and 2 disable the timer and reset the code to -1
    ''' before acting, so they run once. Code 9 keeps the timer running and polls each tick until
    ''' SyncFinished.mrk appears in the temp folder.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As EventArgs) Handles Timer1.Tick
        'This a a general timer function for actions that cant be done whilst other 
        'stuff is suspended (eG synching the database)

        If _iTimerFunction = 1 Then
            Timer1.Enabled = False
            _iTimerFunction = -1
            Startup()
            Exit Sub
        End If

        If _iTimerFunction = 2 Then
            Timer1.Enabled = False
            _iTimerFunction = -1
            BatteryEvent("JobReopened")
            ' When CheckForSyncBacklog returns True, track logging is not restored on this tick.
            If CheckForSyncBacklog() Then Exit Sub
            RestoreTrackLogging()
            Exit Sub
        End If

        If _iTimerFunction = 9 Then
            If myMenu.Visible = False Then myMenu.Visible = True

            If System.IO.File.Exists(GetTempFolder() & "\SyncFinished.mrk") Then
                Timer1.Enabled = False
                _iTimerFunction = -1
                GoHome()
                If CheckForUpdates() Then Exit Sub
            End If
            Exit Sub
        End If

    End Sub

    Private Sub myDataView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles myDataView.Click

    End Sub

    ''' <summary>
    ''' A "!" typed in the search text becomes an apostrophe, and the filter string is sent with the
    ''' prefix "5,".
    ''' </summary>
    Private Sub myDataView_eSearchRequest(ByVal sDefault As String) Handles myDataView.eSearchRequest
        Dim sAttribute As String
        sAttribute = QuickSIP("Search Attribute", sDefault, "")
        sAttribute = sAttribute.Replace("!", "'")
        myDataView.ApplyFilter("5," & sAttribute)
    End Sub

    Private Sub myMapView_eRecordMapPreviewFeature(ByVal sFeature As String) Handles myMapView.eRecordMapPreviewFeature
        ' Form entry gets the digitised geometry only when SimpleGPSRecord succeeds.
        If SimpleGPSRecord(sFeature, myMapView.GetDigitisedGeom) = False Then Exit Sub
        'Go to the form entry screen with the new geom
        myDataEntry.SetNewGeom(myMapView.GetDigitisedGeom, myMapView.GetDigitisedGeomAttribute, myMapView.GetGeomQA)
    End Sub

    Private Sub myDataView_eShowMap(ByVal bON As Boolean) Handles myDataView.eShowMap
        'show/hide map view
        If bON = True Then myMapView.Visible = True Else myMapView.Visible = False
    End Sub

    ''' <summary>
    ''' Builds a two-point line from the first vertex of the source linear feature to the first
    ''' vertex of the manhole. It opens the source feature for editing with that line as a CONNECT
    ''' geometry, DownstreamID set to the manhole FOID and a purple style.
    ''' </summary>
    Private Sub myMapView_eConnectPipeToManhole(ByVal fManHoleFeature As pelritoDataEngine.pelritoFeature) Handles myMapView.eConnectPipeToManhole
        'Make a Linkage between the two features (which are permeant)
        Dim sGeom As String

        ' Both features must exist before the join; each missing one gets its own message and
        ' nothing changes.
        If _fSourceLinearFeature Is Nothing Then MessageBox.Show("No Source Feature") : Exit Sub
        If fManHoleFeature Is Nothing Then MessageBox.Show("No Target Feature") : Exit Sub

        If MessageBox.Show("Connect " & _fSourceLinearFeature.sCLASS & " to " & _
                fManHoleFeature.sCLASS, "Connectivity Join", MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then

            Dim dpts As New List(Of pelritoMaths.dPT3d)
            dpts.Add(_fSourceLinearFeature.NodeList.First)   'Join PIPE to the FIRST vertex of the pipe
            dpts.Add(fManHoleFeature.NodeList.First)
            sGeom = pelritoMaths.PolyLinetoWKT(dpts, False)
            _bEditedFromMap = True
            ShowDataEdit(_fSourceLinearFeature)
            myDataEntry.SetNewGeom(sGeom, "", "CONNECT")
            myDataEntry.SetNewFieldValue("DownstreamID", fManHoleFeature.sFOID)
            myDataEntry.SetNewFieldValue("_STYLE", "Purple,1")
        End If


    End Sub
    Private Sub myDataEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myDataEntry.Click

    End Sub

    Private Sub myDataEntry_eDoMenuMenuCommand(ByVal sCmd As String) Handles myDataEntry.eDoMenuMenuCommand
        myMenu_eMenuSelect(sCmd)
    End Sub

    Private Sub panelLock_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub


    Private Sub panelLock_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub panelLock_DoubleClick1(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelLock.DoubleClick

        panelLock.Visible = False
    End Sub

    Private Sub panelLock_GotFocus_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelLock.GotFocus

    End Sub


    Private Sub TimerRemovePopup_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerRemovePopup.Tick
        TimerRemovePopup.Enabled = False
        lblPopUp.Visible = False
    End Sub

    Private Sub lblX_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblX.ParentChanged

    End Sub

    ''' <summary>
    ''' Toggles between a filled 240x240 layout and a 480x640 form with an 80-pixel-high XYZ strip
    ''' docked to nothing at the top left.
    ''' </summary>
    Private Sub PanelXYZ_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PanelXYZ.DoubleClick
        If Me.PanelXYZ.Dock = DockStyle.Fill Then
            Me.Width = 480
            Me.Height = 640
            Me.PanelXYZ.Dock = DockStyle.None
            Me.PanelXYZ.Top = 0
            Me.PanelXYZ.Left = 0
            Me.PanelXYZ.Height = 80
        Else
            Me.Width = 240
            Me.Height = 240
            Me.PanelXYZ.Dock = DockStyle.Fill
        End If
    End Sub

    Private Sub PanelXYZ_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles PanelXYZ.GotFocus

    End Sub

    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        Dim obj As Object
        obj = lblX.Text
        Clipboard.SetDataObject(obj)
    End Sub

    ''' <summary>
    ''' Polls for PDFread.txt in the temp folder. Once found, its contents are appended to the "PDF
    ''' QA" field. The file is deleted first, so the same contents are appended only once.
    ''' </summary>
    Private Sub timerPDFopened_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerPDFopened.Tick
        Dim sFN As String
        Dim sREAD As String
        sFN = GetTempFolder() & "\PDFread.txt"
        If System.IO.File.Exists(sFN) = False Then Exit Sub
        PlaySoundFile("GoodGPS.WAV")
        sREAD = ReadCompleteFile(sFN)
        DeleteFile(sFN)
        myDataEntry.AppendFieldContents("PDF QA", sREAD)
    End Sub
    ''' <summary>
    ''' Stores the point directly through the data engine. The tag text holds quoted _STYLE and
    ''' DATE_TIME values, with "Blue,1" when the feature has no styling. Any sJSOn text is appended
    ''' after a comma, and the map is redrawn afterwards.
    ''' </summary>
    Private Sub myDataEntry_eStoreConstructionPoint(ByVal sGEOM As String, _
                                                    ByVal sFOID As String, ByVal sJSOn As String, ByVal sFeature As String) Handles myDataEntry.eStoreConstructionPoint
        'Old private perm construction point
        Dim sTagKey As String
        Dim sDateKey As String
        sTagKey = _myDataEngine.GetFeatureStyling(sFeature)
        If sTagKey = "" Then sTagKey = "Blue,1"
        sDateKey = StandardDate(Now, True)
        sTagKey = "_STYLE:" & Chr(34) & sTagKey & Chr(34) & ",DATE_TIME:" & Chr(34) & sDateKey & Chr(34)
        If sJSOn <> "" Then sTagKey = sTagKey & "," & sJSOn
        _myDataEngine.StoreNewFeature(sFeature, sFOID, sGEOM, sTagKey)
        myMapView.JobRedraw(False)
    End Sub

    Private Sub myDataEntry_eSnapToNetwork(ByVal dPT As pelritoMaths.dPT3d, ByRef sID As String) Handles myDataEntry.eSnapToNetwork
        'Snap facility to the background network
        myMapView.SnapToBackgroundNetwork(dPT, sID)
    End Sub

    Private Sub myMapView_eUpdateGeomCollectionTimes(ByVal dtNow As Date) Handles myMapView.eUpdateGeomCollectionTimes
        'updates while the GPS stuff is collecting new info
        myDataEntry.UpdateGeomCollectionTimes(dtNow)
    End Sub

    Private Sub myMapView_eAcceptNewGeom(ByVal sGEOM As String) Handles myMapView.eAcceptNewGeom
        myDataEntry.SetNewGeom(sGEOM, myMapView.GetDigitisedGeomAttribute, myMapView.GetGeomQA)
    End Sub

    Private Sub myMapView_eDigitiseAccept() Handles myMapView.eDigitiseAccept
        myMenu_eMenuSelect("DigitiseAccept999")
    End Sub

    ''' <summary>
    ''' Sets the flag that AverageIncomingGPS checks at the end of each pass.
    ''' </summary>
    Private Sub btnAveragingCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAveragingCancel.Click
        _bAvCaptureCancel = True
    End Sub

    Private Sub btnCloseBig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseBig.Click
        Me.panelBigXYZ.Visible = False
        GoHome()
    End Sub

    ''' <summary>
    ''' Only the GPStsip receiver supports this; the command text "VRSRECONNECT" goes through the
    ''' same call used for point recording.
    ''' </summary>
    Private Sub btnReconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReconnect.Click
        If _bUseNMEAgps Then Exit Sub
        GPStsip.StartAutoRecordSSFPoint("VRSRECONNECT")
    End Sub

    Private Sub mDriveLines_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mDriveLines.Click

    End Sub

    ''' <summary>
    ''' Marks the feature captured by writing the current standard date into its CapDate field.
    ''' </summary>
    Private Sub mDriveLines_eMarkAsDone(ByVal sFOID As String) Handles mDriveLines.eMarkAsDone
        'Mark as captured
        _myDataEngine.UpdateSingleFieldValue(sFOID, "CapDate", StandardDate(Now, True), False, True)
    End Sub

    Private Sub mDriveLines_eSelectionChange(ByVal sFOID As String) Handles mDriveLines.eSelectionChange
        'Make the selected feature visible and centre on it
        myMapView.SetSingleDrawableFeature(sFOID, True)

    End Sub
End Class
