' Splits a firmware file into 200-byte chunks and wraps each one in a frame for command 10. The
' frame holds the start byte, address 0, the command, the payload length, a two-byte packet
' number, the data, a two-byte CRC and a final XOR checksum. CreateFWPackets must run before
' getPacketsAmount or getPacket, because it builds the list they read. Packet numbers inside the
' frames start at 1, while the list index starts at 0. tempCreateFw writes a test file to the same
' path.
Imports System.IO

Public Class FirmwareLoader
    Private fd As FileStream
    Private reader As BinaryReader
    Private fileName As String
    Private buffer() As Byte
    Private packets As ArrayList
    ''' <summary>
    ''' Number of data bytes per frame. Only the last frame can be shorter.
    ''' </summary>
    Private Const PCK_LENGTH As Integer = 200
    Private Const STX As Integer = 85
    Private Const CMD_SEND_PKT As Integer = 10

    Sub New(ByVal file As String)
        Me.fileName = file

    End Sub

    ''' <summary>
    ''' Writes to the path given to the constructor. Pass i writes i bytes cycling through 48 to 79
    ''' and then a 0, so the file holds the sum of i + 1 for i = 1 to 100, which is 5150 bytes.
    ''' </summary>
    Public Sub tempCreateFw(ByVal name As String)

        Dim writer As BinaryWriter
        Try
            fd = New FileStream(Me.fileName, FileMode.CreateNew)
            writer = New BinaryWriter(fd)


            ' ReDim buffer(i) makes i + 1 bytes, so each pass writes i pattern bytes and a
            ' trailing 0. Any exception, including the file already existing under CreateNew, closes
            ' the stream and goes on to the caller.
            For i As Integer = 1 To 100

                ReDim buffer(i)
                For myvar As Integer = 0 To (i - 1)
                    buffer(myvar) = (myvar Mod 32) + 48
                Next
                writer.Write(buffer)
            Next
            writer.Flush()
            fd.Close()


        Catch ex As Exception
            If fd IsNot Nothing Then fd.Close()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns False only when the file cannot be opened, after showing the error.
    ''' </summary>
    Public Function CreateFWPackets() As Boolean

        Dim pktNum As Integer = 0
        Try
            fd = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "ERROR")
            Return False
        End Try

        packets = New ArrayList
        reader = New BinaryReader(fd)

        Do
            buffer = reader.ReadBytes(PCK_LENGTH)
            If buffer.Length > 0 Then
                pktNum = pktNum + 1
                packets.Add(createPacket(buffer, pktNum))
            End If
        Loop While buffer.Length >= PCK_LENGTH
        fd.Close()

        Return True

    End Function

    ''' <summary>
    ''' Frame length is data + 9, and the length byte is data + 4, which covers the packet number,
    ''' the data and the CRC. For 200 bytes the length byte is 204 and the frame is 209 bytes.
    ''' Packet numbers above 65535 wrap in two bytes.
    ''' </summary>
    Private Function createPacket(ByVal array() As Byte, ByVal pkt_num As Integer) As Byte()

        Dim tempArray() As Byte, crc16 As UInt16
        Dim tot_len, data_len, tempcrc As Integer
        Dim myChecksum As Byte
        tot_len = array.Length + 9
        data_len = array.Length + 4
        ReDim tempArray(tot_len - 1)
        myChecksum = 0
        tempArray(0) = STX
        tempArray(1) = 0
        tempArray(2) = CMD_SEND_PKT
        tempArray(3) = data_len Mod 256
        tempArray(4) = pkt_num Mod 256
        tempArray(5) = pkt_num \ 256

        tempcrc = 6

        For c As Integer = 0 To tempcrc - 1
            myChecksum = myChecksum Xor tempArray(c)
        Next

        For c As Integer = 0 To array.Length - 1
            myChecksum = myChecksum Xor array(c)
            tempArray(tempcrc) = array(c)
            tempcrc = tempcrc + 1
        Next

        ' The second argument is the last index, so the CRC covers the six header bytes and all
        ' the data.
        crc16 = Get_CRC16(tempArray, tempcrc - 1)
        tempArray(tempcrc) = crc16 Mod 256
        myChecksum = myChecksum Xor tempArray(tempcrc)
        tempArray(tempcrc + 1) = crc16 \ 256
        myChecksum = myChecksum Xor tempArray(tempcrc + 1)
        tempArray(tempcrc + 2) = myChecksum

        Return tempArray

    End Function

    ''' <summary>
    ''' CRC is computed byte by byte from 0xFFFF, with no table. Each step swaps the halves, XORs in
    ''' the byte, then folds with shifts that UInt16 truncates to 16 bits.
    ''' </summary>
    Private Function Get_CRC16(ByVal p() As Byte, ByVal n As Integer) As UInt16

        Dim crc_16 As UInt16
        Dim ind As Integer
        ind = 0
        crc_16 = &HFFFF
        While (n >= 0)
            crc_16 = SwapBytes(crc_16)
            crc_16 = crc_16 Xor p(ind)
            ind = ind + 1
            crc_16 = crc_16 Xor ((crc_16 And &HFF) >> 4)
            crc_16 = crc_16 Xor ((crc_16 << 8) << 4)
            crc_16 = crc_16 Xor (((crc_16 And &HFF) << 4) << 1)
            n = n - 1
        End While
        Return crc_16

    End Function

    ''' <summary>
    ''' Swaps the two low bytes. For example, 0x1234 becomes 0x3412.
    ''' </summary>
    Private Function SwapBytes(ByVal crc_16 As Integer) As Integer

        Dim highByte As Integer
        highByte = (crc_16 And &HFF00)
        Return (((crc_16 And &HFF) * 256) + highByte \ 256) And &HFFFF

    End Function

    Public Function getPacketsAmount() As Integer

        Return packets.Count

    End Function

    ''' <summary>
    ''' Zero-based; an index at or past getPacketsAmount throws.
    ''' </summary>
    Public Function getPacket(ByVal pkt_num As Integer) As Byte()

        Return Me.packets(pkt_num)

    End Function

    Public Sub closeLoader()

        fd.Close()

    End Sub

End Class
