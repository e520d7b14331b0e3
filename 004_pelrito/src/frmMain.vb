' Declares the main form's designer-created controls and timers as WithEvents fields, along with
' the private state that the rest of this partial class reads and writes. Dispose releases the
' designer's component container only when called with disposing True, and then always passes
' control to the base Form. Only three Boolean flags (set to True) and one engine object (created
' at construction) have initialisers, so every other field starts at its type's default value.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' WithEvents lets handler methods elsewhere in the partial class attach through Handles
    ''' clauses, and assigning a different instance to the field moves those handlers to the new
    ''' object.
    ''' </summary>
    Friend WithEvents myMenu As pelrito.mMenu
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents myDataView As mDataView
    Friend WithEvents myDataEntry As mDataEntry
    Friend WithEvents myPopup As pelrito.mPopup
    Friend WithEvents myMapView As pelrito.mMapView
    Friend WithEvents myJobManager As pelrito.mJobManager
    ''' <summary>
    ''' This holds the components that need disposal. It is the only field Dispose releases
    ''' explicitly, and it can be Nothing, which is why Dispose checks it first.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Friend WithEvents panelLogin As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lnkPin As System.Windows.Forms.LinkLabel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lnkName As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkCompany As System.Windows.Forms.LinkLabel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents NMEA As pelrito.NmeaGPS
    Friend WithEvents picAlert As System.Windows.Forms.PictureBox
    Friend WithEvents lblWait As System.Windows.Forms.Label
    Friend WithEvents pictureBackground As System.Windows.Forms.PictureBox
    Friend WithEvents panelLock As System.Windows.Forms.Panel
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblPopUp As System.Windows.Forms.Label
    Friend WithEvents TimerRemovePopup As System.Windows.Forms.Timer
    Friend WithEvents PanelXYZ As System.Windows.Forms.Panel
    Friend WithEvents LblZ As System.Windows.Forms.Label
    Friend WithEvents LblY As System.Windows.Forms.Label
    Friend WithEvents lblX As System.Windows.Forms.Label
    Friend WithEvents btnCopy As System.Windows.Forms.Button
    Friend WithEvents timerPDFopened As System.Windows.Forms.Timer
    Friend WithEvents PanelPPcapture As System.Windows.Forms.Panel
    Friend WithEvents lblPPTimeRemain As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents panelAveraging As System.Windows.Forms.Panel
    Friend WithEvents btnAveragingCancel As System.Windows.Forms.Button
    Friend WithEvents lblAvCount As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents lblAvTargetAcc As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents lblAvAcc As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents lblAvSpread As System.Windows.Forms.Label
    Friend WithEvents panelBigXYZ As System.Windows.Forms.Panel
    Friend WithEvents lblBigZ As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents lblBigAh As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents btnReconnect As System.Windows.Forms.Button
    Friend WithEvents lblBigN As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents lblBigE As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents lblBigFix As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents btnCloseBig As System.Windows.Forms.Button
    Friend WithEvents lblBigAcc As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents mDriveLines As pelrito.mDriveLines

    ''' <summary>
    ''' Marked as non-user code so the debugger steps over it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is True on an explicit Dispose call and False when called from the finalizer,
        ' where other managed objects must not be touched.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base Form call runs in both cases, so the form's own resources and child controls
        ' are released whatever the value of disposing.
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Member Variables"

    Private _bFirstTime As Boolean = True

    ''' <summary>
    ''' As a field initialiser, this runs when the form is constructed, so the engine exists before
    ''' the constructor body and any later code use it.
    ''' </summary>
    Private _myDataEngine As New pelritoDataEngine
    Private _bRecordFromMap As Boolean
    Private _bAsBuiltMode As Boolean
    Private _bEditedFromMainMenu As Boolean
    Private _bEditedFromMap As Boolean

    ''' <summary>
    ''' Declared without New, so this stays Nothing until something in the class assigns it.
    ''' </summary>
    Private _myTracker As pelritoTracker.Tracker

    Private _bSendNext As Boolean
    ''' <summary>
    ''' A DateTime field starts at DateTime.MinValue, so Now minus this value is very large until it
    ''' is first set.
    ''' </summary>
    Private _dtLastTrackTime As DateTime
    Private _iTrackingInterval As Integer
    Private _bUseNMEAgps As Boolean
    Private _bInRecordingProcess As Boolean
    ''' <summary>
    ''' Like the tracker field, this starts as Nothing and must be assigned before any member is
    ''' called on it.
    ''' </summary>
    Private GPStsip As ProGPS

    ''' <summary>
    ''' Doubles start at 0, so a value of 0 here cannot be told apart from one that was never
    ''' written.
    ''' </summary>
    Private _dAH As Double
    Private _dGPSacc As Double

    Private _iFixType As Integer
    Private _bRecyclePorts As Boolean


    Private _bRecordSSF As Boolean
    Private _bAlwaysRecordFromMap As Boolean
    Private _bRapidRecordFromMap As Boolean

    Private _fSourceLinearFeature As pelritoDataEngine.pelritoFeature
    ''' <summary>
    ''' Starts True, unlike most flags in this class, which start False.
    ''' </summary>
    Private _bFirstGPS As Boolean = True
    Private _bCurrentlyinTol As Boolean
    Private _dTargetAccuracy As Double
    Private _dAbsoluteAccuracy As Double

    Private _iPlayGPSSound As Integer
    Private _bUseLaserAsAttributes As Boolean
    Private _bShowMessagesIconOnNextGPS As Boolean
    Private _bCheckForDelayedGPS As Boolean
    Private _sDuplicateGeom As String


    Private _iTimerFunction As Integer
    Private _bManagedGPRS As Boolean
    Private _iSendNMEAToBT As Integer

    Private _sBackupCard As String

    Private _bLoggingAllGPS As Boolean
    Private _bNoInitialGeom As Boolean
    Private _sOriginalGEOMBeforeMove As String

    Private _bGeomChange As Boolean

    ''' <summary>
    ''' Also starts True, while the other mode flags default to False.
    ''' </summary>
    Private _bFirstTimeMapView As Boolean = True

    Private _iAveragingCnt As Integer
    Private _bAvCaptureCancel As Boolean
    Private _bNewPosForAveraging As Boolean

    Private _bDisplayBIG As Boolean

    Private _bCreateSecondaryFeatures As Boolean
    Private _bLiveFeed As Boolean
    Private _bLiveSync As Boolean


    Private _sInsertingPointInString As String
    Private _bMapIsDigitising As Boolean

#Region "Delayed Logging"

    ''' <summary>
    ''' Like the other DateTime field, this starts at DateTime.MinValue until first assigned, so any
    ''' interval measured from it is very large at first.
    ''' </summary>
    Private _dtLastLiveSyncRequest As DateTime

#End Region


#End Region

End Class
