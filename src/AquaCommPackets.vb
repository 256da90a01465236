' Turns bytes received over a serial link into framed packets, describes each one for logging and
' reacts to the commands it carries, which drives a connection state machine and a firmware
' transfer. Received bytes enter through AddToRemainingBytes, are appended to RemainingBytes,
' split into Packet objects in PacketList by decodeRemaining, and then handled in arrival order by
' AnalysePackets. AnalysePackets calls getPacketString before executePacketAction, so the text
' reflects the status before the packet changes it. The module-level status is shared by the
' describer, the handler and the LED timer callback. Controller frames get a reply only when their
' address is 253, and firmware packets come from MainWindow.mainWindow.fwBundle.
Imports System.Threading

Module AquaCommPackets

    ''' <summary>
    ''' Session state. A command 8 poll moves CONNECTING to CONNECTED, and each REQ_ value selects
    ''' the byte sent back to later polls.
    ''' </summary>
    Enum enmStatus
        NONE = 0
        SCANNING = 1
        CONNECTING = 2
        CONNECTED = 3
        REQ_FW = 4
        REQ_AQDATA_VER = 5
        REQ_AQDATA = 6
        REQ_TEST = 7
    End Enum

    ''' <summary>
    ''' INTEST makes the first poll that completes a connection move the status straight on to
    ''' REQ_TEST.
    ''' </summary>
    Enum EOLStatus
        NONE = 0
        INTEST = 1
    End Enum

    ''' <summary>
    ''' Created on the first received chunk while CONNECTING and reused for every later chunk.
    ''' </summary>
    Private ledTimer As Timers.Timer
    ''' <summary>
    ''' Written through SetStatus and by executePacketAction. It is read there, in getPacketString
    ''' and in SwitchOffLED, which runs on the timer's thread.
    ''' </summary>
    Private status As enmStatus = enmStatus.NONE
    Public statusEOL As EOLStatus = EOLStatus.NONE
    ''' <summary>
    ''' First-in, first-out queue that decodeRemaining fills and AnalysePackets drains.
    ''' </summary>
    Public PacketList As New List(Of Packet)
    ''' <summary>
    ''' Received bytes not yet used by a complete frame. A frame split across several reads is
    ''' decoded once its tail arrives.
    ''' </summary>
    Public RemainingBytes As New List(Of Byte)

    Public Sub SetStatus(ByVal newStatus As enmStatus)

        status = newStatus

    End Sub

    Public Function GetStatus() As enmStatus

        Return status

    End Function

    ''' <summary>
    ''' One decoded frame. The payload buffer has a fixed size whatever PayLen says.
    ''' </summary>
    Public Class Packet

        Private AddressValue As Byte
        Private CmdValue As Byte
        Private PayLenValue As Byte
        ''' <summary>
        ''' Upper bound 64 gives 65 slots, indices 0 to 64. Slots past the received payload read as
        ''' 0, and any index above 64 throws.
        ''' </summary>
        Private PayLoadValue(64) As Byte
        Private CRCValue As Byte

        Public Property Address As Byte
            Get
                Return AddressValue
            End Get
            Set(ByVal value As Byte)
                AddressValue = value
            End Set
        End Property

        Public Property Command As Byte
            Get
                Return CmdValue
            End Get
            Set(ByVal value As Byte)
                CmdValue = value
            End Set
        End Property

        Public Property PayLen As Byte
            Get
                Return PayLenValue
            End Get
            Set(ByVal value As Byte)
                PayLenValue = value
            End Set
        End Property

        ''' <summary>
        ''' Default property, so packet(i) reads payload byte i. It does not check the index against
        ''' PayLen.
        ''' </summary>
        Default Public Property PayLoadItem(ByVal index As Integer) As Byte
            Get
                Return PayLoadValue(index)
            End Get
            Set(ByVal value As Byte)
                PayLoadValue(index) = value
            End Set
        End Property

        Public Property CRC As Byte
            Get
                Return CRCValue
            End Get
            Set(ByVal value As Byte)
                CRCValue = value
            End Set
        End Property

        Public Sub New()
            Address = 0
            Command = 0
            PayLen = 0
            CRC = 0
        End Sub

        ''' <summary>
        ''' Arguments in wire order; the payload is copied into the 65 slots, the rest stay 0. Bytes
        ''' past the 65th are not kept.
        ''' </summary>
        Public Sub New(ByVal address As Byte, ByVal command As Byte, ByVal payLen As Byte, ByVal payLoad() As Byte, ByVal crc As Byte)
            Me.Address = address
            Me.Command = command
            Me.PayLen = payLen
            Array.Copy(payLoad, PayLoadValue, Math.Min(payLoad.Length, PayLoadValue.Length))
            Me.CRC = crc
        End Sub

        ''' <summary>
        ''' Builds a log line. Address 0 frames are described as answers and any other address as
        ''' requests, and only address 253 gets ACK/NACK and poll detail. Besides returning text, it
        ''' writes console lines for ACK, NACK and poll replies.
        ''' </summary>
        Public Function getPacketString() As String

            Dim value As String = ""

            If Me.Address = 0 Then
                value = value & "ANSWER: "
                Select Case Me.Command
                    Case 0
                        ' ACK
                        If Me.PayLoadItem(0) = 85 Then
                            ' Plain assignment drops the "ANSWER: " prefix, so the result reads
                            ' "ACK, indirizzo 0".
                            value = "ACK"
                        Else
                            value = "NACK"
                        End If
                    Case 1
                        value = value & "Send code: " & Me.PayLoadItem(0).ToString

                    Case 2
                        value = value & "Send data: 0x" & Hex(Me.PayLoadItem(0)) & " 0x" & Hex(Me.PayLoadItem(1)) & " 0x" & Hex(Me.PayLoadItem(2)) & " 0x" & Hex(Me.PayLoadItem(3)) & " "
                        Select Case Me.PayLoadItem(0)

                            Case 0
                                ' Bytes 2 and 3 are a little-endian value. For example, 10 and 1
                                ' give 10 + 1 * 256 = 266. The literal 256 widens the sum to
                                ' Integer, so no Byte overflow occurs.
                                value = value & "encoded TEMPERATURE read " & (Me.PayLoadItem(2) + (Me.PayLoadItem(3) * 256)).ToString & "°C"
                            Case 1
                                value = value & "PH probe " & Me.PayLoadItem(1).ToString
                            Case 2
                                value = value & "CONDUCIVITY probe " & Me.PayLoadItem(1).ToString
                            Case 3
                                value = value & "RedOx probe " & Me.PayLoadItem(1).ToString
                            Case 4
                                value = value & "Umidity probe " & Me.PayLoadItem(1).ToString
                            Case 5
                                value = value & "DENSITY probe " & Me.PayLoadItem(1).ToString
                            Case 6
                                value = value & "LEVELS 0x" & Hex(Me.PayLoadItem(2))

                        End Select
                    Case 4
                        value = value & "Send output: 0x" & Hex(Me.PayLoadItem(0)) & " 0x" & Hex(Me.PayLoadItem(1)) & " 0x" & Hex(Me.PayLoadItem(2)) & " 0x" & Hex(Me.PayLoadItem(3))
                    Case 6
                        value = value & "Send UID: 0x" & Hex(Me.PayLoadItem(0)) & " 0x" & Hex(Me.PayLoadItem(1)) & " 0x" & Hex(Me.PayLoadItem(2)) & " 0x" & Hex(Me.PayLoadItem(3))
                    Case Else
                        value = value & "UNKNOWN"
                End Select
                value = value & ", indirizzo " & Me.Address.ToString

            Else
                Select Case Me.Command

                    Case 0
                        ' ACK or NACK received
                        If Me.Address = 253 Then
                            If Me.PayLoadItem(0) = 85 Then
                                value = value & "-----> ACK received: 0x" + Hex(Me.PayLoadItem(0))
                                Console.WriteLine("AquaComm GetPacketString: ACK received: 0x" + Hex(Me.PayLoadItem(0)))
                            Else
                                Console.WriteLine("AquaComm GetPacketString: NACK received: 0x" + Hex(Me.PayLoadItem(0)))
                                value = value & "-----> NACK received: 0x" + Hex(Me.PayLoadItem(0))
                            End If
                        Else
                            value = value & "-----> ACKNAK sent to address " & Me.Address.ToString
                        End If

                    Case 1
                        ' Asking code
                        If Me.Address = 253 Then
                            value = value & "-----> ASK: PC Client connection..."
                            value = value & vbCrLf + "=====> Sending back ACK..."
                        Else
                            value = value & "-----> ASK: Ask for code"
                        End If

                    Case 2
                        value = value & "-----> ASK: Ask for data "
                        Select Case Me.PayLoadItem(0)
                            Case 0
                                value = value & "TEMPERATURE probe " + Me.PayLoadItem(1).ToString
                            Case 1
                                value = value & "PH probe " + Me.PayLoadItem(1).ToString
                            Case 2
                                value = value & "CONDUCIVITY probe " + Me.PayLoadItem(1).ToString
                            Case 3
                                value = value & "RedOx probe " + Me.PayLoadItem(1).ToString
                            Case 4
                                value = value & "Umidity probe " + Me.PayLoadItem(1).ToString
                            Case 5
                                value = value & "DENSITY probe " + Me.PayLoadItem(1).ToString
                            Case 6
                                value = value & "LEVELS"
                        End Select

                    Case 3
                        ' Set output status
                        value = value & "-----> SET: Set output status"

                    Case 4
                        ' Get output status
                        value = value & "-----> GET: Get output status"

                    Case 5
                        ' Set new address
                        value = value & "-----> SET: Set new address"

                    Case 6
                        ' Get UID
                        value = value & "-----> GET: Get UID"

                    Case 7
                        ' Set UID
                        value = value & "-----> SET: Set UID"

                    Case 8
                        ' Answer to PC connection
                        If Me.Address = 253 Then
                            value = value & "-----> ASK: PC Client has request?"
                            ' Reads status before executePacketAction changes it, so the text
                            ' matches the reply built for this same poll. CONNECTING adds no reply
                            ' text.
                            If status = enmStatus.CONNECTING Then
                            ElseIf status = enmStatus.REQ_FW Then
                                value = value & vbCrLf + "=====> Sending back UPGFW request"
                                Console.WriteLine("AquaComm GetPacketString: sending UPGFW request")
                            Else
                                value = value & vbCrLf + "=====> Sending back No requests answer"
                                Console.WriteLine("AquaComm GetPacketString: sending back No Request")
                            End If
                        Else
                            value = value & "-----> ASK: Ask for code"
                        End If

                    Case 10

                        ' Bin Files Packet
                        If (Me.PayLoadItem(0) + (Me.PayLoadItem(1) * 256)) = MainWindow.mainWindow.fwBundle.getPacketsAmount Then
                            value = value & "-----> Last Packet sent (" & (Me.PayLoadItem(0) + (Me.PayLoadItem(1) * 256)).ToString & ")"
                        ElseIf (Me.PayLoadItem(0) + (Me.PayLoadItem(1) * 256)) Mod 50 = 0 Then
                            value = value & "-----> ASK: Ask for FW pck number: " & (Me.PayLoadItem(0) + (Me.PayLoadItem(1) * 256)).ToString
                        End If

                End Select

            End If
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Acts on one decoded packet. Address 0 frames are matched but trigger nothing. Controller
    ''' commands are acted on only from address 253, and the firmware and data commands also require
    ''' a matching status.
    ''' </summary>
    Public Sub executePacketAction(ByVal packet As Packet)

        ' Packet from CLIENT

        If packet.Address = 0 Then
            Select Case packet.Command
                Case 0, 1, 3, 4, 5, 6
                Case 2
                    Select Case packet.PayLoadItem(0)
                        Case 0, 1, 2, 3, 4, 5, 6
                    End Select
            End Select

            ' Packet from controller
        Else

            Select Case packet.Command
                Case 0
                    ' ACK or NACK answer from controller
                    If packet.Address = 253 Then
                        If packet.PayLoadItem(0) = 85 Then
                            MainWindow.mainWindow.ACKNAK_EventHandler(ACK_NACK.ACK)
                        Else
                            MainWindow.mainWindow.ACKNAK_EventHandler(ACK_NACK.NACK)
                        End If
                    End If

                Case 1
                    If packet.Address = 253 Then
                        ' Get code command
                        Serial.WriteACK_NACK(ACK_NACK.NACK, True)

                    End If

                Case 8
                    ' Answer to PC connection
                    If packet.Address = 253 Then

                        ' Two bytes are allocated, but the reply below sends a length of 1. In the
                        ' CONNECTING case byte 0 stays 0, so the first reply carries the same 0 as
                        ' CONNECTED.
                        Dim PayLoad(1) As Byte

                        ' Only CONNECTING changes status here. For example, REQ_FW answers 0x5A to
                        ' every poll until command 11 resets the status.
                        Select Case status

                            Case enmStatus.CONNECTING
                                status = enmStatus.CONNECTED
                                MainWindow.mainWindow.SetConnectingLEDColor(1)
                                MainWindow.mainWindow.SetbtnEnabled(False)
                                MainWindow.mainWindow.Setbtnfile(True)
                                ' Runs after CONNECTED has been set, so in end-of-line test mode
                                ' the next poll is answered with 0x9B.
                                If statusEOL = EOLStatus.INTEST Then
                                    status = enmStatus.REQ_TEST
                                End If
                            Case enmStatus.CONNECTED
                                PayLoad(0) = 0 'NOTHING
                            Case enmStatus.REQ_FW
                                PayLoad(0) = &H5A 'UPGFW
                            Case enmStatus.REQ_AQDATA_VER
                                PayLoad(0) = 1 ' send data version to update
                            Case enmStatus.REQ_AQDATA
                                PayLoad(0) = 2 ' if asked the wrong version sends a nack
                            Case enmStatus.REQ_TEST
                                PayLoad(0) = &H9B
                        End Select
                        ' Replies to address 0 with the same command number.
                        Serial.WriteAquaComm(0, packet.Command, 1, PayLoad)
                    End If

                Case 9
                    If packet.Address = 253 Then
                        Dim PayLoad(2) As Byte
                        ' Sends the packet count low byte first. For example, 300 packets become
                        ' 44 and 1. Three bytes are allocated and two are sent.
                        PayLoad(0) = MainWindow.mainWindow.fwBundle.getPacketsAmount() Mod 256
                        PayLoad(1) = MainWindow.mainWindow.fwBundle.getPacketsAmount() \ 256
                        Serial.WriteAquaComm(0, packet.Command, 2, PayLoad)
                    End If

                Case 10

                    If packet.Address = 253 And status = enmStatus.REQ_FW Then

                        ' Two bytes, low first. The largest possible value, 255 + 255 * 256 =
                        ' 65535, fits in UInt16.
                        Dim pckNum As UInt16 = packet.PayLoadItem(0) + (packet.PayLoadItem(1) * 256)
                        Console.WriteLine("AquaComm: request received for packet: " & pckNum.ToString)
                        ' The requested number is used directly as the index into the loader's
                        ' list.
                        Serial.WriteBinPacket(MainWindow.mainWindow.fwBundle.getPacket(pckNum))
                        ' For example, request 50 of 200 packets gives 50 * 100 / 200 = 25.
                        MainWindow.mainWindow.SetPrgActionProgress((pckNum * 100) / MainWindow.mainWindow.fwBundle.getPacketsAmount)

                        ' The action LED switches colour every ten requests: numbers 0 to 9 give
                        ' colour 1, 10 to 19 give colour 2, and so on.
                        If pckNum Mod 20 < 10 Then
                            MainWindow.mainWindow.SetActionLEDColor(1)
                        Else
                            MainWindow.mainWindow.SetActionLEDColor(2)
                        End If
                    End If

                Case 11

                    If packet.Address = 253 Then
                        ' End of the transfer. MsgBox blocks the calling thread until it is
                        ' dismissed, so packets still queued in PacketList wait. Either outcome
                        ' returns to CONNECTED, so later polls get reply 0.
                        MainWindow.mainWindow.SetPrgActionProgress(100)
                        If packet.PayLoadItem(0) = 85 Then
                            MsgBox("Firmware succesfully donwloaded" + vbCrLf + "Upgrading firmware, wait for the controller reboot" + vbCr + "This action may take up 1 minute...", MsgBoxStyle.Information, "AquaUpdater")
                        Else
                            MsgBox("Firmware download interrupted" + vbCrLf + "Communication error, check connections and try again", MsgBoxStyle.Critical, "AquaUpdater")
                        End If
                        SetStatus(enmStatus.CONNECTED)
                    End If

                Case 12

                    'used to ask for packets
                    If packet.Address = 253 And status = enmStatus.REQ_AQDATA_VER Then
                        ' Moves on to REQ_AQDATA, the only status in which command 13 is accepted.
                        SetStatus(enmStatus.REQ_AQDATA)

                    End If

                Case 13
                    ' AQ DATA ARRIVED

                    If packet.Address = 253 And status = enmStatus.REQ_AQDATA Then
                        ' The first three payload bytes are read into locals, and then the
                        ' exchange returns to CONNECTED.
                        Dim targetID As Byte
                        Dim numData As Byte
                        Dim numPacket As Byte

                        targetID = packet.PayLoadItem(0)
                        numData = packet.PayLoadItem(1)
                        numPacket = packet.PayLoadItem(2)


                        SetStatus(enmStatus.CONNECTED)

                    End If
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Entry point for received bytes. Decoding and every packet handler run synchronously on the
    ''' caller's thread before this returns.
    ''' </summary>
    Sub AddToRemainingBytes(ByVal bytes() As Byte)

        ' LED blink while connecting. Each chunk sets colour 1 and arms a 100 ms timer, and
        ' SwitchOffLED sets colour 2 unless the session has connected meanwhile. A chunk that
        ' arrives while the timer is armed does not restart it.
        If status = enmStatus.CONNECTING Then

            MainWindow.mainWindow.SetConnectingLEDColor(1)
            If IsNothing(ledTimer) Then
                ledTimer = New Timers.Timer
                ledTimer.Enabled = False
                AddHandler ledTimer.Elapsed, AddressOf SwitchOffLED

            End If
            If ledTimer.Enabled = False Then

                ledTimer.Interval = 100
                ledTimer.Enabled = True
                ledTimer.Start()
            End If
        End If
        For myVar = 0 To bytes.Length - 1
            RemainingBytes.Add(bytes(myVar))
        Next
        decodeRemaining()
        AnalysePackets()

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, because System.Timers.Timer raises Elapsed there. Stopping the
    ''' timer lets the next received chunk arm it again.
    ''' </summary>
    Private Sub SwitchOffLED(ByVal sender As Object, ByVal e As EventArgs)

        If status <> enmStatus.CONNECTED Then
            MainWindow.mainWindow.SetConnectingLEDColor(2)
        End If
        ledTimer.Stop()
        ledTimer.Enabled = False

    End Sub

    ''' <summary>
    ''' Frame layout: 85 start byte, address, command, payload length, payload, checksum byte.
    ''' Every complete frame is queued; bytes up to the end of the last one are dropped.
    ''' </summary>
    Public Sub decodeRemaining()
        ' Worked example with 85, 253, 8, 1, 0, c: dataLen is 1, the address is 253, the command
        ' is 8, the payload is {0} and the checksum is c. pktStart ends at 6, so all six bytes are
        ' removed.
        Dim receivedChecksum, dataLen, address, cmd As Byte
        Dim data() As Byte
        Dim pktStart As Integer
        Dim packet As Packet
        pktStart = -1

        For myPtr As Integer = 0 To RemainingBytes.Count - 1
            ' A start byte is used only if its length byte, three places later, has already
            ' arrived.
            If (RemainingBytes.Item(myPtr) = 85 AndAlso myPtr < RemainingBytes.Count - 3) Then
                dataLen = RemainingBytes.Item(myPtr + 3)

                ' The checksum sits at myPtr + dataLen + 4, so this is true only if the whole
                ' frame is buffered. Otherwise the bytes are kept for a later call.
                If (myPtr + dataLen + 3 < RemainingBytes.Count - 1) Then
                    ' A length of 0 gives an empty array. The same array is reused for each frame,
                    ' and the Packet constructor copies it into its own buffer.
                    ReDim Preserve data(dataLen - 1)
                    ' Advancing the For variable in the loop body skips over the frame. After the
                    ' checksum, Next moves to the first byte after it, so a payload byte of 85 is
                    ' not taken as a new start.
                    myPtr = myPtr + 1
                    address = RemainingBytes.Item(myPtr)
                    myPtr = myPtr + 1
                    cmd = RemainingBytes.Item(myPtr)
                    myPtr = myPtr + 1
                    For myPtr2 As Integer = 0 To dataLen - 1
                        myPtr = myPtr + 1
                        data(myPtr2) = RemainingBytes.Item(myPtr)
                    Next
                    myPtr = myPtr + 1
                    receivedChecksum = RemainingBytes.Item(myPtr)

                    pktStart = myPtr + 1
                    ' Arguments go in wire order: address, command, length, payload,
                    ' checksum.
                    packet = New Packet(address, cmd, dataLen, data, receivedChecksum)
                    PacketList.Add(packet)

                End If
            End If
        Next

        ' Only bytes up to the end of the last complete frame are removed. A trailing partial
        ' frame stays buffered, and when no frame completes nothing is removed.
        If pktStart >= 0 Then
            RemainingBytes.RemoveRange(0, pktStart)
        End If
    End Sub

    ''' <summary>
    ''' Handles queued packets oldest first until the queue is empty.
    ''' </summary>
    Public Sub AnalysePackets()

        While PacketList.Count > 0

            ' Called before executePacketAction so the logged reply reflects the status before this
            ' packet changes it.
            PacketList.Item(0).getPacketString()
            executePacketAction(PacketList.Item(0))
            ' Removed only after handling. The head of the queue is still the packet just handled,
            ' because nothing else here dequeues.
            PacketList.RemoveAt(0)
        End While

    End Sub


End Module
