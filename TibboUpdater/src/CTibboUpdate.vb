' Sends text commands of the form "_[MAC]letter|counter" over UDP to remote port 65535 and uploads
' files to units in 128-byte data packets that each wait for a reply. Every request sets chAction
' to the state it is waiting on. UdpReceived, the Received handler, clears chAction or replaces it
' when a reply arrives. The upload methods therefore poll chAction in sleep loops with 5000 ms
' timeouts. An upload first sends a query (Q or QF), then streams the file, then sends N and EC,
' raising UploadProgress and then UploadFinished or UploadError.
Imports cUDPSock


Public Class CTibboUpdate

    ' Declaration for UDP
    Private WithEvents SendUDP As cUDP

    ''' <summary>
    ''' Destination for RequestQuery and the other single commands; the upload methods overwrite it
    ''' with their sIp argument, and UploadFirmware sets it back to broadcast when a query attempt
    ''' times out.
    ''' </summary>
    Dim sTargetIP As String = "255.255.255.255"

    ''' <summary>
    ''' Values for iAction, which each upload sets at its start and sets back to acIdle before
    ''' sending the closing reboot.
    ''' </summary>
    Private Const acIdle As Integer = 0
    Private Const acUploadApp As Integer = 1
    Private Const acUploadFW As Integer = 2

    Dim iAction As Integer = acIdle
    ''' <summary>
    ''' Handshake state shared with UdpReceived: "?" while searching, "X", "Q", "QF" or "D" while
    ''' waiting for a reply, "C" or "S" when the unit answers with those letters, "TIMEOUT" when an
    ''' upload gives up, and "" when nothing is awaited.
    ''' </summary>
    Dim chAction As String = ""

    ''' <summary>
    ''' Answer letter of the most recent reply, quoted in the error raised when an upload is
    ''' aborted.
    ''' </summary>
    Dim sLastCommand As String

    Dim sTargetMac As String
    ''' <summary>
    ''' Sequence number appended after "|" on command packets; Cntr increments it before each use,
    ''' so the first command carries 00000001.
    ''' </summary>
    Dim iCntr As Integer = 0

    ''' <summary>
    ''' Data packet counter, reset to 0 at the start of each pass over the file and sent as two
    ''' bytes, high byte first.
    ''' </summary>
    Dim iDataCntr As Int16 = 0

    Private sLocalIp As String = ""

    Dim fs As System.IO.FileStream

    Dim alUnits As New ArrayList

    ''' <summary>
    ''' Local port "0" lets the operating system choose the port, and Bind opens the socket.
    ''' ListenOnIP is not set here; the search and X methods set it from LocalIp before they rebind.
    ''' </summary>
    Public Sub New(Optional ByVal sLocalIp As String = "")
        Me.LocalIp = sLocalIp
        Me.SendUDP = New cUDPSock.cUDP
        Me.SendUDP.LocalPort = "0"
        Me.SendUDP.RemoteHost = Me.sTargetIP
        Me.SendUDP.RemotePort = "65535"

        ' Bind the SendUDP object on the localcomputer, using an automatically assigned portnumber
        Me.SendUDP.Bind()
    End Sub


    Public Function SuggestIP(ByVal sLocalIp As String) As String
        Dim aIP As String() = Split(sLocalIp, ".")
        If aIP.Length = 4 Then
            Return String.Join(".", aIP, 0, 3) & "."
        Else
            Return ""
        End If
    End Function

    ' Broadcast search
    Public Sub SearchForUnits()
        ' clear detected units
        alUnits.Clear()
        ' With "?" set, UdpReceived adds the MAC of every reply to alUnits. Nothing waits here, so
        ' callers must read UnitList after replies have had time to arrive.
        Me.chAction = "?"

        Me.SendUDP.ListenOnIP = Me.sLocalIp
        Me.SendUDP.LocalPort = "0"
        ' Rebinding after ListenOnIP is set makes the search go out through the interface chosen
        ' in LocalIp.
        Me.SendUDP.Bind()
        For izz = 1 To 1

            Me.SendUDP.RemoteHost = "255.255.255.255"
            Me.SendUDP.RemotePort = "65535"
            Me.SendUDP.LocalPort = "0"
            Me.SendUDP.ListenOnIP = Me.sLocalIp
            Me.SendUDP.Send("_?")
        Next

    End Sub

    ''' <summary>
    ''' Same as SearchForUnits, but the "_?" probe goes to one address instead of the broadcast
    ''' address.
    ''' </summary>
    Public Sub SearchForUnit(ByVal sTargetIp As String)
        ' clear detected units
        alUnits.Clear()
        Me.chAction = "?"

        Me.SendUDP.ListenOnIP = Me.sLocalIp
        Me.SendUDP.LocalPort = "0"
        Me.SendUDP.Bind()

        For izz = 1 To 1
            Me.SendUDP.RemoteHost = sTargetIp
            Me.SendUDP.RemotePort = "65535"
            Me.SendUDP.LocalPort = "0"
            Me.SendUDP.ListenOnIP = Me.sLocalIp
            Me.SendUDP.Send("_?")
        Next
    End Sub


    Public Property LocalIp() As String
        ' LocalIp holds the IP number of the Nic that you would like to use for communication.
        ' Setting LocalIp to "" will usually mean "Let the operating system decide for me - which IP should be used for communication"
        ' Setting LocalIp to an actual available IP on the computer, will force the application to utilize that particular interface for communication.
        Get
            Return Me.sLocalIp
        End Get
        Set(ByVal Value As String)
            sLocalIp = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy; the next search clears it.
    ''' </summary>
    Public ReadOnly Property UnitList() As ArrayList
        Get
            Return Me.alUnits
        End Get
    End Property

    Public Property TargetMac() As String
        Get
            Return sTargetMac
        End Get
        Set(ByVal Value As String)
            sTargetMac = Value
        End Set
    End Property

    ''' <summary>
    ''' The X reply makes UdpReceived raise XInfoArrival with the text after the answer letter. The
    ''' socket is rebound on LocalIp before sending.
    ''' </summary>
    Public Sub RequesteXteded(Optional ByVal sBroadcastAdress As String = "255.255.255.255")
        chAction = "X"

        Me.SendUDP.RemoteHost = sBroadcastAdress
        Me.SendUDP.RemotePort = "65535"
        Me.SendUDP.LocalPort = "0"
        Me.SendUDP.ListenOnIP = Me.sLocalIp
        Me.SendUDP.Bind()
        Me.SendUDP.Send("_[" & sTargetMac & "]X|" & Cntr())
    End Sub

    ''' <summary>
    ''' RequestQuery, RequestQueryF, RequestUpdate, SendTerminate and SendTerminateN all send to
    ''' sTargetIP. Each sets chAction to its own letter, but UdpReceived only clears "Q" and "QF",
    ''' which the uploads wait on.
    ''' </summary>
    Public Sub RequestQuery()
        chAction = "Q"

        Me.SendUDP.RemoteHost = sTargetIP
        Me.SendUDP.RemotePort = "65535"
        Me.SendUDP.Send("_[" & sTargetMac & "]Q|" & Cntr())
    End Sub

    Public Sub RequestQueryF()
        chAction = "QF"

        Me.SendUDP.RemoteHost = sTargetIP
        Me.SendUDP.RemotePort = "65535"
        Me.SendUDP.Send("_[" & sTargetMac & "]QF|" & Cntr())
    End Sub

    Public Sub RequestUpdate()
        chAction = "U"

        Me.SendUDP.RemoteHost = sTargetIP
        Me.SendUDP.RemotePort = "65535"
        Me.SendUDP.Send("_[" & sTargetMac & "]U|" & Cntr())
    End Sub

    Public Sub SendTerminate()
        chAction = "T"

        Me.SendUDP.RemoteHost = sTargetIP
        Me.SendUDP.RemotePort = "65535"
        Me.SendUDP.Send("_[" & sTargetMac & "]T|" & Cntr())
    End Sub

    Public Sub SendTerminateN()
        chAction = "N"

        Me.SendUDP.RemoteHost = sTargetIP
        Me.SendUDP.RemotePort = "65535"
        Me.SendUDP.Send("_[" & sTargetMac & "]N|" & Cntr())
    End Sub

    ''' <summary>
    ''' SendReboot and SendFactoryReset clear chAction, so no reply is awaited.
    ''' </summary>
    Public Sub SendReboot()
        chAction = ""

        Me.SendUDP.RemoteHost = sTargetIP
        Me.SendUDP.RemotePort = "65535"
        Me.SendUDP.Send("_[" & sTargetMac & "]EC|" & Cntr())
    End Sub

    Public Sub SendFactoryReset()
        chAction = ""

        Me.SendUDP.RemoteHost = sTargetIP
        Me.SendUDP.RemotePort = "65535"
        Me.SendUDP.Send("_[" & sTargetMac & "]FR|" & Cntr())
    End Sub

    '*********** application
    Public Event UploadTry(ByVal iTry As Integer, ByVal sMsg As String)
    Public Event UploadProgress(ByVal iPosition As Integer)
    Public Event UploadFinished(ByVal iResends As Integer)
    Public Event UploadError(ByVal sError As String)
    Public Event XInfoArrival(ByVal sMac As String, ByVal sIp As String, ByVal sInfo As String)
    Public Event AnswerArrival(ByVal sMac As String, ByVal sIp As String, ByVal sData As String)

    Public Function UploadApplication(ByVal sFilename As String, Optional ByVal sIp As String = "255.255.255.255") As Boolean
        Dim sData, sLine As String
        Dim iLen, iStarted As Int32
        Dim abLine(127) As Byte
        Dim iRetry As Int32

        Me.sTargetIP = sIp
        Me.iAction = acUploadApp

        ' Waits up to 5000 ms for any reply to Q. On timeout it shows a message box and exits with
        ' the default False, without raising UploadError.
        Me.RequestQuery()
        iStarted = Environment.TickCount
        While (Me.chAction = "Q")
            Threading.Thread.Sleep(10)

            If Environment.TickCount > iStarted + 5000 Then
                MsgBox("Timeout vid kommunikation. Försök igen.", vbOKOnly + vbCritical + vbDefaultButton1, "Timeout")
                Exit Function
            End If
        End While

        Me.fs = System.IO.File.OpenRead(sFilename)
        Me.iDataCntr = 0
        Dim iBytesTotal As Integer = 0

        ' The loop continues while a full 128 bytes were read. A file whose size is a multiple of
        ' 128 therefore ends with a packet carrying only the header and counter.
        Do
            iLen = Me.fs.Read(abLine, 0, 128)
            ' Adds 128 even for a short final read, so a 300-byte file reports progress of 128,
            ' 256 and 384.
            iBytesTotal += 128

            sLine = System.Text.Encoding.GetEncoding(1252).GetString(abLine, 0, iLen)
            Dim iTry As Integer = 0

            ' The packet is "_[", the MAC, "]D", two characters from DataCntr, then the
            ' Windows-1252 text of the chunk.
            sData = "_[" & Me.sTargetMac & "]D" & Me.DataCntr() & sLine
' A resend reuses sData with the same counter. iTry allows three resends per packet, four sends in
' all. iRetry counts resends over the whole file and is passed to UploadFinished.
Send:
            Me.chAction = "D"
            Me.SendUDP.RemotePort = "65535"
            Me.SendUDP.RemoteHost = sIp
            Me.SendUDP.Send(sData)
            iStarted = Environment.TickCount
            While (Me.chAction = "D")
                Threading.Thread.Sleep(1)
                If (Environment.TickCount > iStarted + 5000) Then
                    iTry += 1
                    iRetry += 1
                    If iTry > 3 Then
                        RaiseEvent UploadError("Timeout")
                        Me.chAction = "TIMEOUT"
                        Exit While
                    Else
                        GoTo Send
                    End If
                End If
            End While

            ' Stops when the unit answered C or S, or when the packet timed out.
            If Me.chAction = "C" Or Me.chAction = "TIMEOUT" Or Me.chAction = "S" Then
                Exit Do
            End If

            RaiseEvent UploadProgress(iBytesTotal)

        Loop While iLen = 128

        Me.fs.Close()

        ' On success it sends N, then EC, and raises UploadFinished. Otherwise it still sends EC
        ' and reports the last answer letter.
        If Me.chAction <> "C" And Me.chAction <> "TIMEOUT" And Me.chAction <> "S" Then
            Me.SendTerminateN()

            Me.iAction = acIdle
            Me.SendReboot()
            RaiseEvent UploadFinished(iRetry)
            Return True
        Else
            Me.iAction = acIdle
            Me.SendReboot()
            RaiseEvent UploadError("Enheten avbröt uppdateringen. (" & sLastCommand & ")")
            Return False
        End If
    End Function


    '*********** firmware
    Private Function Asc8(ByVal value As String) As Integer
        ' Returns the Windows-1252 value of the first character, or 0 for an empty string.
        Dim b() As Byte = System.Text.Encoding.GetEncoding(1252).GetBytes(value)
        If b.Length > 0 Then
            Return b(0)
        Else
            Return 0
        End If
    End Function

    Public Function UploadFirmware(sFilename As String, Optional ByVal sIp As String = "255.255.255.255") As Boolean
        Dim iLen, iStarted As Int32
        Dim abLine(127) As Byte
        Dim iRetry As Int32
        Dim aTransmitFw As Byte()
        Dim iBytesTotal As Integer = 0
        Dim b As Byte
        Dim i As Int32
        ' Decremented at each Restart, so the query runs up to 11 times (iTries 10 down to 0), and
        ' UploadTry reports 0 through 10.
        Dim iTries As Integer = 11

        Me.sTargetIP = sIp

Restart:
        iTries -= 1
        RaiseEvent UploadTry(10 - iTries, "")
        Me.iAction = acUploadFW
        Me.RequestQueryF()
        iStarted = Environment.TickCount
        While (Me.chAction = "QF")
            Threading.Thread.Sleep(10)

            If Environment.TickCount > iStarted + 5000 Then
                If iTries > 0 Then
                    ' Every retry after a query timeout goes to the broadcast address, whatever
                    ' sIp was.
                    Me.sTargetIP = "255.255.255.255"
                    GoTo Restart
                End If
                MsgBox("Timeout vid kommunikation. Försök igen.", vbOKOnly + vbCritical + vbDefaultButton1, "Timeout")
                Exit Function
            End If
        End While

        Me.fs = System.IO.File.OpenRead(sFilename)
        Me.iDataCntr = 0
        iBytesTotal = 0

        Do
            iLen = Me.fs.Read(abLine, 0, 128)
            iBytesTotal += 128

            Dim iTry As Integer = 0

            ' Layout: "_[" + MAC + "]D" + 2 counter bytes + the data bytes read, 128 but in the last
            ' packet. A 12-character MAC gives 146 bytes for a full packet.
            ReDim aTransmitFw(Me.sTargetMac.Length + iLen + 2 + 2 + 2 - 1)
            ' Index trace for a 12-character MAC: the MAC fills 2–13, "]" is at 14, "D" at 15, the
            ' counter at 16–17, and the data at 18–145, because i keeps advancing while data is
            ' copied at i + 4.
            i = 2

            aTransmitFw(0) = Asc("_")
            aTransmitFw(1) = Asc("[")
            For Each ch As Char In Me.sTargetMac
                aTransmitFw(i) = Me.Asc8(ch)
                i += 1
            Next
            aTransmitFw(i) = Asc("]")
            aTransmitFw(i + 1) = Asc("D")

            Dim aCntr() As Byte
            ' High byte first: counter 258 is sent as 1, 2.
            aCntr = Me.DataCntrB()
            aTransmitFw(i + 2) = aCntr(0)
            aTransmitFw(i + 3) = aCntr(1)

            For Each b In abLine.Take(iLen)
                aTransmitFw(i + 4) = b
                i += 1
            Next
Send:
            Me.chAction = "D"
            Me.SendUDP.RemoteHost = sTargetIP
            Me.SendUDP.RemotePort = "65535"
            ' Sends raw bytes, unlike the string packets of the other two uploads.
            Me.SendUDP.Send(aTransmitFw)
            iStarted = Environment.TickCount
            While (Me.chAction = "D")
                Threading.Thread.Sleep(1)
                If (Environment.TickCount > iStarted + 5000) Then
                    iTry += 1
                    ' iRetry is not reset by Restart, so UploadFinished reports resends from all
                    ' passes.
                    iRetry += 1
                    If iTry > 3 Then
                        Me.chAction = "TIMEOUT"
                        If iTries > 0 Then
                            ' A packet timeout restarts from the query. The counter is reset to 0
                            ' and the file is closed and reopened, so the whole file is sent again.
                            Me.fs.Close()
                            GoTo Restart
                        End If
                        RaiseEvent UploadError("Timeout")
                        GoTo Done
                    Else
                        GoTo Send
                    End If
                End If
            End While

            ' Progress is raised before the abort check, so the packet that brought C or S is
            ' still reported.
            RaiseEvent UploadProgress(iBytesTotal)
            If Me.chAction = "C" Or Me.chAction = "TIMEOUT" Or Me.chAction = "S" Then
                Exit Do
            End If
        Loop While iLen = 128

Done:
        Me.fs.Close()

        If Me.chAction <> "C" And Me.chAction <> "TIMEOUT" And Me.chAction <> "S" Then
            Me.SendTerminateN()
            Me.iAction = acIdle
            Me.SendReboot()
            RaiseEvent UploadFinished(iRetry)
            Return True
        Else
            Me.iAction = acIdle
            Me.SendReboot()
            RaiseEvent UploadError("Enheten avbröt uppdateringen. (" & sLastCommand & ")")
            Return False
        End If
    End Function

    'NC9300
    Public Function UploadFirmwareNC9300(sFilename As String, Optional ByVal sIp As String = "255.255.255.255") As Boolean
        Dim sData, sLine As String
        Dim iLen, iStarted As Int32
        Dim abLine(128) As Byte
        Dim iRetry As Int32
        Dim iBytesTotal As Integer = 0
        Dim iTries As Integer = 11
        ' The 11 marks the start. Each pass then reports 10 - iTries before the decrement, so the
        ' first pass reports -1 and later passes report 0, 1 and so on.
        RaiseEvent UploadTry(11, "Initierar firmwareuppladdning...")
Restart:
        RaiseEvent UploadTry(10 - iTries, "")
        iTries -= 1

        Me.sTargetIP = sIp
        Me.iAction = acUploadFW

        ' Every attempt sends U and pauses 2000 ms before sending the QF query.
        Me.RequestUpdate()
        Threading.Thread.Sleep(2000)

        Me.RequestQueryF()
        iStarted = Environment.TickCount
        While (Me.chAction = "QF")
            Threading.Thread.Sleep(10)

            If Environment.TickCount > iStarted + 5000 Then
                RaiseEvent UploadTry(10 - iTries, "Timeout vid kommunikation. Försöker igen...")
                If iTries > 0 Then
                    GoTo Restart
                Else
                    MsgBox("Timeout vid kommunikation. Försök igen.", vbOKOnly + vbCritical + vbDefaultButton1, "Timeout")
                    Exit Function
                End If
            End If
        End While

        Me.fs = System.IO.File.OpenRead(sFilename)
        Me.iDataCntr = 0
        iBytesTotal = 0

        Do
            iLen = Me.fs.Read(abLine, 0, 128)
            iBytesTotal += 128

            sLine = System.Text.Encoding.GetEncoding(1252).GetString(abLine, 0, iLen)
            Dim iTry As Integer = 0

            sData = "_[" & Me.sTargetMac & "]D" & Me.DataCntr() & sLine
            Console.WriteLine("Ut <- " & sData.Length.ToString())
SendF:
            Me.chAction = "D"
            Me.SendUDP.RemoteHost = sIp
            Me.SendUDP.RemotePort = "65535"
            Me.SendUDP.Send(sData)
            iStarted = Environment.TickCount
            ' This wait has no Sleep, so it spins until a reply arrives or 5000 ms pass.
            While (Me.chAction = "D")
                If (Environment.TickCount > iStarted + 5000) Then
                    iTry += 1
                    iRetry += 1
                    If iTry > 3 Then
                        ' UploadError is raised on every packet give-up, even when a restart
                        ' follows.
                        RaiseEvent UploadError("Timeout")
                        Me.chAction = "TIMEOUT"
                        If iTries > 0 Then
                            Me.fs.Close()
                            GoTo Restart
                        End If

                        GoTo Done
                    Else
                        RaiseEvent UploadTry(0, "Pakettimeout. Försöker igen...")
                        GoTo SendF
                    End If
                End If
            End While

            RaiseEvent UploadProgress(iBytesTotal)

            If Me.chAction = "C" Or Me.chAction = "TIMEOUT" Or Me.chAction = "S" Then
                Exit Do
            End If
        Loop While iLen = 128

Done:
        Me.fs.Close()

        If Me.chAction <> "C" And Me.chAction <> "TIMEOUT" And Me.chAction <> "S" Then
            Me.SendTerminateN()
            Me.iAction = acIdle
            Me.SendReboot()
            RaiseEvent UploadFinished(iRetry)
            Return True
        Else
            Me.iAction = acIdle
            Me.SendReboot()
            RaiseEvent UploadError("Enheten avbröt uppdateringen. (" & sLastCommand & ")")
            Return False
        End If
    End Function


    Public Sub Close()
        Me.SendUDP.Close()
    End Sub

    ''' <summary>
    ''' Pads to eight digits, so 7 gives "00000007"; values with more digits are not padded.
    ''' </summary>
    Private Function Cntr() As String
        iCntr += 1
        Dim sRet As String
        sRet = iCntr.ToString
        For i As Integer = 1 To 8 - Len(iCntr.ToString)
            sRet = "0" & sRet
        Next
        Return sRet
    End Function

    ''' <summary>
    ''' Returns the value before incrementing, so the first packet carries Chr(0) &amp; Chr(0).
    ''' </summary>
    Private Function DataCntr() As String
        Dim sRet As String = IntToStr(iDataCntr)
        iDataCntr += 1
        Console.WriteLine("cntr: " & iDataCntr.ToString())
        Return sRet
    End Function

    Private Function DataCntrB() As Byte()
        ' GetBytes returns the two bytes in machine order; reversing gives high byte first on
        ' little-endian machines, the same order as IntToStr.
        Dim BA As Byte() = BitConverter.GetBytes(iDataCntr)
        Array.Reverse(BA, 0, BA.Length)
        iDataCntr += 1
        Console.WriteLine("cntr: " & iDataCntr.ToString())

        Return BA
    End Function


    ''' <summary>
    ''' Takes the MAC from between the first "[" and the first "]", the answer letter just after
    ''' "]", and the rest after that. For the sample above this gives "00A0BB000005", "A" and
    ''' "|6FF80CCC65@...". Packets without both brackets are ignored.
    ''' </summary>
    Private Sub UdpReceived(ByVal sData As String) Handles SendUDP.Received
        Dim sMac, sAnsw, sCntr As String
        Dim i, x As Integer
        'xtreme:                _[00A0BB000005]A|6FF80CCC65@5;00A0BB00006B#V5.6;5.7/A
        i = InStr(sData, "[")
        x = InStr(sData, "]")
        If i = 0 Or x = 0 Then Exit Sub
        sMac = Mid(sData, i + 1, x - i - 1)
        sAnsw = Mid(sData, x + 1, 1)

        sCntr = Mid(sData, x + 2, Len(sData))

        Console.WriteLine("In -> " & sAnsw & " Data: " & sCntr)

        ' Any reply in a waiting state clears chAction, whatever its letter; this releases the
        ' upload wait loops. "?" is left set, so every reply adds a MAC, including repeats from
        ' the same unit.
        Select Case chAction
            Case "X"
                chAction = ""
                RaiseEvent XInfoArrival(sMac, SendUDP.RemoteHost, sCntr)
            Case "Q"
                chAction = ""

            Case "QF"
                chAction = ""
            Case "D"
                chAction = ""
            Case "?"
                alUnits.Add(sMac)
        End Select

        If sAnsw = "A" Then
            RaiseEvent AnswerArrival(sMac, SendUDP.RemoteHost, sCntr)
        End If

        ' C and S are checked after the Select, so they override the cleared state and make the
        ' upload loops stop.
        If sAnsw = "C" Then
            chAction = "C"
        End If

        If sAnsw = "S" Then
            chAction = "S"
        End If

        sLastCommand = sAnsw
    End Sub


    ''' <summary>
    ''' Splits the low 16 bits into two characters, high byte first: 300 gives Chr(1) &amp; Chr(44).
    ''' Higher bits are dropped.
    ''' </summary>
    Public Function IntToStr(ByVal v As Integer) As String
        Dim Nibh, Nibl As Integer
        Dim res As String = ""
        ' calculate the low and high byte value

        Nibl = v And 255
        Nibh = (v And &HFF00) >> 8

        res = Chr(Nibh) & Chr(Nibl)
        IntToStr = res
    End Function


    ''' <summary>
    ''' Sends "A", the MAC, "//", the new address and the counter to sTargetIP, without the "_["
    ''' prefix used elsewhere; chAction is cleared, so no reply is awaited.
    ''' </summary>
    Public Sub SetIp(ByVal sIP As String)
        chAction = ""
        Me.SendUDP.RemoteHost = sTargetIP
        Me.SendUDP.RemotePort = "65535"
        Me.SendUDP.Send("A" & sTargetMac & "//" & sIP & "|" & Cntr())
    End Sub


End Class
