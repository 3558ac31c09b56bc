''' <summary>
''' Drives a clsConsole with packets built by Frame and records what it raises: a snapshot of each
''' DataReady field array in ready, and every raised event as a string in raised, in order. xUnit
''' builds a fresh instance for each test, so both lists start empty. Status bodies are assembled
''' from the constants below. BadInput supplies malformed byte sequences that must raise nothing.
''' The assertions pin field positions, event order, and the suppression of repeated output.
''' </summary>
Public Class clsConsoleTests
    ' Status bytes 11-17 (unused) and 18-21 (shots: home 12, guest 18).
    Private Const Filler As String = "-------1218"
    ' Status bytes 22-41: two penalties a team, each a 2-byte number and a 3-byte time.
    Private Const NoPenalties As String = "                    "
    ''' <summary>
    ''' One home penalty fills the first 5-byte slot, and 15 spaces blank the other three slots,
    ''' keeping the block at 20 bytes.
    ''' </summary>
    Private Const HomePenalty As String = "12" & ChrW(&HB2) & ChrW(&HB0) & "0" & "               "
    ''' <summary>
    ''' The body is 42 characters, so Frame makes 45 bytes: STX at index 0, the body at 1 to 42, the
    ''' checksum at 43 and the terminator at 44. BadInput depends on these positions.
    ''' </summary>
    Private Const Status As String = "t" & ":485" & "1" & " 0 0" & Filler & NoPenalties & "@"
    Private ReadOnly con As New clsConsole
    Private ReadOnly raised As New List(Of String)
    Private ReadOnly ready As New List(Of String())

    Public Sub New()
        AddHandler con.DataReady, Sub(f)
                                      ' Clone stores the fields as they stood when raised, so
                                      ' later packets cannot alter what the assertions inspect.
                                      ready.Add(CType(f.Clone(), String()))
                                      raised.Add("DataReady")
                                  End Sub
        AddHandler con.DataEvent, Sub(d) raised.Add(d)
        AddHandler con.ChangeDrawSpeed, Sub(h) raised.Add("ChangeDrawSpeed " & h)
    End Sub

    ''' <summary>
    ''' STX, the body (type byte and payload), the checksum as the console computes it, ETX.
    ''' </summary>
    Private Shared Function Frame(ByVal body As String) As Byte()
        Dim b As New List(Of Byte) From {2}
        For Each ch As Char In body
            b.Add(CByte(AscW(ch)))
        Next
        ' The sum includes the leading 2. For "hHAWKS" it is 488, and 488 And 127 gives 104, which
        ' is kept because it is not below 32.
        Dim sum As Integer = b.Sum(Function(x) CInt(x)) And 127
        b.Add(CByte(If(sum < 32, sum + 32, sum)))
        b.Add(13)
        Return b.ToArray
    End Function

    <Fact>
    Public Sub StatusPacketFillsTheFields()
        Dim body As String = "t" & ":485" & "2" & ChrW(&HB0) & "5" & " 3" & Filler & HomePenalty & "A"
        Array.ForEach(Frame(body), AddressOf con.PassByte)
        Assert.Equal({"4.85", "2", "105", " 3", "12", "18", "12", "2:00", "  ", "   ", "  ", "   ", "  ", "   ",
                      "ON", "T", "2nd", "F", "#", "#", "F", "T", "", "2:00"}, Assert.Single(ready))
    End Sub

    <Fact>
    Public Sub NamePacketsSetTheNamesAndStatusPacketsKeepThem()
        Array.ForEach(Frame("hHAWKS"), AddressOf con.PassByte)
        Array.ForEach(Frame("gBEARS"), AddressOf con.PassByte)
        Array.ForEach(Frame(Status), AddressOf con.PassByte)
        ' Each name packet raises DataReady on its own. The last check expects a status packet to
        ' leave both names in fields 18 and 19.
        Assert.Equal(3, ready.Count)
        Assert.Equal("HAWKS", ready(0)(18))
        Assert.Equal("BEARS", ready(1)(19))
        Assert.Equal({"HAWKS", "BEARS"}, ready(2).Skip(18).Take(2))
    End Sub

    <Fact>
    Public Sub GameEventsFollowTheChanges()
        Dim packets() As String = {
            "t" & "1" & ChrW(&HB2) & "00" & "1" & " 0 0" & Filler & NoPenalties & "@",
            "t" & ChrW(&HB1) & ChrW(&HB1) & "57" & "1" & " 1 0" & Filler & NoPenalties & "@",
            "t" & ChrW(&HB2) & ChrW(&HB0) & "00" & "2" & " 1 0" & Filler & NoPenalties & "E",
            "t" & "1" & ChrW(&HB9) & "59" & "2" & " 1 2" & Filler & HomePenalty & "@",
            "t" & "1" & ChrW(&HB9) & "30" & "2" & " 1 3" & Filler & NoPenalties & "@"}
        For Each p As String In packets
            Array.ForEach(Frame(p), AddressOf con.PassByte)
        Next
        ' Within each packet, the game events come before that packet's DataReady. The first
        ' packet raises only DataReady.
        Assert.Equal({"DataReady",
                      "HomeGoal_TALRENIXHockey", "GameClockStopped_TALRENIXHockey", "DataReady",
                      "HornOn_TALRENIXHockey", "2ndPeriodStarted_TALRENIXHockey", "EvenPeriod_TALRENIXHockey",
                      "EndOfPeriod_TALRENIXHockey", "DataReady",
                      "GameClockStarted_TALRENIXHockey", "GuestPowerPlayStarted_TALRENIXHockey", "DataReady",
                      "GuestGoal_TALRENIXHockey", "GuestPowerPlayStopped_TALRENIXHockey", "DataReady"}, raised)
    End Sub

    <Fact>
    Public Sub DrawSpeedIsHighOnlyWhileTheClockRunsInTenths()
        For Each clock As String In {":485", ":475", ChrW(&HBA) & "475", "1" & ChrW(&HB2) & "00"}
            Array.ForEach(Frame("t" & clock & "1" & " 0 0" & Filler & NoPenalties & "@"), AddressOf con.PassByte)
        Next
        ' Four packets yield just one True and then one False, so a packet that leaves the speed
        ' unchanged raises nothing.
        Assert.Equal({"ChangeDrawSpeed True", "ChangeDrawSpeed False"}, raised.Where(Function(r) r.StartsWith("Change")))
    End Sub

    <Fact>
    Public Sub PowerPlayLastsUntilTheShorterPenaltyOfTheTeamWithMoreEnds()
        ' Home 1:30; guest 1:00 and then 2:00. At 1:00 the guests are back to four on four.
        Dim penalties As String = "12" & ChrW(&HB1) & ChrW(&HB3) & "0" & "     " &
                                  " 7" & ChrW(&HB1) & ChrW(&HB0) & "0" & " 9" & ChrW(&HB2) & ChrW(&HB0) & "0"
        Array.ForEach(Frame("t" & ":485" & "1" & " 0 0" & Filler & penalties & "@"), AddressOf con.PassByte)
        ' Field 22 is expected to be the guest's shorter 1:00 penalty, not the home 1:30, matching
        ' the rule in the test's name.
        Assert.Equal({"T", "F", "1:00", ""}, Assert.Single(ready).Skip(20))
    End Sub

    Public Shared ReadOnly Property BadInput As IEnumerable(Of Object())
        Get
            Dim badChecksum() As Byte = Frame(Status)
            ' Index 43 is the checksum byte. Its value is at most 127, so adding 1 cannot overflow
            ' the byte.
            badChecksum(43) += CByte(1)
            ' The two short cases give 33 and 43 bytes, both under the 45 of a full status frame.
            Return {New Object() {"wrong checksum", badChecksum},
                    New Object() {"bytes outside STX..ETX", Frame(Status).Skip(1).ToArray},
                    New Object() {"ETX before any STX", New Byte() {13}},
                    New Object() {"zero byte", Frame(Status.Replace("-------", "--" & ChrW(0) & "----"))},
                    New Object() {"too short", Frame(Status.Substring(0, 30))},
                    New Object() {"43 bytes in all", Frame(Status.Substring(0, 40))}}
        End Get
    End Property

    <Theory, MemberData(NameOf(BadInput))>
    Public Sub BadInputIsDroppedQuietly(ByVal name As String, ByVal bytes() As Byte)
        Array.ForEach(bytes, AddressOf con.PassByte)
        ' Dropped input must raise neither DataReady nor any event, and name identifies the
        ' failing case in the report.
        Assert.True(raised.Count = 0, name)
    End Sub

    <Fact>
    Public Sub TheSameStatusTwiceRaisesDataReadyOnce()
        Array.ForEach(Frame(Status), AddressOf con.PassByte)
        Array.ForEach(Frame(Status), AddressOf con.PassByte)
        ' Only the first packet raises DataReady, because the second identical packet changes no
        ' field.
        Assert.Single(ready)
    End Sub
End Class
