Imports System.Text

''' <summary>
''' mValue speichert die Gesamtzeit in Tausendstel
''' </summary>
''' <remarks>gibt die Zeit im Format "HH:MM:SS.mmm" aus</remarks>
<Serializable()> Public Class RaceTime
    'Klasse zum Verwalten von Rennzeiten auf Tausendstelsekunden genau
    'alle Operationen in Tausendstel, nur die Ein,- und Ausgabe erfolgt im String
    'Preci gibt die Anzahl der IN EINGABEN ZU BEACHTENDEN Nachkommastellen vor

    'Zeiten < 0 sind möglich

#Region "Konstrukoren"

    Public Sub New()
        Me.mValue = 0
    End Sub

    Public Sub New(ByVal TimeString As String)
        Me.Time = TimeString
    End Sub

    ''' <summary>
    ''' Values set by these constructors and by Value are stored as given; only the Preci setter
    ''' cuts digits.
    ''' </summary>
    Public Sub New(ByVal Tausendstel As Integer)
        Me.mValue = Tausendstel
        Me.mPreci = 0
    End Sub

    Public Sub New(ByVal Tausendstel As Integer, ByVal Preci As Integer)
        Me.mValue = Tausendstel
        Me.mPreci = Preci
    End Sub

    Public Sub New(ByVal TimeString As String, ByVal Preci As Integer)
        Me.FromTime(TimeString, Preci)
    End Sub 'von time

#End Region

#Region "Mit Stringzeiten"

    ''' <summary>
    ''' Milliseconds as Int32. ToString's fixed cutting positions assume at most two hour digits,
    ''' i.e. under 100 hours.
    ''' </summary>
    Private mValue As Integer
    ' interner Wert in Tausendstel - alle Operationen intern in Tausendstel 
    'ZUR EINGABEZEIT ZU berücksichtigende Nachkommastellen
    ' gültig für alle Eingabe und EXPORT- Funktionen
    Private mPreci As Int32

    Public Overloads Sub Add(ByVal TimeString As String)
        'addiert Zeitstring und internen Wert
        Dim T As RaceTime
        ' The temporary time takes its precision from the string; this instance's Preci does not
        ' change.
        T = New RaceTime(TimeString)
        Me.mValue += T.Value
    End Sub 'Add

    'addiert den übergebenen Wert in Tausendstel zum aktuellen Wert
    Public Overloads Sub Add(ByVal Tausendstel As Integer)
        'addiert die Integerzeit zur Gesamtzeit
        Me.mValue += Tausendstel
    End Sub 'Add

    Public Sub AddMinutes(ByVal Minutes As Integer)
        'addiert die Anzahl übergebener Minuten
        Me.mValue += 60000 * Minutes
    End Sub 'AddMinutes

    Public Sub AddSeconds(ByVal Seconds As Integer)
        'addiert die Anzahl übergebener Sekunden
        Me.mValue += 1000 * Seconds
    End Sub 'AddSeconds


    ''' <summary>
    ''' subtrahiert die übergebenen Millisekunden
    ''' </summary>
    ''' <param name="Tausendstel"></param>
    ''' <remarks>wird zum Setzen der STARTZEIT benötigt - später Laufzeit und FINISHZEIT berechnen</remarks>
    Public Overloads Sub Subtract(ByVal Tausendstel As Integer)
        Me.mValue -= Tausendstel
    End Sub '--Subtract(ByVal Tausendstel As Integer)

    Public Overloads Sub Subtract(ByVal TimeString As String)
        'subtrahiert den übergebenen Zeitstring vom aktuellen Wert
        Dim T As RaceTime
        T = New RaceTime(TimeString)
        Me.mValue -= T.Value
    End Sub

    ''' <summary>
    ''' gibt die Zeit im Format "HH:MM:SS.mmm" aus
    ''' Format wird mit Preci abgeschnitten und gekürzt
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>entspricht ToString(Preci)</remarks>
    Overloads Function ToString() As String
        ToString = Me.ToString(Me.mPreci)
    End Function

    ''' <summary>
    ''' FullTimeString is always 13 characters, " HH:MM:SS.mmm", with the point at index 9. Removing
    ''' from there cuts digits without rounding: 1234 ms with Preci 1 gives "1.2". Any other Preci
    ''' keeps all three digits.
    ''' </summary>
    Overloads Function ToString(ByVal Preci As Integer) As String
        Dim i As Int32, negative As Boolean
        Dim S As New System.Text.StringBuilder

        negative = False
        ' zeitstring formatieren: nach Preci kürzen
        S.Append(Me.FullTimeString)
        If Preci = 0 Then
            S.Remove(9, 4)
        End If
        If Preci = 1 Then
            S.Remove(11, 2)
        End If
        If Preci = 2 Then
            S.Remove(12, 1)
        End If

        'Vorzeichen suchen
        If S(0) = "-" Then
            negative = True
            ' The sign becomes a space so the zero-stripping loop below treats both signs alike;
            ' "-" is put back after trimming.
            S.Replace("-", " ", 0, 1)
        End If

        ' Blanks leading zeros and colons at indices 1 to 7 and stops at the first other
        ' character. Index 8, the last seconds digit, is never blanked, so zero shows as "0".
        ' Example: 83456 ms gives "1:23.456", and 600000 ms gives "10:00.000".
        For i = 2 To 8
            'Führungsnullen und Doppelpunkte rausschmeissen
            If Not (S(i - 1) = "0" Or S(i - 1) = ":") Then
                Exit For
            Else
                S(i - 1) = " "c
            End If
        Next i

        If negative Then
            Return "-" & S.ToString.Trim
        Else
            Return S.ToString.Trim
        End If
    End Function

    ''' <summary>
    ''' gibt den internen Wert als String mit Preci-Stellen nach dem Punkt aus
    ''' Preci wird gekürzt
    ''' </summary>
    ''' <param name="Preci"></param>
    ''' <returns></returns>
    ''' <remarks>gibt Tausendstelzeit-Anzeigestring als Punktzahl zurück</remarks>
    Function ToPoints(ByVal Preci As Integer) As String
        Dim Millis As String
        ' Example: 12345 with Preci 2 gives "12.34"; digits past Preci are cut. A negative value
        ' gets one leading "-", so -1230 gives "-1.23". Preci above 3 makes Substring throw.
        ToPoints = (Math.Abs(Me.mValue) \ 1000).ToString
        Millis = (Math.Abs(Me.mValue) Mod 1000).ToString.PadLeft(3, "0"c)

        If Preci > 0 Then
            ToPoints &= "." & Millis.Substring(0, Preci)
        End If
        If Me.mValue < 0 Then ToPoints = "-" & ToPoints

    End Function 'ToPoints(ByVal Preci As Integer) As String

    ''' <summary>
    ''' gibt den internen Wert als String mit Punkten und Preci Nachkommastellen aus
    ''' Preci bleibt unverändert
    ''' </summary>
    ''' <value></value>
    Function ToPoints() As String
        Return Me.ToPoints(Me.Preci)
    End Function 'ToPoints() As String

    ''' <summary>
    ''' The result is this time minus Value, so "+" means this time is larger. Example: 62000
    ''' against 60000 with Preci 3 gives "+2.000". Equal times get no sign.
    ''' </summary>
    Function GetDifferenceTo(ByVal Value As Integer) As String
        'gibt den Unterschied der Zeiten zurück!
        'Ausgabe als String, positive Unterschiede mit "+"
        Dim DiffTime As RaceTime
        DiffTime = New RaceTime(Value)
        ' Setting Preci through the property cuts a non-negative Value to this time's precision
        ' before subtracting. With Preci 1, 60049 becomes 60000.
        DiffTime.Preci = Me.mPreci
        With DiffTime
            .Subtract(Me.mValue)

            'vorzeichen umkehren
            .Value = -1 * .Value

            If .Value = 0 Then 'gleiche Zeit ist 0
                Return .ToString.Trim
            ElseIf .Value > 0 Then
                'positiv
                Return "+" & .ToString.Trim
            Else
                Return .ToString.Trim
            End If

        End With

    End Function 'GetDifferenceTo(ByVal Value As Integer) As String
    Function GetDifferenceTo(ByVal RT As RaceTime) As String
        Return GetDifferenceTo(RT.Value)
    End Function 'GetDifferenceTo(ByVal RT As RaceTime) As String

    Function GetDifferenceTo(ByVal TimeString As String) As String
        Dim RT As New RaceTime
        RT.Time = TimeString
        Return GetDifferenceTo(RT.Value)
    End Function 'GetDifferenceTo(ByVal TimeString As String) As String

    ''' <summary>
    ''' Wert in Tausendstelsekunden
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property Value() As Int32
        Get
            Return mValue
        End Get
        Set(ByVal value As Int32)
            mValue = value
        End Set
    End Property 'Value

    ''' <summary>
    ''' gibt die eingestellte Präzesion an Wird bei der Eingabe
    ''' berücksichtigt
    ''' </summary>
    ''' <value></value>
    ''' <returns>zb Preci=2 2 Nachkommastellen: 1:02:23.12</returns>
    ''' <remarks>Vorsicht: bei Änderung der Präzesion wird keine Runden vorgenommen, nicht negative Werte werden abgeschnitten!</remarks>
    Public Property Preci() As Integer
        Get
            Return mPreci
        End Get
        Set(ByVal value As Integer)
            ' Cuts toward zero without rounding: 12345 with Preci 1 becomes 12300. Preci 3 or any
            ' other value leaves mValue unchanged.
            Dim T As Integer
            mPreci = value
            ' Negative values are stored but not cut.
            If mValue < 0 Then
                Exit Property
            End If
            Select Case mPreci
                Case 0
                    T = mValue Mod 1000
                    If T > 0 Then
                        mValue = 1000 * (mValue \ 1000)
                    End If
                Case 1
                    T = mValue Mod 100
                    If T > 0 Then
                        mValue = 100 * (mValue \ 100)
                    End If
                Case 2
                    T = mValue Mod 10
                    If T > 0 Then
                        mValue = 10 * (mValue \ 10)
                    End If
            End Select
        End Set
    End Property 'Preci

    ''' <summary>
    ''' Setzt mValue auf Basis des Zeitstrings (nur Ziffern werden gewandelt)
    ''' </summary>
    ''' <value></value>
    ''' <remarks>alle Zeichen außer Ziffern und Vorzeichen werden ignoriert
    ''' .: dient zur Präzisionsbestimmung</remarks>
    Public WriteOnly Property Time() As String
        Set(ByVal value As String)
            Dim bNegative As Boolean, sbTime As System.Text.StringBuilder
            Dim myTime As String
            ' Nothing and "" both give zero with Preci 0, because VB string comparison treats
            ' Nothing as equal to "".
            If value Is Nothing Or value = "" Then
                mPreci = 0
                mValue = 0
                Exit Property
            End If
            ' Preci is the number of characters after the last ".", and it is set before the
            ' digits are read.
            mPreci = FindPreci(value)
            sbTime = New StringBuilder(9)
            bNegative = False

            ' Only digits and signs are kept, so colons do not delimit fields. Every field is read by
            ' position and needs two digits: "1:02.5" reads as 62500 ms but "1:2.5" reads as 12500
            ' ms.
            For i As Integer = 0 To value.Length - 1
                If Char.IsDigit(value(i)) Or value(i) = "-"c Or value(i) = "+"c Then
                    sbTime.Append(value(i))
                End If
            Next
            For i As Integer = 1 To sbTime.Length
                If sbTime(i - 1) = "-" Then 'String
                    bNegative = True
                    sbTime(i - 1) = "0"c 'Char
                End If
                If sbTime(i - 1) = "+" Then 'String
                    sbTime(i - 1) = "0"c 'Char
                End If
            Next i
            'hier die punktzahl ergänzen
            For i As Integer = 1 To 3 - Preci
                sbTime.Append("0")
            Next
            ' Left-padding to the fixed HHMMSSmmm width of nine lets fields be cut by position, so
            ' "102500" becomes "000102500". Only the first nine digits are read.
            If sbTime.Length < 9 Then
                sbTime.Insert(0, "0", 9 - sbTime.Length)
            End If
            myTime = sbTime.ToString
            mValue = 0
            ' Fields above 59 are not rejected; they simply add, so "90" reads as 90000 ms.
            mValue += 3600000 * CInt(myTime.Substring(0, 2))
            mValue += 60000 * CInt(myTime.Substring(2, 2))
            mValue += 1000 * CInt(myTime.Substring(4, 2))
            mValue += CInt(myTime.Substring(6, 3))
            If bNegative Then
                mValue = -1 * mValue
            End If
        End Set
    End Property 'Time(ByVal value As String)

    ''' <summary>
    ''' gibt den Zeitwert als volle Zeitangabe aus inklusive Vorzeichen, Stunden, Minuten, Sekunden und Tausendstel
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Positive Werte beginnen mit " " (leerzeichen), negative mit "-"</remarks>
    Public ReadOnly Property FullTimeString() As String
        Get
            ' Example: 3723456 ms gives " 01:02:03.456". The leading space for non-negative values
            ' keeps the width equal to that of negative values.
            Dim i, Hrs, Min, Sec, msec As Integer
            Dim negative As Boolean
            Dim FullTime As New System.Text.StringBuilder(12)
            negative = False
            If mValue >= 0 Then
                i = mValue
            Else
                i = -1 * mValue
                negative = True
            End If
            Hrs = (i \ 3600000)
            Min = (i - Hrs * 3600000) \ 60000
            Sec = (i - Hrs * 3600000 - Min * 60000) \ 1000
            msec = i - Hrs * 3600000 - Min * 60000 - Sec * 1000
            If negative Then
                FullTime.Append("-")
            Else
                'das hier von wegen die Zeiten rechts stehen
                FullTime.Append(" ")
            End If
            FullTime.Append(Hrs.ToString.PadLeft(2, "0"c) & ":")
            FullTime.Append(Min.ToString.PadLeft(2, "0"c) & ":")
            FullTime.Append(Sec.ToString.PadLeft(2, "0"c) & ".")
            FullTime.Append(msec.ToString.PadLeft(3, "0"c))
            Return FullTime.ToString
        End Get
    End Property 'FullTimeString() As String

    Public ReadOnly Property Hour() As Integer
        Get
            ' Integer division truncates toward zero, so for negative values Hour, Minute and
            ' Second are zero or negative: -61500 gives 0, -1 and -1.
            Return mValue \ 3600000
        End Get
    End Property 'Hour() As Integer

    Public ReadOnly Property Minute() As Integer
        Get
            Return (mValue - (Me.Hour * 3600000)) \ 60000
        End Get
    End Property 'Minute() As Integer

    Public ReadOnly Property Second() As Integer
        Get
            Return (mValue - (Me.Hour * 3600000) - (Me.Minute * 60000)) \ 1000
        End Get
    End Property 'Second() As Integer

#End Region 'Mit Stringzeiten

#Region "Shared"

    Public Shared Function FindPreci(ByVal TimeString As String) As Integer
        'sucht die Präzision einer Zeit anhand der Trennung durch das Dezimalzeichen (.)

        If TimeString Is Nothing Then Return 0
        Dim i As Integer

        ' Counts any characters after the last "." of the trimmed string: "1:02.50" gives 2, while
        ' "12." and "12" give 0.
        i = TimeString.Trim.LastIndexOf(".")
        If i >= 0 Then
            Return TimeString.Trim.Length - i - 1
        Else
            Return 0
        End If
    End Function 'FindPreci(ByVal TimeString As String) As Integer

    ''' <summary>
    ''' gibt die aktuelle Tageszeit in Millisekunden zurück
    ''' Vorsicht bei der Grenze um Mitternacht!
    ''' </summary>
    ''' <returns></returns>
    Shared Function TicksNow() As Integer
        'Aktuelle Uhrzeit der Maschine in Millisekunden eingeben
        Dim N As Date = Now ' one reading, so all parts come from the same instant
        Dim TS As New TimeSpan(0, N.Hour, N.Minute, N.Second, N.Millisecond)
        ' Milliseconds since local midnight, at most 86399999, which fits an Int32.
        Return CInt(TS.Ticks / TimeSpan.TicksPerMillisecond)
    End Function 'TicksNow() As Integer
#End Region

    ''' <summary>
    ''' Inserts the decimal point so that Time derives Preci from it. Example: "12345" with Preci 2
    ''' becomes "123.45" and reads as 83450 ms. With no more digits than Preci, no point is added,
    ''' so "5" with Preci 2 reads as 5000 ms.
    ''' </summary>
    Public Sub FromTime(ByVal TS As String, ByVal Preci As Integer)
        'setzt die Zeit aus einem Ziffernstring mit Preci Nachkommastellen
        'es können, müssen aber nicht alle Nullen kommen

        'entfernen aller Zeichen außer Ziffern
        TS = NurZiffern(TS)

        'von rechts den punkt setzen
        If Preci = 1 And TS.Length > 1 Then
            TS = TS.Substring(0, TS.Length - 1) & "." & TS.Substring(TS.Length - 1, 1)
        End If
        If Preci = 2 And TS.Length > 2 Then
            TS = TS.Substring(0, TS.Length - 2) & "." & TS.Substring(TS.Length - 2, 2)
        End If
        If Preci = 3 And TS.Length > 3 Then
            TS = TS.Substring(0, TS.Length - 3) & "." & TS.Substring(TS.Length - 3, 3)
        End If

        Time = TS

    End Sub 'FromTime(ByVal TS As String, ByVal Preci as Integer)

    ''' <summary>
    ''' setzt den Wert aus einer Punktzahl, die Nachkommastellen bestimmen Preci
    ''' </summary>
    ''' <param name="TS"></param>
    ''' <remarks></remarks>
    Public Sub FromPoints(ByVal TS As String)
        ' The fraction is padded to three digits, so "12.5" gives Preci 1 and 12500 ms. Input
        ' without digits makes CInt throw.
        Preci = FindPreci(TS)
        TS = NurZiffern(TS)
        Select Case Preci
            Case 0
                TS = TS & "000"
            Case 1
                TS = TS & "00"
            Case 2
                TS = TS & "0"
        End Select
        mPreci = Preci
        mValue = CInt(TS)
    End Sub 'FromPoints(ByVal TS As String)

    ''' <summary>S = String TS= TimeString - Input</summary>
    ''' <param name="S"></param>
    ''' <returns></returns>
    ''' <remarks>entfernt alle anderen Zeichen außer Zahlen</remarks>
    Private Function NurZiffern(ByVal S As String) As String
        'entfernt alle Zeichen außer Ziffern

        Dim sb As New System.Text.StringBuilder(S.Length)
        For i As Integer = 0 To S.Length - 1
            ' Only ASCII 0 to 9 pass here, unlike Char.IsDigit in Time.
            If S(i) >= "0"c And S(i) <= "9"c Then
                sb.Append(S(i))
            End If
        Next

        'keine Sonderzeichen
        'Alles was nicht zwischen Characterwerten 0 und 9 liegt
        Return sb.ToString
    End Function
End Class
