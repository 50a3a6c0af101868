''' <summary>
''' Holds a port's configuration in public fields and converts it to and from one colon-separated
''' string through Settings. The getter joins nine fields in a fixed order, and the setter splits
''' the string and assigns the parts by position. A field whose part is missing or fails to parse
''' keeps its earlier value.
''' </summary>
<Serializable()> Public Class clsPortSettings
    Public PortType As PortTypes
    Public PortNr As Integer
    Public Baudrate As Integer = 9600
    Public Databits As Integer = 8
    Public Stopbits As Integer = 1
    Public Parity As String = "n"
    ' n: none, e: even, o: odd
    Public Handshaking As String
    ' r: rts/cts, x: xon/xoff
    Public HostName As String
    Public Encoding As StreamEncodings = StreamEncodings.ASCII

    Public Sub New()
        Me.PortType = PortTypes.Undefined
        Me.PortNr = 0
        ' Both constructors set this to 0, overriding the 9600 initializer; Databits, Stopbits,
        ' Parity and Encoding keep their initializers.
        Me.Baudrate = 0
        Me.Handshaking = ""
        Me.HostName = ""
    End Sub
    Public Sub New(ByVal uSettings As String)
        Me.PortType = PortTypes.Undefined
        Me.PortNr = 0
        Me.Baudrate = 0
        Me.Handshaking = ""
        Me.HostName = ""

        ' Runs after the resets, so the parts in the string replace those starting values.
        Me.Settings = uSettings
    End Sub
    ' Serial-Port.Settings ist ein zusammengefasster String aller Port Eigenschaften
    ' besteht aus <PortType>:<PortNr>:<Baud>:<Databits>:<Stopbits>:<Parity>:<Handshaking>:<HostName>:<Encoding>:
    '                                     
    ' Settings dient auch zum Import/Export um den Port mit Userangaben zu konfigurieren
    ' wird auch zum Speichern der Einstellungen als String serialisiert
    Public Property Settings() As String
        Get
            Dim S As String
            ' Ends with a trailing ":", so Split in the setter yields ten parts with an empty last
            ' one, e.g. "Undefined:0:0:8:1:n:::ASCII:".
            S = Me.PortType.ToString & ":" & Me.PortNr.ToString & ":" & Me.Baudrate.ToString & ":" & Me.Databits.ToString & ":" & Me.Stopbits.ToString & ":" & Me.Parity & ":" & Me.Handshaking & ":" & Me.HostName & ":" & Me.Encoding.ToString & ":"
            Return S
        End Get
        Set(ByVal value As String)
            ' A failure here on PortType, PortNr, Parity or Encoding ends the assignments
            ' silently: earlier fields keep their new values and later ones stay unchanged.
            Try
                Dim s() As String = value.Split(":"c)
                If s.Length > 0 Then
                    Me.PortType = [Enum].Parse(GetType(PortTypes), s(0))
                End If
                If s.Length > 1 Then
                    Me.PortNr = CInt(s(1))
                End If
                ' This inner Try means a bad Baudrate skips only that field, and parsing continues
                ' with Databits; the same holds for Databits and Stopbits.
                Try
                    If s.Length > 2 Then
                        Me.Baudrate = CInt(s(2))
                    End If
                Catch ex As Exception

                End Try
                Try
                    If s.Length > 3 Then
                        Me.Databits = CInt(s(3))
                    End If
                Catch ex As Exception

                End Try
                Try
                    If s.Length > 4 Then
                        Me.Stopbits = CInt(s(4))
                    End If
                Catch ex As Exception

                End Try
                If s.Length > 5 Then
                    Me.Parity = s(5)
                End If
                If s.Length > 6 Then
                    Me.Handshaking = s(6)
                End If
                If s.Length > 7 Then
                    Me.HostName = s(7)
                End If
                If s.Length > 8 Then
                    Me.Encoding = [Enum].Parse(GetType(StreamEncodings), s(8))
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

End Class
