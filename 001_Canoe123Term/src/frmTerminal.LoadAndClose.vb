Imports Timer = System.Windows.Forms.Timer
Imports System.ComponentModel

Partial Public Class frmTerminal
    Inherits System.Windows.Forms.Form

    Public WithEvents gridOnCourse As C1.Win.C1FlexGrid.C1FlexGrid
    Public WithEvents gridControl As C1.Win.C1FlexGrid.C1FlexGrid

  Private Sub frmTerminal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim vVersion As String
    Dim vSplitVersion() As String

    'the Applicationversion
    vVersion = Application.ProductVersion
    'split it to get build and revision
    '1 - CANOE123
    '2 - Terminal version
    '3 - Build version
    '4 - Revision version
    vSplitVersion = vVersion.Split("."c)

    ' Only the first three version parts are shown and the revision is left out; ProductVersion
    ' must have at least three dot-separated parts or this line throws.
    Me.Text = "Canoe123 Terminal           V" & vSplitVersion(0) & "." & vSplitVersion(1) & "." & vSplitVersion(2) & "                     (c) SYBELIO"

    ' Restores the client size saved when the operator last confirmed quitting.
    ClientSize = My.Settings.FormSize 'So you don't have to maximise the screen again

    'Icons voor race!
    ClockBitMap = New Bitmap(My.Resources.icoClock.ToBitmap, 16, 16)

    'ZET het grapje in het midden
    SplitContainer.Dock = DockStyle.Fill
    panelSettings.Visible = False

    'ADAPTERS
    ' see sub ApplySettings
    cmbNetworkAdapter.Items.Add("(default)")
    ' Every address this host resolves to, IPv4 and IPv6 alike, is listed after "(default)", so
    ' "(default)" always stays at index 0. The list has to be filled before ApplySettings runs
    ' below.
    Dim tHostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
    Dim ipAddress As System.Net.IPAddress
    For Each ipAddress In tHostEntry.AddressList
      cmbNetworkAdapter.Items.Add(ipAddress.ToString)
    Next
    'Instellingen voor netwerk
    ApplySettings()

    '************************************************************************
    'this was in the old decode prog....
    mScheduledRaces = New Hashtable()
    ResultRows = New Hashtable()
    ResultInfos = New Hashtable()
    OfficialTime = New sybelio.RaceTime

    '********************************************
    ' Plaats van de splitter zetten
    SplitContainer.SplitterDistance = My.Settings.SplitterPosition
    ' Runs last, after the settings are applied, so the system mode it reads is current.
    ShowStatusbar()
  End Sub

  ''' <summary>
  ''' Layout is saved and sockets are closed only when the operator confirms with Yes.
  ''' </summary>
  Private Sub frmTerminal_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    'window positions
    If MessageBox.Show("Quit Canoe123 Terminal", _
                       "Quit", MessageBoxButtons.YesNo, _
                       MessageBoxIcon.Question, _
                       MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
      My.Settings.FormSize = ClientSize
      My.Settings.SplitterPosition = SplitContainer.SplitterDistance
      ' Either socket may still be Nothing if no connection was ever opened, hence the checks.
      If mRXSocket IsNot Nothing Then mRXSocket.Close()
      If mTXSocket IsNot Nothing Then mTXSocket.Close()
    Else
      ' Answering No cancels the close, so the form stays open and nothing is saved.
      e.Cancel = True
    End If
  End Sub


  ''' <summary>
  ''' Any exception here is logged and not rethrown, so a failing status check cannot break form
  ''' loading.
  ''' </summary>
  Friend Sub ShowStatusbar()
    Dim sMode As String 'Systemmode (Backup or main)
    Try
      'Network
      If My.Computer.Network.IsAvailable Then
        ' Network is available, show status
        statusNetwork.Text = "Network available"
        statusNetwork.Image = My.Resources.DRIVENET
      Else
        statusNetwork.Text = "No Network connected"
        statusNetwork.Image = My.Resources.DRIVEDSC
      End If
      'Systemmode
      sMode = My.Settings.SystemMode
      ' SystemMode is stored as the enum name text. A value matching neither Main nor Backup
      ' leaves the current image unchanged.
      If sMode = SystemModes.Main.ToString Then
        statusSystem.Image = My.Resources.picMain
      ElseIf sMode = SystemModes.Backup.ToString Then
        statusSystem.Image = My.Resources.picBackup
      End If
    Catch ex As Exception
      LogError("ShowStatusbar", ex)
    End Try
  End Sub

End Class
