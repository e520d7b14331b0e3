Option Explicit On
Option Strict Off

Imports System.IO
Imports System.Drawing
Imports pelrito.pelritoFileIO
Imports pelrito.PELRITOLogging
Imports pelrito.pelritoUtils
Imports pelrito.pelritoUIstuff
Imports pelrito.pelritoBarCode
Imports pelrito.pelritoDataEngine
Imports pelrito.pelritoLayers
Imports renderVector.pelritoPerspective
Imports pelrito.pelritoWindowStuff
Imports pelritoTracker.clsTracker

Partial Public Class frmMain

#Region "GPS Event Handlers"

    Private Sub GenerateNewTrackingMessage()

        ' The timestamp is reset before the position check. When no lat/long is available, no
        ' message is queued and the next attempt waits a full tracking interval.
        _dtLastTrackTime = Date.Now

        SaveLatestLocations()

        Dim dLat As Double
        Dim dLng As Double
        Dim dZ As Double

        If GPSkmtRequestLastLatLng(dLat, dLng, dZ) = False Then
            dLat = -1
            dLng = -1
            dZ = -1
            Return
        End If


        ' Intervals over an hour stop tracking messages, but the timestamp and saved locations
        ' above are still updated.
        If _iTrackingInterval > 3600 Then Return


        Dim sMsg As String
        Dim sExtra As String
        Dim sOutFile As String
        Dim sMsgID As String

        ' Current tick counts have 18 digits, so the first 11 change once per second (10^7 ticks).
        ' Messages generated within the same second share an ID and a file name.
        sMsgID = Date.Now.Ticks.ToString.Substring(0, 11)

        sMsg = "&msgId=" & sMsgID & _
                "&Company=" & Uri.EscapeDataString(GetConfigSetting("COMPANY")) & _
                "&Device=" & Uri.EscapeDataString(GetConfigSetting("DEVICE")) & _
                "&User=" & Uri.EscapeDataString(GetConfigSetting("USERNAME")) & _
                "&GPSDateTime=" & (StandardURLDate(DateTime.Now)) & _
                "&Lat=" & dLat.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) & _
                "&Lng=" & dLng.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) & _
                "&Ver=" & GetAppVer()

        ' Metrics are read and then cleared whether or not any were present, so each payload is
        ' saved into one tracking message only.
        sExtra = UpdateMetrics("", "READ")
        If sExtra <> "" Then
            sMsg = sMsg & "&PAYLOAD=" & sExtra
        End If
        UpdateMetrics("", "CLR")

        sOutFile = GetMyDaldarixFolder() & "\Cache\" & sMsgID & ".msg"

        WriteCompleteFile(sOutFile, sMsg)

        ' The new message is only cached. This call sends the oldest queued file, so a backlog
        ' drains one file per tracking event.
        SendNextQueuedMessage()
    End Sub

    Private Function SendNextQueuedMessage() As Boolean

        Dim sFileName As String
        Dim sMsg As String

        sFileName = FindOldestMSGfile()
        If sFileName <> "" Then

            If File.Exists(sFileName) Then

                sMsg = ReadCompleteFile(sFileName)

                ' The file name prefix decides the endpoint: P for photos and emails, LF for lost
                ' and found, and anything else goes to kmobileUpdate. Tracking messages are named
                ' by their numeric ID, so they always take the last route.
                If Path.GetFileName(sFileName).StartsWith("P") Then
                    ' The file is a stored photo or email for an offline image or email file
                    _myTracker.PostURL("/Tracker/kmobileEmail?" & sMsg)

                ElseIf Path.GetFileName(sFileName).StartsWith("LF") Then
                    ' The file is a stored Lost and Found request for a Boat or Van
                    _myTracker.PostURL("/Tracker/AddAssetMobile?" & sMsg)

                Else
                    _myTracker.PostURL("/Tracker/kmobileUpdate?" & sMsg)
                End If
                ' Returns True only when a queued file was posted. A file that vanished after
                ' being found returns False without checking the server.
                Return True


            End If


        Else
            ' The server is polled only when the queue is empty, and a live sync request takes
            ' that turn in place of the message check.
            If CheckServerForLiveUpdates() = False Then
                CheckServerForMessages()
            End If
        End If

        Return False

    End Function

    Private Function CheckServerForLiveUpdates() As Boolean
        Dim qs As String
        Dim js As String
        Dim sSyncTime As String
        Dim sCompany As String
        Dim sUser As String
        Dim sJobName As String
        Dim sJobFile As String

        If _bLiveSync = False Then Return False

        ' Throttled to one request per 60 seconds. The time is recorded only after posting.
        If DateTime.Now.Subtract(_dtLastLiveSyncRequest).TotalSeconds < 60 Then Return False

        sCompany = GetConfigSetting("COMPANY")
        sUser = GetConfigSetting("USERNAME")
        sJobFile = GetCurrentJob()
        sJobName = Path.GetFileNameWithoutExtension(sJobFile)

        ' This start time is used when the job has no .syncprogress file beside it, so a first
        ' sync asks for everything modified since then.
        sSyncTime = "2019-Oct-01 00:00:00.000000"
        If File.Exists(Path.ChangeExtension(sJobFile, ".syncprogress")) Then
            sSyncTime = ReadCompleteFile(Path.ChangeExtension(sJobFile, ".syncprogress"))
        End If

        qs = "/Tracker/SynchroniseJobs?json="

        js = "{" & _
                mkJSONpair("Company", sCompany) & "," & _
                mkJSONpair("jobname", sJobName) & "," & _
                mkJSONpair("fielduser", sUser) & "," & _
                mkJSONpair("lastmodified", sSyncTime) & "," & _
                mkJSONpair("ResponseType", "csv") & _
              "}"

        qs = qs & Uri.EscapeDataString(js)


        _myTracker.PostURL(qs)

        _dtLastLiveSyncRequest = Date.Now

        Return True

    End Function

    Private Sub CheckServerForMessages()

        Dim sQS As String

        sQS = "sCompany=" & Uri.EscapeDataString(GetConfigSetting("COMPANY")) & _
                "&sUser=" & Uri.EscapeDataString(GetConfigSetting("USERNAME"))
        _myTracker.PostURL("/Tracker/kmobileCheckForMsgs?" & sQS)


    End Sub

    Private Sub UpdateBigDisplay(ByVal iFixType As Integer, ByVal dAcc As Double)
        Dim dLat As Double
        Dim dLng As Double
        Dim dZ As Double

        dLat = 0
        dLng = 0
        dZ = 0

        ' With fix type 0 the ENZ request is skipped and all three labels show 0.000.
        If iFixType > 0 Then
            GPSkmtRequestLastENZ(dLat, dLng, dZ)
        End If

        ' dLat, dLng and dZ hold E, N and Z here, from the ENZ request.
        lblBigE.Text = dLat.ToString("0.000")
        lblBigN.Text = dLng.ToString("0.000")
        lblBigZ.Text = dZ.ToString("0.000")
        lblBigFix.Text = FixTypeDesc(iFixType)
        lblBigAh.Text = _dAH.ToString("0.000")

        ' Accuracy is in metres and shown in whole centimetres, e.g. 0.034 shows as "3cm". It
        ' shows red above target or when iFixType is 0; exactly on target stays green.
        lblBigAcc.Text = (dAcc * 100).ToString("0") & "cm"
        If dAcc > _dTargetAccuracy Or iFixType = 0 Then
            lblBigAcc.ForeColor = Color.Red
        Else
            lblBigAcc.ForeColor = Color.Green
        End If
    End Sub

    Private Sub GPS_eNewPosition(ByVal iFixType As Integer, ByVal iSats As Integer, ByVal dAcc As Double)
        ' This is the main central event called on each new position update.
        ' All actions that depend on new position should be coded into this function
        Dim sFix As String
        Dim dLat As Double
        Dim dLng As Double
        Dim dZ As Double
        Dim dBrg As Double
        Dim dSpd As Double


        _dGPSacc = dAcc
        _iFixType = iFixType


        ' Any position with a non-zero fix type marks a new sample for averaging, whatever its
        ' accuracy.
        If _iFixType > 0 Then
            _bNewPosForAveraging = True
        End If

        If myMenu.Visible Then
            sFix = ""
            ' Fix types of 100 and above show "Locked" instead of a satellite count.
            If iFixType < 100 Then
                If iSats < 10 Then
                    sFix = iSats.ToString & " sats"
                Else
                    sFix = iSats.ToString & "sats"
                End If
            Else
                sFix = "Locked"
            End If
            myMenu.SetGPSlabel(sFix, iFixType, dAcc)


            If _bShowMessagesIconOnNextGPS Then
                ShowAlertIcon()
                _bShowMessagesIconOnNextGPS = False
            End If

        End If

        If _bLoggingAllGPS Then
            If GPSkmtRequestLastENZ(dLat, dLng, dZ) Then
                myMapView.AddToGPSTrace(dLat, dLng)
            End If
        End If

        If _bDisplayBIG Then
            UpdateBigDisplay(iFixType, dAcc)
        End If

        If myMapView.Visible Or myMapView.isWaitingForNextGPS() Then
            If iFixType > 0 Then
                dBrg = -1
                dSpd = -1

                If GPSkmtRequestLastENZ(dLat, dLng, dZ) Then
                    ' Force GPS bearing as invalid if no speed has been obtained to provide independent GPS motion control
                    If GPSkmtRequestBrgSpeed(dBrg, dSpd) Then
                        ' If Speed < 1 then report brg as invalid.
                        If dSpd < 1 Then
                            dBrg = -1
                        End If
                    End If
                    myMapView.SetGPS(dLat, dLng, dZ, dBrg, dAcc, iSats, dSpd, iFixType)
                Else
                    ' Zero position, bearing -1, accuracy 999 and fix type 0 tell the map there is
                    ' no usable position.
                    myMapView.SetGPS(0, 0, 0, -1, 999, 0, -1, 0)
                End If
            Else
                myMapView.SetGPS(0, 0, 0, -1, 999, 0, -1, 0)

            End If

        End If

        ' A tracking message is generated when the interval has elapsed, whatever the fix type, or
        ' when one was requested and iFixType > 0. The battery check runs on the same timing.
        If TimeSinceLastTrackingMessage() > _iTrackingInterval Or (_bSendNext And iFixType > 0) Then
            _bSendNext = False
            GenerateNewTrackingMessage()
            BatteryEvent("")            ' This function will generate a new BatteryLog entry and a Trace messagw automaically checking battery level every 5 minitue.
        End If


        ' Runs once, on the first position with a non-zero fix type. The flag is cleared before
        ' StartOfDay is launched, so it cannot run again.
        If _bFirstGPS And iFixType > 0 Then
            ' on the very first GPS Post evant check to see if we are also waiting for a startofDay RecordProcess to Kick off
            _bFirstGPS = False
            GetGPSControl.Visible = False
            If File.Exists(GetFormFilePath("StartOfDay")) Then
                myMenu.DoFunction("DoRecord StartOfDay")
            End If
        End If

        ' Play sounds according to the GPS accuracy against the target accuracy
        If dAcc < _dTargetAccuracy And iFixType > 0 Then

            ' _iPlayGPSSound 1 plays only the good sound, 2 only the poor one, and 3 both. The in
            ' and out of tolerance sounds play only on a change of state.
            If _iPlayGPSSound = 1 Or _iPlayGPSSound = 3 Then
                PlaySoundFile("GoodGPS.WAV")
            End If

            If Not _bCurrentlyinTol Then
                PlaySoundFile("NowInTol.WAV")
            End If

            _bCurrentlyinTol = True

        ElseIf dAcc > _dTargetAccuracy Or iFixType = 0 Then

            If iFixType > 0 Then

                If _iPlayGPSSound = 2 Or _iPlayGPSSound = 3 Then
                    PlaySoundFile("PoorGPS.WAV")
                End If
            End If
            If _bCurrentlyinTol Then
                PlaySoundFile("NowOutTol.WAV")
            End If
            _bCurrentlyinTol = False

        End If

        If _iSendNMEAToBT > 0 And iFixType > 0 Then
            ' Put out the current GPS to the Bluetooth port if activated
            SendNMEAPositionToExternalPort(iFixType, iSats)
        End If

        If PanelXYZ.Visible Then
            DisplayBigXYZ()
        End If

    End Sub

    Private Sub SendNMEAPositionToExternalPort(ByVal iFixType As Integer, ByVal iSats As Integer)
        Dim dLat As Double
        Dim dLng As Double
        Dim dZ As Double


        dLat = 0
        dLng = 0
        dZ = 0

        ' Modes other than 1 and 2 send nothing. If the requested position is unavailable, the
        ' sentence is skipped.
        If _iSendNMEAToBT = 1 Then
            ' Track in Lat/ Long (required where the BT device will be used for APpScan or APPsense etc.
            If Not GPSkmtRequestLastLatLng(dLat, dLng, dZ) Then
                Return
            End If
            NMEA.SendGGAToBluetooth(dLat, dLng, dZ, iFixType, iSats)

        ElseIf _iSendNMEAToBT = 2 Then
            ' Track in ENZ - LocoCentric coordinates
            If Not GPSkmtRequestLastENZ(dLat, dLng, dZ) Then
                Return
            End If
            NMEA.SendGGAToBluetooth(dLat, dLng, dZ, iFixType, iSats + 100)
        End If

    End Sub

    Private Sub DisplayBigXYZ()
        Dim dX As Double
        Dim dY As Double
        Dim dZ As Double

        dX = 0
        dY = 0
        dZ = 0

        ' The labels keep their previous values when no ENZ position is available.
        If Not GPSkmtRequestLastENZ(dX, dY, dZ) Then
            Return
        End If

        lblX.Text = "X:" & dX.ToString("0.000")
        LblY.Text = "Y:" & dY.ToString("0.000")
        LblZ.Text = "Z:" & dZ.ToString("0.000")

    End Sub

    ''' <summary>
    ''' NMEA and the built-in receiver share one handler, so both follow the same rules.
    ''' </summary>
    Private Sub NMEA_eNewPosition(ByVal iFixType As Integer, ByVal iSats As Integer, ByVal dAcc As Double) Handles NMEA.eNewPosition

        ' Just call through to the same primary GPS Handler.
        GPS_eNewPosition(iFixType, iSats, dAcc)


    End Sub
#End Region

#Region "Record Experimental"

    Private Function ClassAllowsSiblings(ByVal sClass As String) As Boolean
        ' This function is in development
        Dim sChildFeatures As String
        Dim sData As String
        Dim sFormFile As String


        sFormFile = GetFormFilePath(sClass)
        sData = ReadCompleteFile(sFormFile)

        If sData = "" Then Return False

        sChildFeatures = ExtractJSONfield("ChildFeatures", sData)

        ' This is a substring match on the ChildFeatures text, so a class whose name is part of
        ' another child's name also counts as allowing siblings.
        If sChildFeatures.Contains(sClass) Then
            Return True
        End If

        Return False

    End Function

    Private Sub GPSGetSupplementaryAccuracies(ByRef iSats As Integer, ByRef dHDOP As Double)

        If _bUseNMEAgps Then
            NMEA.pelritoRequestSupplementraryAccuracy(iSats, dHDOP)
        Else
            GPStsip.pelritoRequestSupplementraryAccuracy(iSats, dHDOP)
        End If

    End Sub

    Private Function ForceUseParentGeom(ByVal sClass As String) As Boolean

        Dim sCompany As String

        sCompany = GetConfigSetting("COMPANY").ToUpper

        ' For now trigger this option by the company prefix
        If sCompany.StartsWith("ESB") Then
            sClass = sClass.ToUpper
            If sClass.Contains("DEFECT") Or sClass.Contains("ROT") Then
                ' For defects and surface rot pitching always take the geometry as the digitised line or polygon
                Return True
            End If
        ElseIf sCompany.StartsWith("SSE!") Then
            ' For testing purposes always use geometry of what has been dragged as a delta increment
            Return True

        Else
            ' Config item to force the parent geometry
            If GetConfigSetting("FORCEPARENTGEOM") = "True" Then
                Return True
            End If
        End If

        Return False


    End Function


    Private Sub SetSupplementryAttributes()
        ' Get set of attributes from latest GPS and supplementary data for all procedures 
        ' These can be obtained from a Trimble data file or from the NMEA sentences of Hy-Accuracy

        Dim iSats As Integer
        Dim dHDOP As Double
        Dim dStartLAT As Double
        Dim dStartLNG As Double
        Dim dStartZ As Double
        Dim dVertAcc As Double
        Dim dStartX As Double
        Dim dStartY As Double

        iSats = 0
        dHDOP = 99.9

        ' An accuracy of 999 or more marks no usable position (the failure path sets 999.9), so
        ' satellites stay 0 and HDOP stays 99.9.
        If _dGPSacc < 999 Then
            GPSGetSupplementaryAccuracies(iSats, dHDOP)
        End If

        dStartLAT = 0
        dStartLNG = 0
        dStartZ = 0
        dStartX = 0
        dStartY = 0


        ' Now copy everything else over
        GPSkmtRequestLastLatLng(dStartLAT, dStartLNG, dStartZ)
        ' The third value from the ENZ request is what is passed on as dVertAcc.
        GPSkmtRequestLastENZ(dStartX, dStartY, dVertAcc)


        myDataEntry.SetGPSAcc(_dGPSacc, _iFixType, iSats, dHDOP, dStartLAT, dStartLNG, dStartZ, dStartX, dStartY, dVertAcc)

    End Sub

    Private Function isDelayedGPS(ByVal sClass) As String

        Dim sData As String
        Dim sFormFile As String

        sFormFile = GetFormFilePath(sClass)
        sData = ReadCompleteFile(sFormFile)

        If sData.Contains("!GPSNOW") Then
            Return True
        End If

        Return False

    End Function

    Private Function GetFeatureType(ByVal sClass As String) As String

        Dim sFormFile As String
        Dim sData As String
        Dim sFeatureType As String

        sFormFile = GetFormFilePath(sClass)
        sData = ReadCompleteFile(sFormFile)

        If sData = "" Then Return False

        sFeatureType = ExtractJSONfield("FeatureType", sData)

        Return sFeatureType

    End Function

    Private Function SimpleGPSRecord(ByVal sClass As String, ByVal sParentGeom As String) As Boolean

        Dim AOL As Boolean
        Dim bForcedAbsAcc As Boolean
        Dim bDelayedGPS As Boolean
        Dim dX As Double
        Dim dY As Double
        Dim dZ As Double
        Dim sGeom As String
        Dim sFOID As String
        Dim sInit As String
        Dim sLLSchema As String
        Dim sPtNum As String

        sGeom = ""

        AOL = True
        bDelayedGPS = False
        bForcedAbsAcc = False

        ' When the shift start check fails, the record is switched to StartofShift and every later
        ' class test uses that name.
        If CheckShiftStartTimeOK() = False Then
            sClass = "StartofShift"
        End If


        ' If this class supports siblings then do not use the parent geom - use the latest GPS Position
        ' Conversely if the class does not allow siblings do not alow a parent geom other than CURRENTSELECT Geom to be used.
        If (sClass = "deployBait" Or ClassAllowsSiblings(sClass)) And ForceUseParentGeom(sClass) = False Then
            sParentGeom = ""
        End If

        ' Sepcific Config to override and allways use the drag geom for children
        If GetConfigSetting("FORCEPARENTGEOM") = "Never" Then
            sParentGeom = ""
        End If

        ' Dont allow the record of point position on PARENT LINE or POLY if Feature Geomtry Type is POINT
        If sParentGeom.StartsWith("LINESTRING") Or sParentGeom.StartsWith("POLYGON") Then
            If GetFeatureType(sClass).ToUpper = "POINT" Then
                sParentGeom = ""
            End If
        End If

        ' Dont allow the record of line position on PARENT  POLY if Feature Geomtry Type is LINEAR
        If sParentGeom.StartsWith("POLYGON") Then
            If GetFeatureType(sClass).ToUpper = "LINEAR" Then
                sParentGeom = ""
            End If
        End If

        ' Special case to avoid occupied station recording on a point. 
        If sClass = "OccStn" Then
            AOL = False
        End If


        If _bCheckForDelayedGPS Then
            ' Delayed GPS applies when the form file contains !GPSNOW anywhere in its text.
            bDelayedGPS = isDelayedGPS(sClass)
        End If

        If sParentGeom <> "" Then
            ' Use the supplied value imported from Navigate Instruction or CurrentSelect variable
            ' This could be the line that an LPI is dragged from or/and the polyogn that  pit being recorded into

            If _dGPSacc > _dAbsoluteAccuracy Then
                PlaySoundFile("PoorGPS.WAV")
                ' Answer 2 is Cancel, the second listed option. Cancelling returns to the home
                ' screen without recording.
                If myPopup.askQuestion("Absolute Capture tolerance exceeded " & _dGPSacc & " > " & _dAbsoluteAccuracy, "Continue,Cancel") = 2 Then
                    ' Cancel Function by restoring the menus back to original Screen
                    myMenu.Visible = True
                    ShowHome()
                    GoHome()
                    Return False
                Else
                    bForcedAbsAcc = True
                End If

            ElseIf _dGPSacc > _dTargetAccuracy Then
                PlaySoundFile("PoorGPS.WAV")
                ' The warning is only asked when TOLWARNING is exactly "True". Otherwise only the
                ' sound plays and recording continues.
                If GetConfigSetting("TOLWARNING") = "True" Then
                    If myPopup.askQuestion("Warning - Capture tolerance exceeded", "Continue,Cancel") = 2 Then
                        ' Cancel Function by restoring the menus back to original Screen
                        myMenu.Visible = True
                        ShowHome()
                        GoHome()
                        Return False
                    End If
                End If

            End If

            sGeom = sParentGeom

        ElseIf (GPSkmtRequestLastENZAveraged(dX, dY, dZ) Or myMapView.SetFixedOccupiedLocation("?")) And bDelayedGPS = False Then
            ' Delay GPS uses the position averaged over the whole period of the asset entry for the position of the record

            If _bNoInitialGeom Then
                ' No initial geometry skips the accuracy prompts, and the forced flag makes the
                ' record start with an empty geometry.
                bForcedAbsAcc = True   ' Occupied Station Capture will change from 999.9

                ' Absolute accuracy checking
            ElseIf _dGPSacc > _dAbsoluteAccuracy Then
                PlaySoundFile("PoorGPS.WAV")
                If myPopup.askQuestion("Absolute Capture tolerance exceeded " & _dGPSacc & " > " & _dAbsoluteAccuracy, "Continue,Cancel") = 2 Then
                    ' Cancel Function by restoring the menus back to original Screen
                    myMenu.Visible = True
                    ShowHome()
                    GoHome()
                    Return False
                Else
                    bForcedAbsAcc = True
                End If

            ElseIf _dGPSacc > _dTargetAccuracy Then
                PlaySoundFile("PoorGPS.WAV")
                If GetConfigSetting("TOLWARNING") = "True" Then
                    If myPopup.askQuestion("Warning - Capture tolerance exceeded", "Continue,Cancel") = 2 Then
                        ' Cancel Function by restoring the menus back to original Screen
                        myMenu.Visible = True
                        ShowHome()
                        GoHome()
                        Return False
                    End If

                End If
            Else
                PlaySoundFile("GoodGPS.WAV")
            End If

            ' AOL is False only for OccStn.
            If AOL Then ' In general always allowing the laser offset corrections as we move along the line to avoid problems
                ' with jumps in Orientation measurements by the laser which could cause false 90 deg triangulations
                ' Not a problem is 45deg triangulation for reflectors on tripod
                myMapView.HandleLaserOffset(dX, dY, dZ)
            End If

            sGeom = "POINT(" & dX.ToString("0.000") & " " & dY.ToString("0.000") & " " & dZ.ToString("0.000") & ")"

            GPSRecordPPdata(dX, dY, dZ)

        Else
            PlaySoundFile("PoorGPS.WAV")
            ' sGeom stays empty here unless an override below sets it. Setting accuracy to 999.9
            ' makes SetSupplementryAttributes skip the supplementary values.
            _dGPSacc = 999.9 ' Special check for partial failure to get a good position
            _iFixType = 0
            ' In some procedures such as occupiied station capture zero geometry is allowed

            ' In that case we should be able to record the asset with a dummy geom (SetAttributes will force it to 0 rel to parent.
        End If


        ' ENSURE the CONDITIONS for DEFAULT AS BUILT RECORDING IS COVERED
        If _bAsBuiltMode Then
            ' We should never force the Parent Geom in As Built Mode
            sGeom = "ASAP"
        End If

        ' These geometry overrides run in order and the last one wins. As Built and map-only modes
        ' set ASAP, a pending duplicate geometry replaces that and is cleared so it is used once,
        ' and a forced absolute accuracy then empties whatever was chosen.
        If _bAlwaysRecordFromMap And sParentGeom = "" Then
            ' In this mode we never use a parent geom unless it is specifically coded in the FORM attributes that provide a position
            sGeom = "ASAP"
        End If

        If _sDuplicateGeom <> "" Then
            sGeom = _sDuplicateGeom
            _sDuplicateGeom = ""
        End If

        If bForcedAbsAcc Then sGeom = ""


        ' A record needs a device ID. The ID and PTNUM (default "1") form the FOID.
        sInit = GetConfigSetting("DEVICE")
        If sInit = "" Then
            myPopup.askQuestion("A Device ID must be specified", "OK")
            GoHome()
            Return False
        End If

        sPtNum = GetConfigSetting("PTNUM")
        If sPtNum = "" Then
            sPtNum = "1"
        End If

        sFOID = mkFOID(sInit, sPtNum)

        ' Attributes and the nav instruction are set before the feature is restored and shown for
        ' data entry.
        SetSupplementryAttributes()
        myMapView.SaveNavInstruction()
        sLLSchema = ""
        RestoreFeature(sClass, sGeom, sLLSchema)
        ShowDataEntry(True, sClass, sFOID, sGeom, sLLSchema)

        Return True

    End Function

    Private Sub RemoveDataEntryCancelOption()
        If GetConfigSetting("ALLOWINSPECTIONCANCEL") = "True" Then Return
        myMenu.mButton1.Visible = False
    End Sub

#End Region

    Private Sub GPS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub myMapView_eAddNewPoint(ByVal X As Double, ByVal y As Double) Handles myMapView.eAddNewPoint
        ' Install the ability to assign survey station - development only for now.

        Dim iC As Integer
        Dim oRnd As New Random
        MessageBox.Show("WHat the F")
        For iC = 0 To 99
            _myDataEngine.AddNewFeature(X + oRnd.NextDouble * 1000, y + oRnd.NextDouble * 1000)
        Next

        myMapView.FullRedraw()
        myMapView.SetClickMode(0)

    End Sub

    Private Sub myPopup_ePopupOption(ByVal sOption As String) Handles myPopup.ePopupOption
        myMenu_eMenuSelect(sOption)
    End Sub

    Private Sub LoadExistingFeatureAsPreview()
        Dim sGeom As String


        ' Take either a linear entity such as Covered line, Centerline, Pipeline or something else.
        sGeom = myDataEntry.GetCurrentGeom

        If sGeom = "" Then Return

        myMapView.SetPreviewGeom(sGeom)

    End Sub

    Private Sub myDataEntry_eAddAddtionalDataEntryButton(ByVal bVis As Boolean, ByVal iBtn As Integer, ByVal sText As String, ByVal sCmd As String) Handles myDataEntry.eAddAddtionalDataEntryButton


        If bVis Then
            ' Data entry button 2 maps to mButton3 and button 3 to mButton5. Other numbers are
            ' ignored.
            If iBtn = 2 Then
                myMenu.mButton3.ManualConfigure(99, 2, sText, sCmd)
            End If
            If iBtn = 3 Then
                myMenu.mButton5.ManualConfigure(99, 3, sText, sCmd)
            End If
        Else
            If iBtn = 2 Then
                myMenu.mButton3.Visible = False
            End If
            If iBtn = 3 Then
                myMenu.mButton5.Visible = False
            End If
        End If

    End Sub

    Private Sub myDataEntry_eImmedieteSave() Handles myDataEntry.eImmedieteSave

        pauseForSecs(2)
        myMenu_eMenuSelect("DataEntrySave")

    End Sub

    Private Sub myDataEntry_eDigitizeNow(ByVal sGeomtype As String, ByVal sClass As String, ByVal sFOID As String) Handles myDataEntry.eDigitizeNow


        If Not isSplitView() Then
            myDataView.Visible = False
            myDataEntry.Visible = False
            ShowMapView(True)
        End If
        myMapView.SetRecordingFeatureInfo(sClass, sFOID)

        ' Only Control Point turns on background snapping. Types other than Point, Linear and Area
        ' leave the click mode unchanged but still mark the map as digitising.
        If sGeomtype = "Point" Then
            If sClass = "Control Point" Then
                myMapView.SetBackgroundSnap(True)
            Else
                myMapView.SetBackgroundSnap(False)
            End If
            myMenu.LoadMenu("DigitisePoint")
            myMapView.SetClickMode(11)

        ElseIf sGeomtype = "Linear" Then
            LoadExistingFeatureAsPreview()
            myMenu.LoadMenu("AutoRecord")
            myMapView.SetClickMode(12)

        ElseIf sGeomtype = "Area" Then
            LoadExistingFeatureAsPreview()
            myMenu.LoadMenu("AutoRecord")
            myMapView.SetClickMode(12)

        End If

        If GetConfigSetting("MAINTAINCONNECTIVITY") = "True" Then
            _bGeomChange = True
        End If

        _bMapIsDigitising = True

    End Sub

    Private Sub lnkOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Function QuickSIP(ByVal sPrompt As String, ByVal sDefault As String, ByVal sMethod As String) As String


        pauseForSecs(0.1)
        myDataEntry.Top = 0
        myDataEntry.Left = 0
        myDataEntry.Width = myMenu.Width
        myDataEntry.Height = myMenu.GetLastRowPos - 2

        myDataEntry.BringToFront()
        myDataEntry.Visible = True

        myDataEntry.BringToFront()

        QuickSIP = myDataEntry.QuickSIP(sPrompt, sDefault, sMethod)

        myDataEntry.Visible = False

        ' Cancelling returns the default, so callers keep the existing text.
        If QuickSIP = "*CANCEL*" Then
            QuickSIP = sDefault
        End If


    End Function

    Private Sub lnkCompany_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkCompany.Click
        lnkCompany.Text = QuickSIP("Company Name", lnkCompany.Text, "")
    End Sub

    Private Sub lnkName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkName.Click
        lnkName.Text = QuickSIP("User Name", lnkName.Text, "")
    End Sub

    Private Sub lnkPin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkPin.Click
        Dim sPIN As String

        sPIN = QuickSIP("4 digit PIN", "", "FieldType:""Numeric"",FieldLength:""4""")


        ' A wrong PIN does nothing. User and company are saved only on a match, before
        ' RunPostLogin.
        If sPIN = GeneratePIN(lnkCompany.Text, lnkName.Text) Then
            panelLogin.Visible = False
            pauseForSecs(0.1)
            SetConfigSetting("USERNAME", lnkName.Text)
            SetConfigSetting("COMPANY", lnkCompany.Text)
            RunPostLogin()
        End If

    End Sub




    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim sCMD As String


        If MessageBox.Show("camera", GetAppName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
            StartNewApp(getAppPath() & "\myCamera.bat", "", False, False, False)
        ElseIf MessageBox.Show("shutdown", GetAppName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
            StartNewApp("\Windows\awcpwrcd.exe", "ONDOWN", False, False, False)
        ElseIf MessageBox.Show("Simulate Err Opening", "NMEA ERR", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
            NMEA_eNMEAonLaser("$ERR,OPENING")
        Else
            sCMD = GetCurrentJobHeaderEntry("EXASCIIFORM").ToUpper
            If sCMD <> "" Then
                NMEA_eNMEAonLaser("$" & sCMD & ",125." & DateTime.Now.Second.ToString("00"))
                Return
            End If
            ' Default trial look for current file headers (sc)
            If MessageBox.Show("Laser 12.5m at 45deg", "Laser", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                NMEA_eNewLaser(45, 90, 12.5)


            ElseIf MessageBox.Show("Laser 25m at 90deg", "Laser", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                NMEA_eNewLaser(90, 90, 25)


            ElseIf MessageBox.Show("RD8k", "Laser", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                NMEA_eNMEAonLaser("$RD8K,1,2,3,4,5,6,7,0.8,9,10,11,12,13,15")
            ElseIf MessageBox.Show("Inc", "Laser", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                NMEA_eNMEAonLaser("$PTNLC, VA,10.1,M*23")

            ElseIf MessageBox.Show("Brg", "Laser", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                NMEA_eNMEAonLaser("$PTNLC, BG,45.1,M*23")

            ElseIf MessageBox.Show("Hgt", "Laser", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                NMEA_eNMEAonLaser("$PTNLC, HT,1.23,M*23")


            ElseIf MessageBox.Show("Check For Messages", "ComsTest", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                CheckServerForMessages()

            End If
        End If

    End Sub

    Private Sub NMEA_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NMEA.Click


    End Sub

    Private Sub NMEA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ErrOpeningNMEAGPSPort()
        Dim iAns As Integer


        iAns = myPopup.askQuestion(GetAppName() & " was unable to open the NMEA GPS Port. Application will not operate correctly until device is reset.", "Reset now,Ignore")
        If iAns = 1 Then
            ExitToFrontScreen(False, True)
        End If


    End Sub

    Private Sub NMEA_eNMEAonLaser(ByVal sNMEA As String) Handles NMEA.eNMEAonLaser


        Dim iPos As Integer
        Dim iTyp As Integer
        Dim sClass As String
        Dim sFormFile As String

        ' Invoke any laser input into the current dataentry screen as applicable
        ' NMEA code contains a multitude of mini events other than just to set lasers

        If sNMEA.StartsWith("$ERR") Then

            ' An $ERR sentence without OPENING is ignored.
            If sNMEA.Contains("OPENING") Then
                ErrOpeningNMEAGPSPort()
                Return
            End If

        Else
            PlaySoundFile("Laser.WAV")

            ' While recording with laser height fields, the sentence only goes to data entry.
            ' Otherwise it can also start a record.
            If _bInRecordingProcess And myDataEntry.AnyLaserHeights() Then
                ' _bInRecordingProcess Shows the system is in the middle of doing something - i.e. Recording a LPI.
                myDataEntry.SetNewNMEA(sNMEA, True) ' Assign as a TLS or laser input to first suitable dataentry parameger
            Else
                ' Else _bInRecordingProcess False - means not doing anything and in the main database maintenance mode.
                myDataEntry.SetNewNMEA(sNMEA, False)

                ' As a further trial to set Entity Dla, Dlo etc.
                iPos = sNMEA.IndexOf("$")
                ' The class name is the text between the first $ and the first comma, e.g.
                ' "$RD8K,1,2" gives "RD8K". A matching form file records that class; otherwise
                ' MapRecord runs.
                iTyp = sNMEA.IndexOf(",")


                If iPos >= 0 And iTyp > 0 Then
                    If sNMEA.Contains("RD8K") Then
                        ' Set so that we start a new port after being unable to connect
                        _bRecyclePorts = True
                    End If
                    iPos += 1
                    sClass = sNMEA.Substring(iPos, iTyp - iPos)
                    sFormFile = GetFormFilePath(sClass)
                    If File.Exists(sFormFile) Then
                        myMenu.DoFunction("DoRecord " & sClass)
                        Return
                    End If
                End If

                myMenu.DoFunction("MapRecord")

            End If

        End If
    End Sub

End Class
