' Declares the terminal window as a form class, with its panels, tool strips, status bar, timers,
' a grid and a schedule tree, plus the state it keeps: two socket objects, gate and split counts,
' a shared impulse list and race lookup tables. The constructor runs InitializeComponent, and
' Dispose frees the components container before handing off to the base form.
Imports sybelio
Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmTerminal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Container for components owned by the form. It can be Nothing, so Dispose checks it before
    ''' use.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handler methods attach to these controls with Handles clauses, and Friend
    ''' opens them to the rest of the assembly.
    ''' </summary>
    Friend WithEvents panelSettings As System.Windows.Forms.Panel
    Friend WithEvents labSettings As System.Windows.Forms.Label
    Friend WithEvents grpCommunication As System.Windows.Forms.GroupBox
    Friend WithEvents optComSpecifc As System.Windows.Forms.RadioButton
    Friend WithEvents optComBroadcast As System.Windows.Forms.RadioButton
    Friend WithEvents grpMode As System.Windows.Forms.GroupBox
    Friend WithEvents txtCanoe123Main As System.Windows.Forms.TextBox
    Friend WithEvents SplitContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents toolsRace As System.Windows.Forms.ToolStrip
    Friend WithEvents toolRaceDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents toolRaceRecoverImpulse As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents toolRaceDeleteImpulse As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolSettings As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCloseSettings As System.Windows.Forms.Button
    Friend WithEvents cmbNetworkAdapter As System.Windows.Forms.ComboBox
    Friend WithEvents labAdapter As System.Windows.Forms.Label
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusTime As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents timTimeout As System.Windows.Forms.Timer
    Friend WithEvents toolSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents toolBtnOut As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents toolOutDNS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolOutDNF As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolOutCAP As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents statusInfo As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents timImpulsesLocked As System.Windows.Forms.Timer
    Friend WithEvents toolRemoveFromCourse As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents statusSystem As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents statusSystemBackup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents statusSystemMain As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents statusNetwork As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtCanoe123Backup As System.Windows.Forms.TextBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents gridImpulses As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents treeSchedule As System.Windows.Forms.TreeView
    Friend WithEvents optPenaltiesOnCourse As System.Windows.Forms.CheckBox
    Friend WithEvents optImpulseHistory As System.Windows.Forms.CheckBox
    Friend WithEvents optPenaltyEditing As System.Windows.Forms.CheckBox
    Friend WithEvents optPenaltyControl As System.Windows.Forms.CheckBox
    Friend WithEvents optTimingControls As System.Windows.Forms.CheckBox
    Friend WithEvents toolLabelAddBib As System.Windows.Forms.ToolStripLabel
    Friend WithEvents toolAddBib As System.Windows.Forms.ToolStripTextBox

    ''' <summary>
    ''' Held for the form's lifetime. Dispose below does not release them, because it only disposes
    ''' components.
    ''' </summary>
    Private mRXSocket As NorterenSocket
    Private mTXSocket As NorterenSocket

    Private mNrGates As Integer
    Private mNrSplits As Integer
    Private mGateConfig As String
    Private ClockBitMap As Bitmap

    ''' <summary>
    ''' Created when the field is initialized, so it is never Nothing. It is a Visual Basic
    ''' Collection, which is 1-based and untyped, and Public, so outside code can change it.
    ''' </summary>
    Public ImpulseCollection As New Collection

    Private OfficialTime As RaceTime
    ''' <summary>
    ''' Declared without New, so these tables stay Nothing until assigned. Their values come back as
    ''' Object and need casting.
    ''' </summary>
    Private mScheduledRaces As Collections.Hashtable
    Private mRaceCombo As String

    Private ResultRows As Collections.Hashtable
    'Saves the last info about the results
    Private ResultInfos As Collections.Hashtable
    Private CurrentRaceId As String

    ''' <summary>
    ''' InitializeComponent must run first so the controls declared above exist before the form is
    ''' used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The debugger steps over this method.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' AndAlso skips the call when components is Nothing. When disposing is False the call
        ' comes from finalization, and managed objects are left alone.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Always runs, so the base form releases its own resources on every path.
        MyBase.Dispose(disposing)
    End Sub

End Class
