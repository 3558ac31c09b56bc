Public Class clsConsole
    Private myBytes(32) As Byte
    Public Event DataReady(ByVal Data_Fields() As String)
    Public Event DataEvent(ByVal EventDescription As String)
    Public Event ChangeDrawSpeed(ByVal HighSpeed As Boolean)
    Private HighSpeedDrawing As Boolean = False

    Private rs As ReadState = ReadState.Created
    ''' <summary>
    ''' 255 means no packet start has been seen yet.
    ''' </summary>
    Private iNextBytePos As Integer = 255
    Private Const STX As Integer = &H2
    ''' <summary>
    ''' ETX is carriage return (&amp;HD).
    ''' </summary>
    Private Const ETX As Integer = &HD
    Public SerialBaudRate As Integer = 9600
    Enum SerialPortInfo
        _Baud = 9600
        _DataBits = 8
        _Parity = 0
        _StopBit = 1
        _FlowCntrl = 0
    End Enum
    Public mySerialPortInfo As SerialPortInfo
    Enum ReadState
        Created = 0
        StartFound = 1
        InPacket = 2
        EndReached = 3
    End Enum

    'Console Info
    Public ConsoleDescription As String = "EvdeNia-04-05"
    ''' <summary>
    ''' The number in brackets is the field's index in Data_Fields.
    ''' </summary>
    Public AvailableDataFields() As String = {"GameClock[0]", "Period[1]", "HomeScore[2]", "GuestScore[3]", "HomeShots[4]", "GuestShots[5]", _
                                              "Home Pen#1 Num[6]", "Home Pen#1 Time[7]", "Home Pen#2 Num[8]", "Home Pen#2 Time[9]", _
                                              "Guest Pen#1 Num[10]", "Guest Pen#1 Time[11]", "Guest Pen#2 Num[12]", "Guest Pen#2 Time[13]", _
                                              "HornStatus[14]", "ClockRunning[15]", "PeriodText[16]", "EndOfPeriod[17]", _
                                              "HomeName[18]", "GuestName[19]", _
                                              "HomePowerPlay[20]", "GuestPowerPlay[21]", _
                                              "HomePowerPlayRemaining[22]", "GuestPowerPlayRemaining[23]"}
    ''' <summary>
    ''' "#" marks a field never received. Must have the same length and order as
    ''' AvailableDataFields.
    ''' </summary>
    Public Data_Fields() As String = {"#", "#", "#", "#", "#", "#", _
                                  "#", "#", "#", "#", _
                                  "#", "#", "#", "#", _
                                  "#", "#", "#", "#", _
                                  "#", "#", _
                                  "#", "#", _
                                  "#", "#"}
    ''' <summary>
    ''' These are the strings raised through DataEvent.
    ''' </summary>
    Public AvailableDataEvents() As String = {"HomeGoal_TALRENIXHockey", "GuestGoal_TALRENIXHockey", _
                                              "OddPeriod_TALRENIXHockey", "EvenPeriod_TALRENIXHockey", _
                                              "1stPeriodStarted_TALRENIXHockey", "2ndPeriodStarted_TALRENIXHockey", "3rdPeriodStarted_TALRENIXHockey", "4thPeriodStarted_TALRENIXHockey", "5thPeriodStarted_TALRENIXHockey", "6thPeriodStarted_TALRENIXHockey", "7thPeriodStarted_TALRENIXHockey", "8thPeriodStarted_TALRENIXHockey", "9thPeriodStarted_TALRENIXHockey", _
                                              "GameClockStopped_TALRENIXHockey", "GameClockStarted_TALRENIXHockey", _
                                              "EndOfPeriod_TALRENIXHockey", _
                                              "HomePowerPlayStarted_TALRENIXHockey", "GuestPowerPlayStarted_TALRENIXHockey", _
                                              "HomePowerPlayStopped_TALRENIXHockey", "GuestPowerPlayStopped_TALRENIXHockey", _
                                              "HornOn_TALRENIXHockey"}
    'Constructor-----------------------------------------------
    Public Sub New()
        'Check that console description field list is correct
        If Data_Fields.Length <> AvailableDataFields.Length Then
            ' On a mismatch the object is still created, and only the message box signals the
            ' problem.
            MsgBox("TALRENIX Serial Data Error: Data Field Length does not equal available field length", MsgBoxStyle.Critical, "Length Mismatch")
            Exit Sub
        End If
    End Sub
    Private myInitialized As Boolean
    Public Property Initialized() As Boolean
        Get
            Return myInitialized
        End Get
        Set(ByVal value As Boolean)
            myInitialized = value
        End Set
    End Property
    'Console Specific Code-----------------------------------------------------------------------------------
    Public Sub PassByte(ByVal bPass As Byte)
        Select Case bPass
            Case STX
                rs = ReadState.StartFound
                ' Any STX, even in the middle of a packet, drops the partial packet and starts a
                ' new 46-byte buffer (indexes 0 to 45).
                ReDim myBytes(45)
                myBytes(0) = bPass
                rs = ReadState.InPacket
                iNextBytePos = 1
                Exit Select
            Case ETX
                ' 255 means no STX has been seen since creation, so an ETX before the first STX is
                ' ignored.
                If iNextBytePos = 255 Then Exit Sub
                myBytes(iNextBytePos) = bPass
                rs = ReadState.EndReached
                ValidatePacket(myBytes)
                Exit Select
            Case Else
                ' Bytes are kept only between STX and ETX. Anything after ETX is ignored until the
                ' next STX.
                If rs = ReadState.InPacket And Not rs = ReadState.EndReached Then
                    ' Bytes past index 44 are dropped silently. Index 45 stays free so the ETX
                    ' still fits.
                    If Not iNextBytePos = 45 Then
                        myBytes(iNextBytePos) = bPass
                        iNextBytePos += 1
                        Exit Select
                    End If
                End If
        End Select
    End Sub
    Private Sub ValidatePacket(ByVal b() As Byte)
        ' The last ETX marks the end of the packet. After ETX no more bytes are stored until the
        ' next STX, and the checksum is at least 32, so no stored byte after the terminator can be
        ' 13. With no ETX the index is -1 and bPacket is empty.
        Dim iEtxIndex As Integer = Array.FindLastIndex(b, AddressOf ETXFound)

        ' Sized so the ETX is the last element, which puts the checksum at iEtxIndex - 1.
        ' GetChecksum depends on this layout.
        Dim bPacket(iEtxIndex) As Byte
        If iEtxIndex > 1 Then
            'Copy bytes to smaller array
            For i As Integer = 0 To iEtxIndex
                bPacket(i) = b(i)
            Next
            Dim bChecksum As Byte = GetChecksum(bPacket)
            ' The packet is parsed only when the computed checksum equals the byte just before the
            ' ETX. Otherwise it is silently discarded.
            If bChecksum = bPacket(iEtxIndex - 1) Then
                ParsePacket(bPacket)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False for any other byte through the Boolean default.
    ''' </summary>
    Private Function ETXFound(ByVal b As Byte) As Boolean
        If b = ETX Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sums every byte from the STX up to, but not including, the checksum byte and the ETX, keeps
    ''' the low 7 bits and lifts results under 32 by 32. The checksum is therefore always 32 to 127
    ''' and can never equal STX (2) or ETX (13). Example: sum 300 gives 300 And 127 = 44; sum 266
    ''' gives 10, which becomes 42.
    ''' </summary>
    Private Function GetChecksum(ByVal b() As Byte) As Byte
        Dim sum As Integer
        For i As Integer = 0 To b.Length - 3
            sum += b(i)
        Next
        Dim l As Long = sum And 127
        If l < 32 Then l += 32
        Return CType(l, Byte)
    End Function
    Private Sub ParsePacket(ByVal b() As Byte)
        ' b(0) is STX and b(1) is the packet type: 't' for status, 'h'/'H' and 'g'/'G' for team
        ' names. Other types are ignored.
        Select Case b(1)
            Case Asc("t")
                Dim s(Data_Fields.Length - 1) As String
                For i As Integer = 0 To s.Length - 1
                    s(i) = ""
                Next

                'Check to see that all characters are valid; Spaces should be converted
                If b.Length < 44 Then Exit Sub
                ' A zero byte anywhere in 6..43 drops the whole packet. Colons become spaces so
                ' they are not taken for digits. Clock bytes 2..5 are outside this range because
                ' FigureOutClock reads their colons itself.
                For i As Integer = 6 To 43
                    If b(i) = 0 Then Exit Sub
                    If b(i) = Asc(":"c) Then b(i) = Asc(" "c)
                Next
                '0 | GameClock  | Example: 4.852 Where the "." indicates that the clock is running. When the "." is replaced by a ":" the clock has stopped. Must add maximum 2 colons ":" back in.
                FigureOutClock(b(2), b(3), b(4), b(5), s(0), s(15))
                Dim bHighSpeed As Boolean = False
                ' High-speed drawing is wanted only while the clock is running and shows '.'. The
                ' event fires only when that state changes.
                If s(0).Contains(".") And s(15).ToUpper.StartsWith("T") Then
                    bHighSpeed = True
                Else
                    bHighSpeed = False
                End If
                If bHighSpeed <> HighSpeedDrawing Then
                    HighSpeedDrawing = bHighSpeed
                    RaiseEvent ChangeDrawSpeed(HighSpeedDrawing)
                End If

                '1 | PeriodInt  - Period, but as number byte
                s(1) = Chr(b(6))
                If Not s(1).Trim = "" Then
                    If IsNumeric(s(1).Trim) Then
                        '16 | PeriodText    -   Period in text form. EX:  "2nd"
                        Select Case s(1).Trim
                            Case "1" : s(16) = "1st"
                            Case "2" : s(16) = "2nd"
                            Case "3" : s(16) = "3rd"
                            Case "4" : s(16) = "4th"
                            Case "5" : s(16) = "5th"
                            Case "6" : s(16) = "6th"
                            Case "7" : s(16) = "7th"
                            Case "8" : s(16) = "8th"
                            Case "9" : s(16) = "9th"
                        End Select
                    End If
                End If

                '2   | HomeScore   | Two-byte ASCII score for home team.  "0","4","18", etc.
                '6   | Home Pen#1 Num   | Two-byte ASCII for home team Players' number Example: "26". Null values should be converted to blanks" "
                '7   | Home Pen#1 Time   | 3-byte value Example: "5", "4", ".", or "5", "4", ".". Null values should be converted to blanks. When "." present, include colon.
                '8   | Home Pen#2 Num   | Two-byte ASCII for home team Players' number Example: "26". Null values should be converted to blanks" "
                '9   | Home Pen#2 Time   | 3-byte value Example: "5", "4", ".", or "5", "4", ".". Null values should be converted to blanks" ".
                Dim bHasHundreds As Boolean = False
                ' A byte above 128 in either home score digit means the score has a hundreds
                ' digit. That bit is stripped and "1" is put in front. Example: b(7)=&HB0 ('0'
                ' plus 128) and b(8)='5' give "105".
                If b(7) = Asc(":"c) Then b(7) = Asc(" "c)
                If b(7) > 128 Then
                    b(7) -= 128
                    bHasHundreds = True
                End If
                If b(8) = Asc(":"c) Then b(8) = Asc(" "c)
                If b(8) > 128 Then
                    b(8) -= 128
                    bHasHundreds = True
                End If
                If bHasHundreds Then
                    s(2) = "1" & Chr(b(7)) & Chr(b(8))
                Else
                    s(2) = Chr(b(7)) & Chr(b(8))
                End If
                bHasHundreds = False
                If b(9) = Asc(":"c) Then b(9) = Asc(" "c)
                If b(9) > 128 Then
                    b(9) -= 128
                    bHasHundreds = True
                End If
                If b(10) = Asc(":"c) Then b(10) = Asc(" "c)
                If b(10) > 128 Then
                    b(10) -= 128
                    bHasHundreds = True
                End If
                If bHasHundreds Then
                    s(3) = "1" & Chr(b(9)) & Chr(b(10))
                Else
                    s(3) = Chr(b(9)) & Chr(b(10))
                End If

                '3   | GuestScore  | Two-byte ASCII score for guest team.  "0","4","18", etc.
                '4   | HomeShots   | Two-byte ASCII shots for home team.  "0","4","18", etc.
                '5   | GuestShots   | Two-byte ASCII shots for guest team.  "0","4","18", etc.
                s(4) = Chr(b(18)) & Chr(b(19))
                s(5) = Chr(b(20)) & Chr(b(21))
                s(6) = Chr(b(22)) & Chr(b(23))

                ' The high bit on both of the first two time bytes means a colon goes after the
                ' first digit. Example: '1'+128, '3'+128, '0' gives "1:30". Otherwise the three
                ' characters are used as sent.
                If b(24) > 128 And b(25) > 128 Then
                    b(24) -= 128
                    b(25) -= 128
                    s(7) = Chr(b(24)) & ":" & Chr(b(25)) & Chr(b(26))
                Else
                    s(7) = Chr(b(24)) & Chr(b(25)) & Chr(b(26))
                End If
                s(8) = Chr(b(27)) & Chr(b(28))
                If b(29) > 128 And b(30) > 128 Then
                    b(29) -= 128
                    b(30) -= 128
                    s(9) = Chr(b(29)) & ":" & Chr(b(30)) & Chr(b(31))
                Else
                    s(9) = Chr(b(29)) & Chr(b(30)) & Chr(b(31))
                End If
                s(10) = Chr(b(32)) & Chr(b(33))
                If b(34) > 128 And b(35) > 128 Then
                    b(34) -= 128
                    b(35) -= 128
                    s(11) = Chr(b(34)) & ":" & Chr(b(35)) & Chr(b(36))
                Else
                    s(11) = Chr(b(34)) & Chr(b(35)) & Chr(b(36))
                End If
                s(12) = Chr(b(37)) & Chr(b(38))
                If b(39) > 128 And b(40) > 128 Then
                    b(39) -= 128
                    b(40) -= 128
                    s(13) = Chr(b(39)) & ":" & Chr(b(40)) & Chr(b(41))
                Else
                    s(13) = Chr(b(39)) & Chr(b(40)) & Chr(b(41))
                End If

                '14 | HornStatus  | Message Key. "on" or "off".
                '15 | ClockRunning   | Message Key. True or False
                Dim bFlags(1) As Byte
                bFlags(0) = b(42)
                Dim bits As New Collections.BitArray(bFlags)
                If bits.Get(0) Then s(14) = "ON" Else s(14) = "OFF"
                '17 | EndOfPeriod   | Message Key. True or False. Will be "T" while there is no time on the clock, "F" otherwise.
                If bits.Get(2) Then s(17) = "T" Else s(17) = "F"

                'Check for a change in new data receive to old received data.  Spam prevention.  Only 1 "DataReceived" message per data change.
                Dim bChanged As Boolean = False
                ' Names (18, 19) are skipped because s has not yet received them. They are copied
                ' in from Data_Fields further down.
                For i As Integer = 0 To s.Length - 1
                    If Not s(i) = Data_Fields(i) And Not i = 18 And Not i = 19 Then
                        bChanged = True
                        Exit For
                    End If
                Next

                'Raise the "DataReceived" event.
                If bChanged Then

                    'Check whether the K1200 horn should be actuated.
                    If Not Data_Fields(14).Trim.ToUpper = s(14).Trim.ToUpper And Not Data_Fields(14).Trim.ToUpper = "" And Not Data_Fields(14).Trim.ToUpper.Contains("#") Then
                        If s(14).Trim.ToUpper <> "" Then
                            If Data_Fields(14).Trim.ToUpper = "OFF" And s(14).Trim.ToUpper = "ON" Then
                                RaiseEvent DataEvent("HornOn_TALRENIXHockey")
                            End If
                        End If
                    End If

                    'If home score changed, the home team scored. Raise DataEvent- HomeGoal_TALRENIXHockey 
                    If Not Data_Fields(2).Trim.ToUpper = s(2).Trim.ToUpper And Not Data_Fields(2).Trim.ToUpper = "" And Not Data_Fields(2).Trim.ToUpper.Contains("#") Then
                        If s(2).Trim.ToUpper <> "" Then
                            Try
                                ' A goal event needs the score to rise by exactly 1. A drop or a
                                ' jump of 2 or more, such as a correction, raises nothing. A value
                                ' that does not convert to an integer throws, the exception is
                                ' swallowed, and no event fires.
                                Dim iPrev As Integer = CType(Data_Fields(2).Trim.ToUpper, Integer)
                                Dim iCur As Integer = CType(s(2).Trim.ToUpper, Integer)
                                If iCur > iPrev Then
                                    Dim iDiff As Integer = iCur - iPrev
                                    If iDiff = 1 Then
                                        RaiseEvent DataEvent("HomeGoal_TALRENIXHockey")
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If

                    'If guest score changed, the guest team scored. Raise DataEvent- GuestGoal_TALRENIXHockey
                    If Not Data_Fields(3).Trim.ToUpper = s(3).Trim.ToUpper And Not Data_Fields(3).Trim.ToUpper = "" And Not Data_Fields(3).Trim.ToUpper.Contains("#") Then
                        If s(3).Trim.ToUpper <> "" Then
                            Try
                                Dim iPrev As Integer = CType(Data_Fields(3).Trim.ToUpper, Integer)
                                Dim iCur As Integer = CType(s(3).Trim.ToUpper, Integer)
                                If iCur > iPrev Then
                                    Dim iDiff As Integer = iCur - iPrev
                                    If iDiff = 1 Then
                                        RaiseEvent DataEvent("GuestGoal_TALRENIXHockey")
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If


                    'If period changed, new period
                    If Not Data_Fields(1).Trim.ToUpper = s(1).Trim.ToUpper And Not Data_Fields(1).Trim.ToUpper = "" And Not Data_Fields(1).Trim.ToUpper.Contains("#") Then
                        If s(1).Trim.ToUpper <> "" Then
                            Select Case s(1).Trim
                                Case "1" : RaiseEvent DataEvent("1stPeriodStarted_TALRENIXHockey")
                                Case "2" : RaiseEvent DataEvent("2ndPeriodStarted_TALRENIXHockey")
                                Case "3" : RaiseEvent DataEvent("3rdPeriodStarted_TALRENIXHockey")
                                Case "4" : RaiseEvent DataEvent("4thPeriodStarted_TALRENIXHockey")
                                Case "5" : RaiseEvent DataEvent("5thPeriodStarted_TALRENIXHockey")
                                Case "6" : RaiseEvent DataEvent("6thPeriodStarted_TALRENIXHockey")
                                Case "7" : RaiseEvent DataEvent("7thPeriodStarted_TALRENIXHockey")
                                Case "8" : RaiseEvent DataEvent("8thPeriodStarted_TALRENIXHockey")
                                Case "9" : RaiseEvent DataEvent("9thPeriodStarted_TALRENIXHockey")
                            End Select
                            If IsNumeric(s(1).Trim) Then
                                Dim iP As Integer = 0
                                Dim bNotInteger As Boolean = False
                                Try
                                    iP = CType(s(1).Trim, Integer)
                                Catch ex As Exception
                                    bNotInteger = True
                                End Try
                                If iP >= 1 And Not bNotInteger Then
                                    If iP Mod 2 = 0 Then
                                        RaiseEvent DataEvent("EvenPeriod_TALRENIXHockey")
                                    Else
                                        RaiseEvent DataEvent("OddPeriod_TALRENIXHockey")
                                    End If
                                End If
                            End If
                        End If
                    End If

                    'If ClockRunning changed from False to True, or visa-versa
                    If Not Data_Fields(15).Trim.ToUpper = s(15).Trim.ToUpper And Not Data_Fields(15).Trim.ToUpper = "" And Not Data_Fields(15).Trim.ToUpper.Contains("#") Then
                        If s(15).Trim.ToUpper <> "" Then
                            If s(15).Trim.ToUpper = "T" Then
                                'Clock started raise "GameClockStarted_TALRENIXHockey"
                                RaiseEvent DataEvent("GameClockStarted_TALRENIXHockey")
                            ElseIf s(15).Trim.ToUpper = "F" Then
                                'Clock stopped
                                RaiseEvent DataEvent("GameClockStopped_TALRENIXHockey")
                            End If
                        End If
                    End If

                    'If EndOfPeriod is changed from F to T means end of period.  Text will appear and clock will be zero.
                    If Not Data_Fields(17).Trim.ToUpper = s(17).Trim.ToUpper And Not Data_Fields(17).Trim.ToUpper = "" And Not Data_Fields(17).Trim.ToUpper.Contains("#") Then
                        If s(17).Trim.ToUpper <> "" Then
                            If s(17).Trim.ToUpper = "T" Then RaiseEvent DataEvent("EndOfPeriod_TALRENIXHockey")
                        End If
                    End If

                    'Assume there can be no more than 2 penalties per team.
                    Dim iPenHome As Integer = 0
                    Dim iPenGuest As Integer = 0
                    If Not s(7).Trim = "" Then iPenHome += 1
                    If Not s(9).Trim = "" Then iPenHome += 1

                    If Not s(11).Trim = "" Then iPenGuest += 1
                    If Not s(13).Trim = "" Then iPenGuest += 1

                    ' Convert.ToDateTime reads a time such as "1:30" as a time of day, so a larger
                    ' remaining penalty time gives larger Ticks and the comparisons below pick the
                    ' longer penalty. A blank or unparsable time leaves the default DateTime,
                    ' whose Ticks is 0, and the branches below treat 0 as "no penalty in that
                    ' slot".
                    Dim dt1, dt2, dt3, dt4 As DateTime
                    If Not s(11).Trim = "" Then
                        Try
                            dt1 = Convert.ToDateTime(s(11).Trim)
                        Catch ex As Exception
                        End Try
                    End If
                    If Not s(13).Trim = "" Then
                        Try
                            dt2 = Convert.ToDateTime(s(13).Trim)
                        Catch ex As Exception
                        End Try
                    End If
                    If Not s(7).Trim = "" Then
                        Try
                            dt3 = Convert.ToDateTime(s(7).Trim)
                        Catch ex As Exception
                        End Try
                    End If
                    If Not s(9).Trim = "" Then
                        Try
                            dt4 = Convert.ToDateTime(s(9).Trim)
                        Catch ex As Exception
                        End Try
                    End If

                    'Home has more penalties than guests. Home just got a penalty.
                    If iPenHome > iPenGuest And s(15).Trim.ToUpper = "T" Then 'Clock is Running
                        s(20) = "F"
                        s(21) = "T"
                        s(22) = ""
                        If iPenHome - iPenGuest = 2 Then
                            If dt3.Ticks > dt4.Ticks Then
                                s(23) = s(7)
                            Else
                                s(23) = s(9)
                            End If
                        ElseIf iPenHome - iPenGuest = 1 And iPenGuest = 0 Then
                            If dt3.Ticks > dt4.Ticks Then
                                s(23) = s(7)
                            Else
                                s(23) = s(9)
                            End If
                        ElseIf iPenHome - iPenGuest = 1 And iPenGuest > 0 Then
                            'Get longest penalty
                            If dt3.Ticks > dt4.Ticks Then 'This is the most recent penalty
                                If dt1.Ticks > 0 And dt2.Ticks = 0 Then 'Only one guest penalty recorded
                                    If dt4.Ticks >= dt1.Ticks Then
                                        'Home penalty expires after guest penalty
                                        s(23) = s(7).Trim
                                    Else
                                        'Guest penalty expires after home penalty (home penalty is now about to come off)
                                        s(23) = s(9)
                                    End If
                                ElseIf dt2.Ticks > 0 And dt1.Ticks = 0 Then
                                    'Only one guest penalty recorded
                                    If dt4.Ticks >= dt2.Ticks Then
                                        'Home penalty expires after guest penalty
                                        s(23) = s(7).Trim
                                    Else
                                        'Guest penalty expires after home penalty (home penalty is now about to come off)
                                        s(23) = s(9)
                                    End If
                                End If
                            Else
                                'Second home penalty is the most recent penalty
                                If dt1.Ticks > 0 And dt2.Ticks = 0 Then 'Only one guest penalty recorded
                                    If dt3.Ticks >= dt1.Ticks Then
                                        'Guest penalty expires after home penalty 
                                        s(23) = s(9).Trim
                                    Else
                                        'Home penalty expires after guest penalty (guest penalty is now about to come off)
                                        s(23) = s(7)
                                    End If
                                ElseIf dt2.Ticks > 0 And dt1.Ticks = 0 Then
                                    'Only one guest penalty recorded
                                    If dt3.Ticks >= dt2.Ticks Then
                                        'Home penalty expires after guest penalty
                                        s(23) = s(9).Trim
                                    Else
                                        'Guest penalty expires after home penalty (guest penalty is now about to come off)
                                        s(23) = s(7).Trim
                                    End If
                                End If
                            End If
                        End If

                    ElseIf iPenGuest > iPenHome And s(15).Trim.ToUpper = "T" Then 'Clock is Running
                        'Guests have more penalties than home. Guest just got a penalty.
                        s(20) = "T"
                        s(21) = "F"
                        s(23) = ""
                        If iPenGuest - iPenHome = 2 Then
                            If dt1.Ticks > dt2.Ticks Then
                                s(22) = s(11)
                            Else
                                s(22) = s(13)
                            End If
                        ElseIf iPenGuest - iPenHome = 1 And iPenHome = 0 Then
                            If dt1.Ticks > dt2.Ticks Then
                                s(22) = s(11)
                            Else
                                s(22) = s(13)
                            End If
                        ElseIf iPenGuest - iPenHome = 1 And iPenHome > 0 Then
                            'Get longest penalty
                            If dt1.Ticks > dt2.Ticks Then 'This is the most recent penalty
                                If dt3.Ticks > 0 And dt4.Ticks = 0 Then 'Only one home penalty recorded
                                    If dt2.Ticks >= dt3.Ticks Then
                                        'GUEST penalty expires after HOME penalty
                                        s(22) = s(11).Trim
                                    Else
                                        'HOME penalty expires after GUEST penalty (GUEST penalty is now about to come off)
                                        s(22) = s(13)
                                    End If
                                ElseIf dt4.Ticks > 0 And dt3.Ticks = 0 Then
                                    'Only one home penalty recorded
                                    If dt2.Ticks >= dt4.Ticks Then
                                        'Guest penalty expires after Home
                                        s(22) = s(11).Trim
                                    Else
                                        'home penalty expires after Guest
                                        s(22) = s(13)
                                    End If
                                End If
                            Else
                                'Guest penalty is most recent penalty
                                If dt3.Ticks > 0 And dt4.Ticks = 0 Then
                                    If dt1.Ticks >= dt3.Ticks Then
                                        'guest pen expires after home pen
                                        s(22) = s(13).Trim
                                    Else
                                        'home pen expires after guest pen (home pen is about to come off)
                                        s(22) = s(11)
                                    End If
                                ElseIf dt4.Ticks > 0 And dt3.Ticks = 0 Then
                                    If dt1.Ticks >= dt4.Ticks Then
                                        'guest pen expires after home pen
                                        s(22) = s(13).Trim
                                    Else
                                        'home pen expires after guest pen (home pen is about to come off)
                                        s(22) = s(11)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        s(20) = "F"
                        s(21) = "F"
                        s(22) = ""
                        s(23) = ""
                    End If

                    '18  |  Home Name  |  The home team's name
                    '19  |  Guest Name   |  The guest team's name
                    'These are user entered only.  Console cannot add names.  Verify that fields are empty though in case games start abnormally.

                    If s(20) = "T" And Data_Fields(20) = "F" And s(21) = "F" And Data_Fields(21) = "F" Then
                        RaiseEvent DataEvent("HomePowerPlayStarted_TALRENIXHockey")
                    ElseIf s(20) = "F" And Data_Fields(20) = "T" And s(21) = "F" And Data_Fields(21) = "F" Then
                        RaiseEvent DataEvent("HomePowerPlayStopped_TALRENIXHockey")
                    End If

                    If s(21) = "T" And Data_Fields(21) = "F" And s(20) = "F" And Data_Fields(20) = "F" Then
                        RaiseEvent DataEvent("GuestPowerPlayStarted_TALRENIXHockey")
                    ElseIf s(21) = "F" And Data_Fields(21) = "T" And s(20) = "F" And Data_Fields(20) = "F" Then
                        RaiseEvent DataEvent("GuestPowerPlayStopped_TALRENIXHockey")
                    End If

                    ' Names come only from 'h'/'g' packets, so the previous names are carried into
                    ' the new field set.
                    If Not String.IsNullOrEmpty(Data_Fields(18)) Then
                        'If we have the penalty ID check string, don't update the name in the scoreboard-- user-entered will take precedence
                        s(18) = Data_Fields(18)
                    End If

                    If Not String.IsNullOrEmpty(Data_Fields(17)) Then
                        'If we have the penalty ID check string, don't update the name in the scoreboard-- user-entered will take precedence
                        s(19) = Data_Fields(19)
                    End If

                    ' This second check ignores case and surrounding spaces. DataReady fires only
                    ' if the finished field set differs from the previous one.
                    bChanged = False
                    For i As Integer = 0 To Data_Fields.Length - 1
                        If Not s(i).Trim.ToUpper = Data_Fields(i).Trim.ToUpper Then
                            bChanged = True
                            Exit For
                        End If
                    Next

                    ' Data_Fields now refers to the array passed to DataReady. The next status
                    ' packet replaces it, but name packets change it in place.
                    Data_Fields = s

                    If bChanged Then
                        RaiseEvent DataReady(Data_Fields)
                    End If
                End If

            Case Asc("h"), Asc("H")
                'Home name text
                Dim sTxt As String = ""
                ' The name is every byte after the type byte up to, but not including, the
                ' checksum and ETX. Unlike status packets, no colon or zero-byte handling is
                ' applied.
                For i As Integer = 2 To b.Length - 3
                    sTxt &= Chr(b(i))
                Next
                If Not Data_Fields(18) = sTxt Then
                    Data_Fields(18) = sTxt
                    RaiseEvent DataReady(Data_Fields)
                End If

            Case Asc("g"), Asc("G")
                'Guest name text
                Dim sTxt As String = ""
                For i As Integer = 2 To b.Length - 3
                    sTxt &= Chr(b(i))
                Next
                If Not Data_Fields(19) = sTxt Then
                    Data_Fields(19) = sTxt
                    RaiseEvent DataReady(Data_Fields)
                End If

        End Select
    End Sub
    ''' <summary>
    ''' The results come back through the two ByRef arguments.
    ''' The high bit on the first byte means the clock is stopped, and on the second byte it means
    ''' ':' instead of '.'. Example: ':', '4', '8', '5', none with the high bit, give "4.85" and
    ''' "T".
    ''' </summary>
    Private Sub FigureOutClock(ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte, ByRef sClockText As String, ByRef sClockRunningText As String)
        Dim s1, s2, s3, s4 As String
        s1 = "" : s2 = "" : s3 = "" : s4 = ""
        sClockText = "" : sClockRunningText = ""
        If b1 > 128 Then
            '0 | GameClock  | Example: 4.852 Where the "." indicates that the clock is running. When the "." is replaced by a ":" the clock has stopped. Must add maximum 2 colons ":" back in.
            '15 | ClockRunning   | Message Key. True or False
            sClockRunningText = "F"
            b1 -= 128
        Else
            sClockRunningText = "T"
        End If
        ' A colon in a digit position means no digit, so it is dropped instead of shown.
        If b1 = Asc(":"c) Then s1 = "" Else s1 = Chr(b1)
        If b2 > 128 Then
            b2 -= 128
            s2 = Chr(b2) & ":"
        Else
            s2 = Chr(b2) & "."
        End If
        If b3 > 128 Then
            b3 -= 128
            s3 = Chr(b3)
        Else
            s3 = Chr(b3)
        End If
        If b4 > 128 Then
            b4 -= 128
        End If
        If b4 = Asc(":"c) Then s4 = "" Else s4 = Chr(b4)
        sClockText = s1 & s2 & s3 & s4
    End Sub
End Class
