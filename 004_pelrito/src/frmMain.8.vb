' Main-form routines for the map view's rapid click mode, a phone-signal LED, a sync-finish watch
' on Timer1, handing the current feature to an external PDF viewer, quick switching between forms
' that share a feature, and the drive-lines layout. Temp-folder files pass data to and from other
' programs, and the menu, map view and timers are shared form state.
Imports Microsoft.VisualBasic
Imports System.Math

Imports Microsoft.WindowsMobile.Status
Imports System.Runtime.InteropServices
Imports System.Reflection.Assembly

Imports pelrito.pelritoUtils
Imports pelrito.pelritoUtilsMobile

Imports pelrito.pelritoDataEngine

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub ToggleRapidMode()

        ' The Map View menu is loaded first so that mButton2's caption belongs to that menu when
        ' it is set.
        Me.myMenu.LoadMenu("Map View")

        ' Mode 100 turns into 0, and any other mode turns into 100.
        If Me.myMapView.GetClickMode = 100 Then
            Me.myMapView.SetClickMode(0)
            Me.myMenu.mButton2.lblCaption.Text = "Rapid:Off"
        Else
            Me.myMapView.SetClickMode(100)
            Me.myMenu.mButton2.lblCaption.Text = "Rapid:On"
        End If

    End Sub

    Private Sub ChangeOccurred(ByVal sender As System.Object, ByVal e As Microsoft.WindowsMobile.Status.ChangeEventArgs)

    End Sub

    Private Sub UpdateConnectivityStatus()

        Dim sSignalQuality As String = ""
        Dim iSignalStrength As Integer = 0

        Dim clr As System.Drawing.Color

        ' On a PC the quality stays empty, so the LED stays black.
        If Not isPC() Then
            GetPhoneStatus(sSignalQuality, iSignalStrength)
        End If

        clr = System.Drawing.Color.Black
        ' Only "Poor" or "None" turn the LED red.
        If (sSignalQuality = "Poor" Or sSignalQuality = "None") Then
            clr = System.Drawing.Color.Red
        End If

        Me.myMenu.SetPhoneLED(clr)

    End Sub

    Private Sub StartFinishWatch()

        ' The old marker is deleted first so that a leftover file from an earlier sync is not read
        ' as a new finish.
        pelritoUtils.DeleteFile(pelritoUtils.GetTempFolder() & "\SyncFinished.mrk")
        ' The function code is set before Timer1 is enabled, so the first one-second tick already
        ' sees it.
        Me._iTimerFunction = 9
        Me.Timer1.Interval = 1000
        Me.Timer1.Enabled = True

    End Sub

    Private Sub SwitchToPDF()

        Dim sPDFviewerPath As String = getAppPath() & "\pelritoPDFviewer.exe"

        Dim bNewForm As Boolean = False
        Dim sFOID As String = ""
        Dim sCLASS As String = ""
        Dim sGUID As String = ""
        Dim sJSON As String = ""

        ' The arguments are filled by reference. The JSON's TASK field names the PDF folder, and
        ' if it is empty the class name is used, e.g. "PDFStore\Pole".
        Me.myDataEntry.GetUpdatedDataGrid(bNewForm, sCLASS, sFOID, sGUID, sJSON, True)

        Dim sFeatureName As String = pelritoUtils.ExtractJSONfield("TASK", sJSON)

        If sFeatureName = "" Then
            sFeatureName = sCLASS
        End If

        'PDF Viewer looks for instructions for which folder to show in a temp file
        Dim sPDFfolder As String = pelritoUtils.GetMyDaldarixFolder & "\PDFStore\" & sFeatureName

        If Not System.IO.Directory.Exists(sPDFfolder) Then
            MessageBox.Show("No PDF Folder For Feature:" & sFeatureName & Environment.NewLine & sPDFfolder)
            Exit Sub
        End If

        pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder & "\PDFinstruction.txt", sPDFfolder)

        'PDF Viewer writes a temp file on exit that Master can read , the below does this first to ensure not using an old file
        pelritoUtils.DeleteFile(pelritoUtils.GetTempFolder & "\PDFread.txt")

        pelritoUtils.StartNewApp(sPDFviewerPath, "", True, False, False)

        ' timerPDFopened starts only after the launch, and the early exit above leaves it off.
        Me.timerPDFopened.Enabled = True

    End Sub

    Private Sub ShowQuickSwap()

        ' "View PDF" is always the first entry. Each entry ends in a comma, so " CLASS," finds a
        ' class already added, and two "Pole" features give one "Switch to Pole".
        Dim sNames As String = "View PDF,"

        For Each entry In Me._myDataEngine.pelritoFeatureList
            If Not sNames.Contains(" " & entry.sCLASS & ",") Then
                sNames = sNames & "Switch to " & entry.sCLASS & ","
            End If
        Next

        ' This removes the trailing comma.
        sNames = sNames.Trim(","c)

        'Populate the popup menu
        Me.myPopup.Tag = "QuickSwap"
        myPopup.popupMenu(sNames, Me.myMenu.GetLastRowPos - 2)

    End Sub

    Private Sub QuickSwitchForm(ByVal sNewForm As String)

        Dim bAborted As Boolean = False

        Dim sCurFOID As String = Me.myDataEntry.getCurrentFoid

        ' A trailing "-xx" suffix is removed ("123-01" becomes "123"). The FOID must be at least
        ' three characters long.
        If sCurFOID.Substring(sCurFOID.Length - 3, 1) = "-" Then
            sCurFOID = sCurFOID.Substring(0, sCurFOID.Length - 3)
        End If

        Dim pelritoFT As pelritoDataEngine.pelritoFeature = Nothing
        For Each entry In _myDataEngine.pelritoFeatureList
            ' The target form must share the base FOID or be one of its "-" children, and the
            ' first match wins.
            If entry.sCLASS = sNewForm AndAlso (entry.sFOID = sCurFOID Or entry.sFOID.StartsWith(sCurFOID & "-")) Then
                pelritoFT = entry
                Exit For
            End If
        Next

        If pelritoFT Is Nothing Then
            MessageBox.Show("No Instance of Form:" & sNewForm)
            Exit Sub
        End If

        ' Switching stops if the current entry cannot be finished.
        If Not Me.FinishDataEntry(True, bAborted) Then
            Exit Sub
        End If

        pelritoUtils.PlaySoundFile("Store.WAV")

        Me.ShowDataEdit(pelritoFT)

    End Sub

    Private Sub InitDriveLines(ByVal bInit As Boolean)

        If bInit Then

            Me.mDriveLines.Top = 0
            Me.mDriveLines.Height = Me.myMenu.Height
            Me.mDriveLines.Left = 0
            Me.mDriveLines.Width = Me.myMenu.Width
            Me.mDriveLines.BringToFront()

            ' The map is moved right of the menu and narrowed, leaving 122 pixels free at the
            ' right edge.
            Me.myMapView.Left = Me.myMenu.Width + 2
            Me.myMapView.Width = Me.Width - Me.myMapView.Left - 122

            Me.myMapView.FullMapRedraw(False)

            Me.mDriveLines.LoadJob(pelritoDataEngine.GetCurrentJob)

        Else
            ' This restores the normal map view and clears the single drawable feature.
            Me.ShowMapView(True)
            Me.myMapView.SetSingleDrawableFeature("", False)
        End If

    End Sub

End Class
