Imports System.IO
Imports Xunit

''' <summary>
''' Builds a FirmwareLoader over a temporary file filled with (i * 7) Mod 256. It then checks the
''' frames the loader makes against an independent CRC and an XOR over every byte.
''' </summary>
Public Class FirmwareLoaderTests

    ''' <summary>
    ''' Bitwise CRC-16/CCITT-FALSE (polynomial &amp;H1021, start &amp;HFFFF), as the reference the frames are checked against.
    ''' </summary>
    Private Shared Function CcittFalse(ByVal data() As Byte, ByVal count As Integer) As Integer
        Dim crc As Integer = &HFFFF
        For i As Integer = 0 To count - 1
            ' Each byte goes into the high half. Eight shifts then feed in the polynomial wherever
            ' bit 15 was set, and And &HFFFF keeps the value to 16 bits.
            crc = crc Xor (CInt(data(i)) << 8)
            For b As Integer = 1 To 8
                crc = If((crc And &H8000) <> 0, ((crc << 1) Xor &H1021), crc << 1) And &HFFFF
            Next
        Next
        Return crc
    End Function

    Private Shared Function LoaderFor(ByVal size As Integer) As FirmwareLoader
        Dim file As String = Path.GetTempFileName()
        Dim image(size - 1) As Byte
        For i As Integer = 0 To size - 1
            image(i) = CByte((i * 7) Mod 256)
        Next
        System.IO.File.WriteAllBytes(file, image)
        Return New FirmwareLoader(file)
    End Function

    <Fact>
    Public Sub A512KiBImageBecomesNumberedChecksummedFrames()
        Dim loader As FirmwareLoader = LoaderFor(&H80000)

        Assert.True(loader.CreateFWPackets())
        ' The counts fit 200 image bytes and 9 other bytes per frame: 2621 × 200 = 524200 of the
        ' 524288 bytes, which leaves 88 for a last frame of 97 bytes.
        Assert.Equal(2622, loader.getPacketsAmount())
        For index As Integer = 0 To 2621
            Dim frame() As Byte = loader.getPacket(index)
            Assert.Equal(If(index = 2621, 97, 209), frame.Length)
            ' Bytes 4 and 5 hold the frame number, low byte first, counting from 1.
            Assert.Equal(index + 1, frame(4) + frame(5) * 256)
            Dim xorAll As Byte = 0
            For Each value As Byte In frame
                xorAll = xorAll Xor value
            Next
            ' An XOR of zero over the whole frame means its last byte is the XOR of all the bytes
            ' before it.
            Assert.Equal(0, xorAll)
            ' The CRC covers all but the last three bytes and is stored just before the last byte,
            ' low byte first.
            Dim crc As Integer = CcittFalse(frame, frame.Length - 3)
            Assert.Equal(crc Mod 256, frame(frame.Length - 3))
            Assert.Equal(crc \ 256, frame(frame.Length - 2))
        Next
    End Sub

    <Fact>
    Public Sub AnEmptyFileGivesNoPacketsAndStillSucceeds()
        Dim loader As FirmwareLoader = LoaderFor(0)

        Assert.True(loader.CreateFWPackets())
        ' An empty image still reports success, with no frames to send.
        Assert.Equal(0, loader.getPacketsAmount())
    End Sub

End Class
