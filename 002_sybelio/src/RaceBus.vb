#Region " Enum Definitions "
''' <summary>
''' Every value is explicit. Device groups sit in blocks of a hundred from 1000, GENERIC is 999
''' and the system buses start at 2000.
''' </summary>
<Serializable()> Public Enum RaceDriver
    'Systems
    RaceBus = 1000
    keypATHLETICS = 1001
    keypCANOE = 1002
    keypBIATHLON = 1003
    keypSKATING = 1004
    keypSKIJUMP = 1005
    BIBTIMEBASE = 1006
    CANOEIPAQ = 1007
    ATHLETICSIPAQ = 1008
    SNOWBOARDIPAQ = 1009
    'Inputs
    INPUTPOINT = 1051
    'Timers
    timOFDAY = 1101
    timBIBNET = 1102
    timPULSE = 1103
    'Displays
    disATHLETICS = 1201
    disRANGE = 1202
    disSTART = 1203
    disFINISH = 1204
    disSCROLLING = 1205
    disJUMPING = 1206
    disCANOE = 1207
    'Targets
    FINISHSYSTEM = 1301
    TARGETSYSTEM = 1302
    HALFPIPE = 1303
    SHOOTINGTRANCEIVER = 1304
    'Gazelle
    gazTIMEOFDAY = 1401
    gazPURSUIT = 1402
    'TV-Statistik
    WEATHER = 1501
    SQL = 1701
    'Generic
    GENERIC = 999

    'System-Busses
    BACKUPSYSTEM = 2000
    DISPLAYBUS = 2001
    DATABUS = 2002
End Enum

''' <summary>
''' VERSION has no value, so it is 0 and the core commands run from 0 to 7.
''' </summary>
<Serializable()> Public Enum RaceBusCommand
    'Core
    VERSION
    POLLING
    RESET
    SYNCTIME
    VARIABLE
    RESETCOUNTERS
    STARTLOOP
    ENDLOOP

    'Generic
    RACEINIT = 10
    ''' <summary>
    ''' Members without a value count on from the one before, so RACEDATA is 11 and TVFIELDS is
    ''' 24. Inserting a member here shifts every later code in this group.
    ''' </summary>
    RACEDATA
    LEGINDEX
    VENUETITLES
    RACETITLES
    RACEPARAMETER
    DATRECORD
    DATFIELD
    DATINDEX
    DATTITELS
    CONF
    KEYGROUP
    RDW
    ROLL
    TVFIELDS

    'WER
    WERINIT = 32
    WERFORMAT
    WERCOMPLETE
    WERUPDATE
    WERGLOBAL
    WERTIEBREAK

    'Timer
    DRIVER = 48
    KANUSTAPEL
    ''' <summary>
    ''' KANUSTAPEL gets 49 and RACEDATATEXT is set to 51, so 50 is never used.
    ''' </summary>
    RACEDATATEXT = 51

    'Target
    KODEF = 61

    'Displays
    MESSAGE = 70
    PRINT

    'User
    ACTIVATE_ME = 99
End Enum

<Serializable()> Public Enum RaceBusVariables
    ACTDATA = 1         'Active Data Frame
    ACTSTART            'Active Start Number
    WEATHER             'Weather Information
    SCOREBOARD          'Score Board Information
    PARALLEL            'Parallel start data
    CHYRONPAGE          'Chyron Display Pages
    TVTRACKING          'TV Data
    TIMINGPULSE         'Timing Pulse
    STARTED             'Timer Started
    WEATHERUPDATE       'Weather Update (0 = No Update, 1 = Update ok, 2,3 = Update error)
    ACTROUND            'Active Round
    REFRESHTIMES        'Refresh Timer
End Enum

''' <summary>
''' No member has a value, so NONE is 0, the default of an unset field.
''' </summary>
<Serializable()> Public Enum StreamEncodings
    NONE
    ASCII
    UTF7
    UTF8
    Windows
    UnicodeEnc
    RaceBus
    Cyrillic
    Cyrillic866
    Codepage
End Enum

Public Enum TargetConfig
    Prone = 1
    Standing = 2
End Enum

''' <summary>
''' Startlist is 1 and PursuitStart is 10, so no member is 0.
''' </summary>
<Serializable()> Public Enum werFormats
    Startlist = 1
    StartTimeList
    TimeResult
    BiathlonResult
    Behind
    BiathlonRFelay
    Points
    NordicMassStart
    TextSTO
    PursuitStart
End Enum

Public Enum werFlags
    NewEntry = 1
    Protest = 2
End Enum

#End Region
