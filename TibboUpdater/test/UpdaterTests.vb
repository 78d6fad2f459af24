Public Class UpdaterTests
    Implements IClassFixture(Of StandInUnits)

    Private ReadOnly Units As StandInUnits

    Public Sub New(units As StandInUnits)
        Me.Units = units
    End Sub

    ''' <summary>
    ''' The BlockingCollection lets a test wait with a timeout for answers raised on another thread,
    ''' and it gets one "mac ip" entry per AnswerArrival.
    ''' </summary>
    Private Shared Function Answers(updater As CTibboUpdate) As BlockingCollection(Of String)
        Dim got As New BlockingCollection(Of String)
        AddHandler updater.AnswerArrival, Sub(mac, ip, data) got.Add(mac & " " & ip)
        Return got
    End Function

    ''' <summary>
    ''' Adding i \ 128 shifts the pattern in each 128-byte block, so packets of different blocks
    ''' differ: byte 1 is 7, but byte 128 is (896 + 1) Mod 256 = 129, not 0.
    ''' </summary>
    Private Shared Function FirmwareFile(length As Integer) As String
        Dim bytes(length - 1) As Byte
        For i As Integer = 0 To length - 1
            bytes(i) = CByte((i * 7 + i \ 128) Mod 256)
        Next
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, bytes)
        Return file
    End Function

    <Fact>
    Public Sub SearchForUnitsListsEveryUnitAndSearchForUnitOnlyTheOneAsked()
        Dim updater As New CTibboUpdate()
        Dim got As BlockingCollection(Of String) = Answers(updater)
        updater.SearchForUnits()
        ' The fixed wait gives both units time to answer before UnitList is read.
        Thread.Sleep(500)
        Assert.True(updater.UnitList.Contains(StandInUnits.Nc9200Mac))
        Assert.True(updater.UnitList.Contains(StandInUnits.Nc9300Mac))
        Assert.Contains(StandInUnits.Nc9200Mac & " 127.0.0.12", got.ToArray())

        updater.SearchForUnit("127.0.0.13")
        Thread.Sleep(500)
        ' Matching a one-element array shows that a directed search replaces the list and does not
        ' add to the earlier entries.
        Assert.Equal(New Object() {StandInUnits.Nc9300Mac}, updater.UnitList.ToArray())
        updater.Close()
    End Sub

    <Fact>
    Public Sub RequesteXtededRaisesTheUnitsInfoWithTheFirstCounter()
        Dim updater As New CTibboUpdate()
        Dim info As New BlockingCollection(Of String)
        AddHandler updater.XInfoArrival, Sub(mac, ip, data) info.Add(mac & " " & ip & " " & data)
        updater.TargetMac = StandInUnits.Nc9200Mac
        updater.RequesteXteded()
        Dim s As String = Nothing
        Assert.True(info.TryTake(s, 2000))
        Assert.Equal(StandInUnits.Nc9200Mac & " 127.0.0.12 1.0/1/NC9200 stand-in|00000001", s)
        updater.Close()
    End Sub

    <Fact>
    Public Sub UnitCommandsReachTheUnitAndTheirAnswersArrive()
        Dim updater As New CTibboUpdate()
        Dim got As BlockingCollection(Of String) = Answers(updater)
        ' Lines printed by earlier tests on the shared units are skipped by starting Printed after
        ' this count.
        Dim before As Integer = Units.Count
        updater.TargetMac = StandInUnits.Nc9300Mac
        updater.SetIp("127.0.0.99")
        Assert.True(Units.Printed("IP set to 127.0.0.99", before))
        Dim commands As Action() = {AddressOf updater.SendFactoryReset, AddressOf updater.SendReboot, AddressOf updater.RequestQuery,
            AddressOf updater.RequestQueryF, AddressOf updater.RequestUpdate, AddressOf updater.SendTerminate, AddressOf updater.SendTerminateN}
        Dim s As String = Nothing
        For Each command As Action In commands
            command()
            ' Taking exactly one answer per command keeps each answer matched to the command that
            ' caused it.
            Assert.True(got.TryTake(s, 2000))
            Assert.Equal(StandInUnits.Nc9300Mac & " 127.0.0.13", s)
        Next
        Assert.True(Units.Printed(StandInUnits.Nc9300Mac & " (127.0.0.13): factory reset", before))
        Assert.True(Units.Printed(StandInUnits.Nc9300Mac & " (127.0.0.13): reboots", before))
        ' The expected counter follows from this updater's order of sends: SetIp carries 1, the
        ' seven commands carry 2 to 8, so SendTerminateN sends 00000008.
        Assert.True(Units.Printed("]N|00000008", before))
        updater.Close()
    End Sub

    <Fact>
    Public Sub UploadApplicationSendsTheFileInTextPacketsOfItsBytesEachTimeFromCounterZero()
        Dim file As String = FirmwareFile(300)
        Dim updater As New CTibboUpdate()
        updater.TargetMac = StandInUnits.Nc9200Mac
        ' The unit stops an upload whose packets do not count from 0.
        For upload As Integer = 1 To 2
            Assert.True(updater.UploadApplication(file, "127.0.0.12"))
            ' Image deletes the file it reads, so the second pass compares against the image of
            ' the second upload.
            Assert.Equal(IO.File.ReadAllBytes(file), Units.Image(StandInUnits.Nc9200Mac))
        Next
        updater.Close()
    End Sub

    <Fact>
    Public Sub UploadFirmwareSendsTheFileInBinaryPacketsAndFinishes()
        Dim file As String = FirmwareFile(256)
        Dim updater As New CTibboUpdate()
        Dim resends As Integer = -1
        ' Starting at -1 means a result of 0 shows that the event was raised and reported no
        ' resends.
        AddHandler updater.UploadFinished, Sub(n) resends = n
        updater.TargetMac = StandInUnits.Nc9200Mac
        Assert.True(updater.UploadFirmware(file, "127.0.0.12"))
        Assert.Equal(0, resends)
        Assert.Equal(IO.File.ReadAllBytes(file), Units.Image(StandInUnits.Nc9200Mac))
        updater.Close()
    End Sub

    <Fact>
    Public Sub UploadFirmwareNC9300SendsExactlyTheBytesRead()
        Dim file As String = FirmwareFile(300)
        Dim updater As New CTibboUpdate()
        Dim tries As New List(Of Integer)
        AddHandler updater.UploadTry, Sub(n, msg) tries.Add(n)
        updater.TargetMac = StandInUnits.Nc9300Mac
        Assert.True(updater.UploadFirmwareNC9300(file, "127.0.0.13"))
        Assert.Equal(New Integer() {11, -1}, tries.ToArray())
        Assert.Equal(IO.File.ReadAllBytes(file), Units.Image(StandInUnits.Nc9300Mac))
        updater.Close()
    End Sub

    <Fact>
    Public Sub UploadFirmwarePacketsCarryMacCounterAndDataAreResentAfterFiveSecondsAndStopAtC()
        ' A unit of the test's own on 127.0.0.15 answers the query, lets the first packet go
        ' unanswered once (the updater resends after its fixed 5 s) and stops the upload at the second.
        Const mac As String = "0.36.119.0.0.15"
        Dim file As String = FirmwareFile(300)
        Dim enc As Text.Encoding = Text.Encoding.GetEncoding(1252)
        Dim packets As New List(Of Byte())
        Using unit As New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.15"), 65535))
            Dim fake As New Thread(
                Sub()
                    Dim from As IPEndPoint = Nothing
                    Do
                        Dim d As Byte() = unit.Receive(from)
                        Dim s As String = enc.GetString(d)
                        If s.Contains("]EC|") Then Exit Do
                        If s.Contains("]D") Then packets.Add(d)
                        ' Trace: the query gets A; the first D packet is left unanswered; its
                        ' resend makes the count 2 and gets A; the next packet makes it 3 and gets
                        ' C.
                        If packets.Count = 1 AndAlso s.Contains("]D") Then Continue Do
                        Dim answer As Byte() = enc.GetBytes("_[" & mac & "]" & If(packets.Count = 3, "C", "A"))
                        unit.Send(answer, answer.Length, from)
                    Loop
                End Sub)
            fake.Start()
            Dim updater As New CTibboUpdate()
            Dim errors As New List(Of String)
            AddHandler updater.UploadError, Sub(e) errors.Add(e)
            updater.TargetMac = mac
            ' The upload is expected to return False once the unit answers C, and Join returning
            ' within two seconds shows the updater then sent the EC message that ends the listener
            ' loop.
            Assert.False(updater.UploadFirmware(file, "127.0.0.15"))
            Assert.True(fake.Join(2000))
            Assert.Equal(New String() {"Enheten avbröt uppdateringen. (C)"}, errors.ToArray())
            updater.Close()
        End Using
        Dim bytes As Byte() = IO.File.ReadAllBytes(file)
        Dim header As Byte() = enc.GetBytes("_[" & mac & "]D")
        ' The first packet and its resend both carry counter 0, and the packet after them carries
        ' counter 1.
        Dim counters As Integer() = {0, 0, 1}
        Assert.Equal(3, packets.Count)
        For i As Integer = 0 To 2
            ' Each packet is the header, the counter as two bytes (high, then low) and the 128
            ' file bytes from 128 × counter, so counter 1 carries bytes 128 to 255.
            Assert.Equal(header.Concat({CByte(0), CByte(counters(i))}).Concat(bytes.Skip(128 * counters(i)).Take(128)).ToArray(), packets(i))
        Next
    End Sub

    <Fact>
    Public Sub SuggestIPKeepsThreeOctetsAndIntToStrGivesTheHighThenTheLowByte()
        Dim updater As New CTibboUpdate()
        Assert.Equal("192.168.1.", updater.SuggestIP("192.168.1.20"))
        ' An address without three dots gives an empty suggestion.
        Assert.Equal("", updater.SuggestIP("192.168.1"))
        ' 300 is 1 × 256 + 44, giving the characters 1 and 44.
        Assert.Equal(ChrW(1) & ChrW(44), updater.IntToStr(300))
        ' &H10005 gives 0 and 5, so the bits above the low 16 are dropped.
        Assert.Equal(ChrW(0) & ChrW(5), updater.IntToStr(&H10005))
        updater.Close()
    End Sub
End Class
