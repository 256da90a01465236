Imports System.IO.Ports

''' <summary>
''' The one serial port of the session: settings, opening and closing, and the AquaComm frames
''' written to the controller. Received bytes go to AquaCommPackets.
''' </summary>
Module Serial

    ''' <summary>
    ''' Same values as MainWindow's Code_ACK and Code_NAK.
    ''' </summary>
    Enum ACK_NACK
        ACK = 0
        NACK = 1
    End Enum

    Private Const STX As Byte = 85
    Private port As New SerialPort
    Public SerialPorts() As String
    Public isSerialPortSet As Boolean = False

    Public Sub ReadPortNames()

        SerialPorts = SerialPort.GetPortNames()

    End Sub

    ''' <summary>
    ''' Only a name listed by ReadPortNames is taken; anything else, Nothing included, leaves the
    ''' port unset.
    ''' </summary>
    Public Sub SetSerialPort(ByVal value As String)

        isSerialPortSet = SerialPorts.Contains(value)
        If isSerialPortSet Then
            port.PortName = value
        End If

    End Sub

    Public Sub CommPortSetup()

        port.BaudRate = 115200
        port.DataBits = 8
        port.Parity = Parity.None
        port.StopBits = StopBits.One
        port.Handshake = Handshake.None

    End Sub

    Public Sub OpenSerial()

        port.Open()

    End Sub

    ''' <summary>
    ''' Also removes the receive handler, so the next connection registers it only once.
    ''' </summary>
    Public Sub CloseSerial()

        RemoveHandler port.DataReceived, AddressOf DataReceived
        port.Close()

    End Sub

    Public Sub StartReceivingAquaComm()

        AddHandler port.DataReceived, AddressOf DataReceived

    End Sub

    ''' <summary>
    ''' Raised on a thread-pool thread, not the UI thread.
    ''' </summary>
    Private Sub DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)

        Dim received(port.BytesToRead - 1) As Byte
        ReDim Preserve received(port.Read(received, 0, received.Length) - 1)
        AquaCommPackets.AddToRemainingBytes(received)

    End Sub

    ''' <summary>
    ''' Frame: 85, address, command, length, payload(0) to payload(length - 1), then the XOR of every
    ''' earlier byte.
    ''' </summary>
    Public Sub WriteAquaComm(ByVal address As Byte, ByVal command As Byte, ByVal length As Byte, ByVal payload() As Byte)

        Dim frame(length + 4) As Byte
        frame(0) = STX
        frame(1) = address
        frame(2) = command
        frame(3) = length
        Array.Copy(payload, 0, frame, 4, length)
        For c As Integer = 0 To length + 3
            frame(length + 4) = frame(length + 4) Xor frame(c)
        Next
        port.Write(frame, 0, frame.Length)

    End Sub

    ''' <summary>
    ''' Command 0 with 85 for ACK or &amp;HAA for NACK; an answer goes to address 0, anything else to 253.
    ''' </summary>
    Public Sub WriteACK_NACK(ByVal code As ACK_NACK, ByVal answer As Boolean)

        Dim payload(0) As Byte
        payload(0) = If(code = ACK_NACK.ACK, 85, &HAA)
        WriteAquaComm(If(answer, 0, 253), 0, 1, payload)

    End Sub

    ''' <summary>
    ''' Writes a FirmwareLoader frame as it is.
    ''' </summary>
    Public Sub WriteBinPacket(ByVal packet() As Byte)

        port.Write(packet, 0, packet.Length)

    End Sub

End Module
