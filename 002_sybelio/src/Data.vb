Imports System.Net 'IPAdress
Imports System.Net.Sockets 'TCPClient
Imports System.Threading 'Timer
Imports System.text 'StringBuilder

#Region "NorterenSockets"
Public Class NorterenSocketStateObject
    Public workSocket As Socket = Nothing
    ''' <summary>
    ''' Not allocated here; the owner must assign it before a receive uses it.
    ''' </summary>
    Public buffer() As Byte 'das vorab angelegte Empfangsbuffer, das vom Connection-Objekt genutzt wird 
    Public RXBuffer As New StringBuilder
End Class

Public Class DelayedSendState
    Public TransmitString As String
    Public Timer As Threading.Timer
End Class


#End Region

#Region "RacemanLimits"
''' <summary>
''' Maximum values for all arrays that a-priori need to be size limited for ODBC reasons
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class RacemanLimits
    Public Const MAX_RACES As Integer = 64
    Public Const MAX_KORACES As Integer = 4
    Public Const MAX_SPALTEN As Integer = 255
    Public Const MAX_WERTUNGEN As Integer = 200
    Public Const MAX_DEVICES As Integer = 255
    Public Const MAX_IP As Integer = 64
    Public Const MAX_IPROWS As Integer = 2000
    ''' <summary>
    ''' This is 86400 seconds of a day times 10000.
    ''' </summary>
    Public Const MAX_DAYTIME As Integer = 864000000
    'InfoData is used in the  DbTV definitions for communication with external devices.
    Public Const MAX_INFODATA As Integer = 1024
    Public Const MAX_INFOGROUPS As Integer = 12
    Public Const MAX_COMPORTS As Integer = 34
    'Range for assignment of Socketport numbers.
    Public Const MIN_SOCKETPORT As Integer = 10000
    Public Const MAX_SOCKETPORT As Integer = 60000
    'Limit of transponders per chip reader
    Public Const MAX_TRANSPONDER As Integer = 256
    Public Const MAX_DBINTERMEDIATES As Integer = 12
    Public Const KEYSIZE_EVENT As Integer = 14
    Public Const MAX_RACEBUSVARIABLES As Integer = 20
    Public Const MAX_LANES As Integer = 30
    Public Const MAX_SHOTS As Integer = 8
    Public Const MAX_TARGETS As Integer = 5
    Public Const MAX_TARGETSHOW As Integer = 10000
End Class


#End Region

#Region "ASCII Characters List for serial communication"
Public Class ASCIIBinary
    ''' <summary>
    ''' EOH and EOT share code 4, and XOFF and DC3 share code 19.
    ''' </summary>
    Public Const EOH As Integer = 4
    Public Const ENQ As Integer = 5
    Public Const ACK As Integer = 6
    Public Const NAK As Integer = 21
    Public Const LF As Integer = 10
    Public Const CR As Integer = 13
    Public Const SI As Integer = 15
    Public Const DLE As Integer = 16

    Public Const XON As Integer = 17
    Public Const XOFF As Integer = 19

    ''' <summary>
    ''' These are Shared Char fields, not Integer constants, so they compare directly against
    ''' received characters.
    ''' </summary>
    Public Shared SOH As Char = Convert.ToChar(1)
    Public Shared STX As Char = Convert.ToChar(2)
    Public Shared ETX As Char = Convert.ToChar(3)
    Public Shared EOT As Char = Convert.ToChar(4)

    Public Const DC2 As Integer = 18
    Public Const DC3 As Integer = 19
    Public Const DC4 As Integer = 20
    Public Const SYN As Integer = 22
    Public Const ETB As Integer = 23
    Public Const CAN As Integer = 24
    Public Const CAN2 As Integer = 25
End Class

#End Region

<Serializable()> Public Class ShootingLane

    Private mLaneNr As Integer
    Private mFaults As Integer   'Number of times of missed targets!
    Private mShots As Integer    'Number of shots (missed or hit targets!)
    Public InUse As Boolean      'true if shooting lane is in running race!
    Public Anschlag As TargetConfig    'Number of targets to be hit!
    Public Stn As Integer        ' Startnummer
    Public Leg As Integer        ' Laufnummer/Schiessanschlag (ST oder LL?)
    Public Name As String        ' Name eines Schiessbahnmitglieds fuer Standup-Timing (ST)
    Public Nat As String         ' Nationality of shooting lane owner
    Public NrSch As Integer      ' Nummer eines Schuetzen bei der Revolverscheibe
    Public BeginTime As New RaceTime ' Zeit beim Betätigen des Start-Takers (wenn ausversehen)
    Public Spare As Integer
    Public EndTime As New RaceTime          ' Zeit beibm Betätigen des End-Takers (ausschließlich ST )
    Public CancelTime As New RaceTime       ' Zeit beim zweiten Betätigen des Start-Takers
    Public SZeit As New RaceTime            ' Calculated total time of biathlon applications!
    Private mTargetImage As New StringBuilder(5)
    ''' <summary>
    ''' The VB bound gives nine slots, 0 to MAX_SHOTS; Reset clears only 1 to 8, so slot 0 is
    ''' never reset.
    ''' </summary>
    Public ShotIndex(RacemanLimits.MAX_SHOTS) As Integer
    Public ShotTimes(RacemanLimits.MAX_SHOTS) As Integer 'Stores Shot information over the full shooting race.

    ''' <summary>
    ''' Constructor of the LANE object.
    ''' </summary>
    ''' <param name="LaneNr"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal LaneNr As Integer)
        mLaneNr = LaneNr
    End Sub

    ''' <summary>
    ''' Debug-Funktion zum Setzen von Rohdaten für die Schiessbahnen
    ''' </summary>
    ''' <param name="Target"></param>
    ''' <remarks></remarks>
    Public Sub Hit(ByVal Target As Integer)
        ' A lane built directly has an empty image until Reset or TargetImage fills it, and
        ' Replace then throws for any target, so the image must hold five characters first.
        If Target >= 1 And Target <= RacemanLimits.MAX_TARGETS Then
            mShots += 1
            ' Replace only swaps a "0" at position Target-1, so the first hit on a target
            ' writes the current shot count there and later hits on the same target count a
            ' shot but leave the image unchanged. Example: a hit on target 3, then one on
            ' target 1, gives "20100". The mark stays a single digit only while Shots is 9 or
            ' less.
            mTargetImage.Replace("0", CStr(Chr(48 + mShots)), Target - 1, 1)
        End If
    End Sub
    Public Sub Failed()
        ' A miss counts as a shot and a fault and leaves the target image alone.
        mShots += 1
        mFaults += 1
    End Sub

    ''' <summary>
    ''' Initializes dynamic data elements for a new run!
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Reset()
        ' CancelTime, Leg and Anschlag keep their values across a Reset.
        mShots = 0
        mFaults = 0
        ' Rebuilds the image as five zeros, one per target, which is what Hit expects.
        mTargetImage.Length = 0
        mTargetImage.Append("00000")
        BeginTime.Value = 0
        EndTime.Value = 0
        InUse = False
        Stn = 0
        Name = ""
        Nat = ""
        NrSch = 0
        Spare = 0
        SZeit.Value = 0
        For i As Integer = 1 To RacemanLimits.MAX_SHOTS
            ShotIndex(i) = 0
            ShotTimes(i) = 0
        Next
    End Sub

    Public Property LaneNr() As Integer
        Get
            Return mLaneNr
        End Get
        Set(ByVal Value As Integer)
            mLaneNr = Value
        End Set
    End Property

    Public Property TargetImage() As String
        Get
            Return mTargetImage.ToString
        End Get
        Set(ByVal Value As String)
            mTargetImage.Length = 0
            mTargetImage.Append(Value)
        End Set
    End Property

    Public Property Faults() As Integer
        Get
            Return mFaults
        End Get
        Set(ByVal Value As Integer)
            mFaults = Value
        End Set
    End Property

    Public Property Shots() As Integer
        Get
            Return mShots
        End Get
        Set(ByVal Value As Integer)
            mShots = Value
        End Set
    End Property

End Class 'shootingLane

<Serializable()> Public Class ShootingRange
    ''' <summary>
    ''' Slots 0 to MAX_LANES exist, but only 1 to 30 are filled, so slot 0 stays Nothing.
    ''' </summary>
    Private mLanes(RacemanLimits.MAX_LANES) As ShootingLane

    Public Sub New()
        For i As Integer = 1 To RacemanLimits.MAX_LANES
            mLanes(i) = New ShootingLane(i)
            mLanes(i).TargetImage = "00000"
        Next
    End Sub

    Default Public ReadOnly Property Lane(ByVal Index As Integer) As ShootingLane
        Get
            If Index >= 1 And Index <= RacemanLimits.MAX_LANES Then
                Return mLanes(Index)
            End If
            ' Index 0 or anything past MAX_LANES yields Nothing, so callers must check before
            ' use.
            Return Nothing
        End Get
    End Property
End Class
