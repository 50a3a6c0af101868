' Holds the terminal's settings panel and its network link. The settings panel loads the saved
' settings into checkboxes, and closing it writes them back. ApplySettings then reshapes the
' layout and rebuilds the sockets. The sockets are either one TCP client that both receives and
' sends, or a UDP receiver paired with a UDP transmitter whose ports depend on the main or backup
' mode. Incoming text passes through RXDataFromSocket, which drops an exact repeat of the previous
' message and hands the rest to DataInput on the UI thread. The status-bar mode labels switch mode
' and re-run ApplySettings.
Imports System.Data.OleDb
Imports C1.Win.C1FlexGrid
Imports sybelio

Partial Public Class frmTerminal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Port numbers come in main and backup pairs. The VIEWER ports are where data is received (the
    ''' UDP listen port, or the TCP remote port), and the TERMINAL ports are where UDP output is
    ''' sent.
    ''' </summary>
    Public Const VIEWER_MAIN As Integer = 27333
    Public Const TERMINAL_MAIN As Integer = 27334
    Public Const VIEWER_BACKUP As Integer = 27335
    Public Const TERMINAL_BACKUP As Integer = 27336

    ''' <summary>
    ''' Holds the last payload passed on, so that a message identical to the one just before it is
    ''' ignored.
    ''' </summary>
    Private LastDataRX As String

    ''' <summary>
    ''' Both mode labels share this handler, and the sender decides the target mode. Settings are
    ''' written and reapplied only when the mode actually changes, so clicking the current mode just
    ''' redraws the status bar.
    ''' </summary>
    Private Sub statusSystemMain_Click(sender As Object, e As EventArgs) Handles statusSystemBackup.Click, statusSystemMain.Click
        Dim bChanged As Boolean
        Dim sOldMode As String
        Dim bRestart As Boolean
        Try
            sOldMode = My.Settings.SystemMode
            bChanged = False
            bRestart = False
            If sender Is statusSystemMain And Not My.Settings.SystemMode = SystemModes.Main.ToString() Then
                My.Settings.SystemMode = SystemModes.Main.ToString()
                ApplySettings()
            End If
            If sender Is statusSystemBackup And Not My.Settings.SystemMode = SystemModes.Backup.ToString() Then
                My.Settings.SystemMode = SystemModes.Backup.ToString()
                ApplySettings()
            End If
            ShowStatusbar()
        Catch ex As Exception
            LogError("statusSystemBackup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the saved settings into the checkboxes and shows the panel over the whole form in
    ''' place of the main split container. Nothing is saved until btnCloseSettings runs.
    ''' </summary>
    Private Sub toolSettings_Click(sender As Object, e As EventArgs) Handles toolSettings.Click
        Try
            optPenaltiesOnCourse.Checked = My.Settings.AllowPenaltiesOnCourse
            optPenaltyControl.Checked = My.Settings.AllowPenaltyControl
            optPenaltyEditing.Checked = My.Settings.AllowPenaltyEditing
            optTimingControls.Checked = My.Settings.AllowTimingControls
            optImpulseHistory.Checked = My.Settings.AllowImpulseHistory
            optComSpecifc.Checked = My.Settings.SpecificConnection
            panelSettings.Dock = DockStyle.Fill
            panelSettings.Visible = True
            SplitContainer.Visible = False
        Catch ex As Exception
            LogError("toolSetting", ex)
        End Try
    End Sub

    ''' <summary>
    ''' There is no cancel path: every checkbox is written back, and ApplySettings runs before the
    ''' panel is hidden, so the layout and sockets already match the new values when the main view
    ''' returns.
    ''' </summary>
    Private Sub btnCloseSettings_Click(sender As Object, e As EventArgs) Handles btnCloseSettings.Click
        Try
            My.Settings.AllowPenaltiesOnCourse = optPenaltiesOnCourse.Checked
            My.Settings.AllowPenaltyControl = optPenaltyControl.Checked
            My.Settings.AllowPenaltyEditing = optPenaltyEditing.Checked
            My.Settings.AllowTimingControls = optTimingControls.Checked
            My.Settings.AllowImpulseHistory = optImpulseHistory.Checked
            My.Settings.SpecificConnection = optComSpecifc.Checked
            ApplySettings()
            panelSettings.Visible = False
            SplitContainer.Visible = True
        Catch ex As Exception
            LogError("btnCloseSettings", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called after any settings change. Layout is adjusted first, then the sockets are rebuilt. An
    ''' exception is only logged, so a failure partway through keeps the steps already done, for
    ''' example the old sockets closed without new ones open.
    ''' </summary>
    Public Sub ApplySettings()
        Dim sAdapter As String
        Dim sHost As String
        Try
            ' The lower pane disappears only when both penalty control and impulse history are
            ' off. Otherwise the inner splitter shows each half according to its own flag.
            If Not My.Settings.AllowImpulseHistory And Not My.Settings.AllowPenaltyControl Then
                SplitContainer.Panel2Collapsed = True
            Else
                SplitContainer.Panel2Collapsed = False
                If My.Settings.AllowPenaltyControl Then
                    SplitContainer1.Panel1Collapsed = False
                Else
                    SplitContainer1.Panel1Collapsed = True
                End If
                If My.Settings.AllowImpulseHistory Then
                    SplitContainer1.Panel2Collapsed = False
                Else
                    SplitContainer1.Panel2Collapsed = True
                End If
            End If

            gridOnCourse.Cols("START").Visible = My.Settings.AllowTimingControls
            gridOnCourse.Cols("SPLIT1").Visible = My.Settings.AllowTimingControls
            gridOnCourse.Cols("SPLIT2").Visible = My.Settings.AllowTimingControls
            gridOnCourse.Cols("FINISH").Visible = My.Settings.AllowTimingControls
            toolLabelAddBib.Visible = My.Settings.AllowTimingControls
            toolAddBib.Visible = My.Settings.AllowTimingControls
            toolSeparator1.Visible = My.Settings.AllowTimingControls
            ' The separator and the recover-impulse button need both timing controls and impulse
            ' history enabled.
            toolSeparator2.Visible = My.Settings.AllowTimingControls And My.Settings.AllowImpulseHistory
            toolSeparator3.Visible = My.Settings.AllowTimingControls
            toolRaceRecoverImpulse.Visible = My.Settings.AllowTimingControls And My.Settings.AllowImpulseHistory
            toolRaceDelete.Visible = My.Settings.AllowTimingControls
            toolRaceDeleteImpulse.Visible = My.Settings.AllowTimingControls
            toolBtnOut.Visible = My.Settings.AllowTimingControls

            ' The old sockets are closed before new ones are created. In TCP mode both fields
            ' refer to the same object, so Close is called on it twice.
            If mRXSocket IsNot Nothing Then mRXSocket.Close()
            If mTXSocket IsNot Nothing Then mTXSocket.Close()

            sAdapter = "localhost"
            ' An empty adapter, or one whose text begins with "(", falls back to localhost.
            ' AndAlso keeps Substring from running on an empty string.
            If My.Settings.LocalAdapter <> "" AndAlso My.Settings.LocalAdapter.Substring(0, 1) <> "(" Then
                sAdapter = My.Settings.LocalAdapter
            End If

            If My.Settings.SpecificConnection Then
                sHost = ""
                If My.Settings.SystemMode = SystemModes.Main.ToString() Then
                    sHost = My.Settings.Canoe123Main
                Else
                    sHost = My.Settings.Canoe123Backup
                End If
                ' The TCP client connects to the mode's host on VIEWER_MAIN in both modes, because
                ' only the host differs between main and backup.
                mRXSocket = New NorterenSocket(PortTypes.TCPClient, sAdapter, 0, sHost, VIEWER_MAIN, 16384, 0, "|")
                mRXSocket.InputDelegate = New NorterenSocket.DataInputDelegate(AddressOf RXDataFromSocket)
                mRXSocket.StreamEncoding = StreamEncodings.UTF8
                mRXSocket.Open()
                ' A single connection carries both directions, so sending goes through the receive
                ' socket.
                mTXSocket = mRXSocket
            Else
                If My.Settings.SystemMode = SystemModes.Main.ToString() Then
                    ' The UDP listen port follows the mode: VIEWER_MAIN for main, VIEWER_BACKUP
                    ' for backup.
                    mRXSocket = New NorterenSocket(PortTypes.UDPReceiver, sAdapter, VIEWER_MAIN, "", 0, 16384, 0, "|")
                Else
                    mRXSocket = New NorterenSocket(PortTypes.UDPReceiver, sAdapter, VIEWER_BACKUP, "", 0, 16384, 0, "|")
                End If
                mRXSocket.InputDelegate = New NorterenSocket.DataInputDelegate(AddressOf RXDataFromSocket)
                mRXSocket.StreamEncoding = StreamEncodings.UTF8
                mRXSocket.Open()
                If My.Settings.SystemMode = SystemModes.Main.ToString() Then
                    ' Outgoing UDP goes to the BroadcastAddress setting (by default the limited
                    ' broadcast address), so the timing computer's IP is not needed here.
                    mTXSocket = New NorterenSocket(PortTypes.UDPTransmitter, sAdapter, 0, My.Settings.BroadcastAddress, TERMINAL_MAIN, 0, 0, "|")
                Else
                    ' Backup mode sends to TERMINAL_BACKUP, so a backup terminal's output stays
                    ' separate from the main pair.
                    mTXSocket = New NorterenSocket(PortTypes.UDPTransmitter, sAdapter, 0, My.Settings.BroadcastAddress, TERMINAL_BACKUP, 0, 0, "|")
                End If
                mTXSocket.StreamEncoding = StreamEncodings.UTF8
                mTXSocket.Open()
            End If

            If My.Settings.AllowImpulseHistory Then ImpulsesDraw()
            mNrGates = -1
            gridImpulses.Refresh()
        Catch ex As Exception
            LogError("ApplySettings", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The socket calls this, possibly off the UI thread. Invoke is synchronous, so the caller
    ''' waits until DataInput has finished with the message.
    ''' </summary>
    Public Sub RXDataFromSocket(ByRef Sender As NorterenSocket, Data As String)
        Dim dlg As DataInputDelegate
        Try
            ' Only consecutive repeats are dropped. For example, "A", "A", "B", "A" passes "A",
            ' "B", "A" on.
            If Data = LastDataRX Then
                Exit Sub
            End If
            LastDataRX = Data
            dlg = New DataInputDelegate(AddressOf DataInput)
            If Me.InvokeRequired Then
                Me.Invoke(dlg, New Object() {Data})
            Else
                DataInput(Data)
            End If
        Catch ex As Exception
            LogError("RXDataFromSocket", ex)
        End Try
    End Sub

End Class
