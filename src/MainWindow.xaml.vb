' Drives a serial-port firmware updater window. The user picks a port, connects or disconnects by
' clicking the connect image, picks a firmware file that must be exactly &H80000 bytes long, and
' starts the upgrade. aqcStatus is shared between the handlers: it decides whether the connect
' image connects or disconnects, and which icons it shows. The public setters can be called from
' non-UI threads, such as serial receiving or timer callbacks, because each one re-invokes itself
' on the window's Dispatcher. Window_Loaded must run first, since it sets the shared mainWindow
' reference and creates the semaphore and the timeout timer.
Option Explicit On
Imports System.Timers
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32

Public Class MainWindow
    ''' <summary>
    ''' Shared handle to the single window, assigned in Window_Loaded; the setters read controls
    ''' through it, so it is Nothing until the window has loaded.
    ''' </summary>
    Public Shared mainWindow As MainWindow
    ''' <summary>
    ''' Result codes handed to ACKNAK_EventHandler; the timeout timer passes Code_TO.
    ''' </summary>
    Public Const Code_ACK As Integer = 0
    Public Const Code_NAK As Integer = 1
    Public Const Code_TO As Integer = 2

    ''' <summary>
    ''' Created in Window_Loaded with one free slot and a maximum of one, so at most one holder at a
    ''' time.
    ''' </summary>
    Public smpWriteCommEnable As Semaphore
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, not the UI thread.
    ''' </summary>
    Dim timeoutTimer As Timers.Timer
    Dim packetInTransmission As Integer
    Dim totalPackets As Integer
    Dim transmission_error As Integer

    Dim serialPortFound As Boolean = False

    ''' <summary>
    ''' Only empty counts as disconnected; every other value makes a click on the connect image
    ''' disconnect.
    ''' </summary>
    Public Enum enmAcqStatus
        empty = 0
        sync = 1
        wait = 2
        upgrading = 3
        upgTimedOut = 4
        inTest = &H37
    End Enum
    ''' <summary>
    ''' btnFWUpgrade_Click moves this from none to waitACKforAuth when an upgrade starts.
    ''' </summary>
    Public Enum enmUpgradeStatus
        none = 0
        waitACKforAuth = 1
        waitACKForTotalPacket = 2
        waitACKforPacket = 3
    End Enum

    Public aqcStatus As enmAcqStatus = enmAcqStatus.empty
    Public upgStatus As enmUpgradeStatus = enmUpgradeStatus.none
    Public prvStatus As enmUpgradeStatus = enmUpgradeStatus.none

    ''' <summary>
    ''' Replaced with a new loader on every upgrade click.
    ''' </summary>
    Public fwBundle As FirmwareLoader


    ''' <summary>
    ''' ReadPortNames must run before SerialPorts is enumerated, so the combo box is filled with the
    ''' current list.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim port As String

        mainWindow = Me

        Serial.ReadPortNames()
        For Each port In Serial.SerialPorts
            cmbPorts.Items.Add(port)
        Next

        smpWriteCommEnable = New Semaphore(1, 1)
        timeoutTimer = New Timers.Timer
        AddHandler timeoutTimer.Elapsed, AddressOf TimeOutWaitingACK
        timeoutTimer.Stop()
        serialPortFound = False

    End Sub

    ''' <summary>
    ''' The path comes from the label set by btnSelectFw_Click, and this button is only enabled
    ''' after a file passes the size check. If CreateFWPackets returns False, no status changes and
    ''' no message is shown.
    ''' </summary>
    Private Sub btnFWUpgrade_Click(sender As Object, e As RoutedEventArgs)
        Dim file As String

        file = lblSelectedFile.Content.ToString
        fwBundle = New FirmwareLoader(file)

        If fwBundle.CreateFWPackets() = True Then
            AquaCommPackets.SetStatus(AquaCommPackets.enmStatus.REQ_FW)
            aqcStatus = enmAcqStatus.upgrading
            upgStatus = enmUpgradeStatus.waitACKforAuth
        End If

    End Sub

    ''' <summary>
    ''' FileShare.ReadWrite lets a file that another process has open still be measured. Cancelling
    ''' the dialog leaves the label and buttons unchanged.
    ''' </summary>
    Private Sub btnSelectFw_Click(sender As Object, e As RoutedEventArgs)
        Dim fwFileName As String
        Dim fileBrowse As OpenFileDialog
        Dim fileStream As IO.FileStream

        fileBrowse = New OpenFileDialog

        fileBrowse.DefaultExt = ".bin"
        fileBrowse.Filter = "Files di firmware AquaGo | *.bin"
        If fileBrowse.ShowDialog Then
            fileStream = New IO.FileStream(fileBrowse.FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            ' For example, a 524288-byte (&H80000) file passes, but 524287 or 524289 bytes is
            ' rejected, leaving the previous selection in place.
            If fileStream.Length <> &H80000 Then
                fileStream.Close()
                MsgBox("Selected file is not a valid aquaGo firmware!", MsgBoxStyle.Critical, "ERROR!")
                Exit Sub
            End If
            fileStream.Close()
            fwFileName = fileBrowse.FileName
            lblSelectedFile.Content = fwFileName
            Me.SetbtnEnabled(True)
        End If

    End Sub

    ''' <summary>
    ''' Receives one of the Code_ constants; when called from the timeout it runs on the timer's
    ''' thread.
    ''' </summary>
    Public Sub ACKNAK_EventHandler(Code As Integer)

    End Sub

    ''' <summary>
    ''' Toggles the connection by state: empty connects, any other state disconnects.
    ''' </summary>
    Private Sub imgConnect_MouseUp(sender As Object, e As MouseButtonEventArgs)

        If aqcStatus = enmAcqStatus.empty Then

            ' A port must first be accepted through cmbPorts_SelectionChanged.
            If Serial.isSerialPortSet = False Then
                MsgBox("Select a serial port before!", MsgBoxStyle.Critical, "AquaUpdater")
                Exit Sub
            End If

            aqcStatus = enmAcqStatus.sync
            imgConnect.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Disconnect.png", UriKind.Relative))
            imgConnect.ToolTip = "Stop connection"

            AquaCommPackets.SetStatus(AquaCommPackets.enmStatus.CONNECTING)

            ' Port settings are applied before opening, and receiving starts only once the port is
            ' open. A port that cannot be opened, in use or gone, returns to the disconnected state.
            ' The port choice is locked while the port is open.
            Serial.CommPortSetup()
            Try
                Serial.OpenSerial()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "ERROR!")
                ' aqcStatus is already sync here, so this call takes the Else branch, which closes
                ' the port, restores icons and controls, and undoes the attempt.
                imgConnect_MouseUp(sender, e)
                Exit Sub
            End Try
            cmbPorts.IsEnabled = False
            Serial.StartReceivingAquaComm()
        Else
            ' Disconnecting also disables file selection and upgrade, so they must be re-enabled
            ' after the next connection.
            aqcStatus = enmAcqStatus.empty
            imgConnect.ToolTip = "Try to connect"
            imgConnect.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connect.png", UriKind.Relative))
            mainWindow.imgConnecting.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connecting_light_LL.png", UriKind.Relative))
            AquaCommPackets.SetStatus(AquaCommPackets.enmStatus.NONE)

            Serial.CloseSerial()
            cmbPorts.IsEnabled = True
            Me.Setbtnfile(False)
            Me.SetbtnEnabled(False)
        End If

    End Sub

    ''' <summary>
    ''' The hover icon follows the same state rule as the click handler.
    ''' </summary>
    Private Sub imgConnect_MouseEnter(sender As Object, e As MouseEventArgs)
        If aqcStatus = enmAcqStatus.empty Then
            imgConnect.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connect.png", UriKind.Relative))
        Else
            imgConnect.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Disconnect.png", UriKind.Relative))
        End If
    End Sub

    ''' <summary>
    ''' On leave, the _LL images are shown for the same two states.
    ''' </summary>
    Private Sub imgConnect_MouseLeave(sender As Object, e As MouseEventArgs)

        If aqcStatus = enmAcqStatus.empty Then
            imgConnect.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connect_LL.png", UriKind.Relative))
        Else
            imgConnect.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Disconnect_LL.png", UriKind.Relative))
        End If

    End Sub

    ''' <summary>
    ''' Elapsed handler; it forwards a timeout as Code_TO instead of an ACK or NAK.
    ''' </summary>
    Private Sub TimeOutWaitingACK()
        ACKNAK_EventHandler(Code_TO)
    End Sub

    Private Sub imgStopProg_MouseEnter(sender As Object, e As MouseEventArgs)
        imgStopProg.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Stop_HL.png", UriKind.Relative))
    End Sub

    Private Sub imgStopProg_MouseLeave(sender As Object, e As MouseEventArgs)
        imgStopProg.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Stop_LL.png", UriKind.Relative))

    End Sub

    ''' <summary>
    ''' Performs the same reset as the disconnect branch whatever the current state, then tells the
    ''' user the action was interrupted.
    ''' </summary>
    Private Sub imgStopProg_MouseUp(sender As Object, e As MouseButtonEventArgs)
        aqcStatus = enmAcqStatus.empty
        imgConnect.ToolTip = "Try to connect"
        imgConnect.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connect.png", UriKind.Relative))
        mainWindow.imgConnecting.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connecting_light_LL.png", UriKind.Relative))
        AquaCommPackets.SetStatus(AquaCommPackets.enmStatus.NONE)

        Serial.CloseSerial()
        cmbPorts.IsEnabled = True
        Me.Setbtnfile(False)
        Me.SetbtnEnabled(False)

        MsgBox("Firmware download interrupted" & vbCrLf & "Action progress interrupted by user", MsgBoxStyle.Information, "AquaUpdater")


    End Sub
    ''' <summary>
    ''' If called off the UI thread, the setter re-invokes itself synchronously through the
    ''' Dispatcher and returns, and the second call passes CheckAccess. A color of 1 shows the lit
    ''' image, 2 shows the dim one, and other values change nothing.
    ''' </summary>
    Public Delegate Sub SetConnectingLEDColorDelegate(ByVal color As Integer)
    Public Sub SetConnectingLEDColor(color As Integer)
        Dim mySetConnectingLED As SetConnectingLEDColorDelegate

        If Me.CheckAccess = False Then
                mySetConnectingLED = New SetConnectingLEDColorDelegate(AddressOf SetConnectingLEDColor)
                Me.Dispatcher.Invoke(mySetConnectingLED, color)
                Exit Sub
        End If

        ' The target is the first MainWindow in the application's window list, not Me.
        Dim appWindows = Windows.Application.Current.Windows.OfType(Of MainWindow)()

        Dim currentWindow = appWindows.FirstOrDefault()

        If color = 1 Then
            currentWindow.imgConnecting.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connecting_light.png", UriKind.Relative))
        ElseIf color = 2 Then
            currentWindow.imgConnecting.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connecting_light_LL.png", UriKind.Relative))
        End If

    End Sub

    Public Delegate Sub SetActionLEDColorDelegate(ByVal color As Integer)
    ''' <summary>
    ''' Same thread marshalling and 1/2 color rule as SetConnectingLEDColor, applied to
    ''' imgUploading.
    ''' </summary>
    Public Sub SetActionLEDColor(color As Integer)
        Dim mySetActionLED As SetActionLEDColorDelegate

        If Me.CheckAccess = False Then
            mySetActionLED = New SetActionLEDColorDelegate(AddressOf SetActionLEDColor)
            Me.Dispatcher.Invoke(mySetActionLED, color)
            Exit Sub
        End If

        Dim appWindows = Windows.Application.Current.Windows.OfType(Of MainWindow)()

        Dim currentWindow = appWindows.FirstOrDefault()

        If color = 1 Then
            currentWindow.imgUploading.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connecting_light.png", UriKind.Relative))
        ElseIf color = 2 Then
            currentWindow.imgUploading.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connecting_light_LL.png", UriKind.Relative))
        End If

    End Sub

    Public Delegate Sub SetPrgActionProgressDelegate(ByVal progress As Integer)
    ''' <summary>
    ''' Sets the bar and the label together, so for example 42 shows "42%"; no clamping is done
    ''' here.
    ''' </summary>
    Public Sub SetPrgActionProgress(progress As Integer)
        If Me.CheckAccess = False Then
            Dim mySetProgress As New SetPrgActionProgressDelegate(AddressOf SetPrgActionProgress)
            Me.Dispatcher.Invoke(mySetProgress, progress)
            Exit Sub
        End If
        mainWindow.prgActionProgress.Value = progress
        lblPercentValue.Content = progress.ToString & "%"
    End Sub

    Public Delegate Sub SetbtnFileEnabledDelegate(ByVal enabled As Boolean)
    ''' <summary>
    ''' Marshals to the UI thread like the other setters, then enables or disables the firmware file
    ''' button.
    ''' </summary>
    Public Sub Setbtnfile(enabled As Boolean)

        If Me.CheckAccess = False Then
            Dim mySetEnabled As New SetbtnFileEnabledDelegate(AddressOf Setbtnfile)
            Me.Dispatcher.Invoke(mySetEnabled, enabled)
            Exit Sub
        End If
        mainWindow.btnSelectFw.IsEnabled = enabled

    End Sub
    Public Delegate Sub SetbtnFWEnabledDelegate(ByVal enabled As Boolean)
    ''' <summary>
    ''' The upgrade button and the stop image are switched together, and the stop icon swaps between
    ''' its enabled and disabled pictures.
    ''' </summary>
    Public Sub SetbtnEnabled(enabled As Boolean)

        If Me.CheckAccess = False Then
            Dim mySetEnabled As New SetbtnFWEnabledDelegate(AddressOf SetbtnEnabled)
            Me.Dispatcher.Invoke(mySetEnabled, enabled)
            Exit Sub
        End If
        mainWindow.btnFWUpgrade.IsEnabled = enabled
        mainWindow.imgStopProg.IsEnabled = enabled
        If enabled = True Then
            mainWindow.imgStopProg.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Stop_LL.png", UriKind.Relative))
        Else
            mainWindow.imgStopProg.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Stop_Dis.png", UriKind.Relative))
        End If

    End Sub

    ''' <summary>
    ''' The connect image is enabled only if Serial accepted the selection; otherwise it is left as
    ''' it was.
    ''' </summary>
    Private Sub cmbPorts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Serial.SetSerialPort(cmbPorts.SelectedValue)

        If Serial.isSerialPortSet Then
            imgConnect.IsEnabled = True
            imgConnect.ToolTip = "Try to connect"
            imgConnect.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/AquaUpdater;component/Resources/Connect_LL.png", UriKind.Relative))
        End If

    End Sub

End Class
