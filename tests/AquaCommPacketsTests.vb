Imports Xunit

''' <summary>
''' Drives the shared AquaCommPackets decoder with hand-built byte chunks and checks what it queues
''' in PacketList and what it leaves in RemainingBytes. Both lists are shared module state, so each
''' test starts with them cleared. Receive stands for one received chunk followed by a decode pass.
''' </summary>
Public Class AquaCommPacketsTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so clearing here keeps one test's leftovers out
    ''' of the next.
    ''' </summary>
    Public Sub New()
        AquaCommPackets.PacketList.Clear()
        AquaCommPackets.RemainingBytes.Clear()
    End Sub

    Private Shared Sub Receive(ParamArray bytes() As Byte)
        AquaCommPackets.RemainingBytes.AddRange(bytes)
        AquaCommPackets.decodeRemaining()
    End Sub

    <Fact>
    Public Sub AControllerPollSplitOverTwoChunksIsQueuedOnceWhole()
        Receive(85, 253, 8, 0)
        Assert.Empty(AquaCommPackets.PacketList)

        ' This fifth byte is the XOR of the four before it, 85 Xor 253 Xor 8 Xor 0, because the
        ' length is 0.
        Receive(85 Xor 253 Xor 8)
        Dim poll As AquaCommPackets.Packet = Assert.Single(AquaCommPackets.PacketList)
        Assert.Equal(253, poll.Address)
        Assert.Equal(8, poll.Command)
        Assert.Empty(AquaCommPackets.RemainingBytes)
    End Sub

    <Fact>
    Public Sub FramingDropsJunkKeepsOrderIgnoresPayload85AndKeepsAPartialTail()
        ' Junk, a frame whose payload would read as a whole frame from its 85, a second frame,
        ' then the start of a third.
        Receive(1, 2, 85, 253, 12, 5, 85, 1, 2, 0, 3, 244, 85, 253, 11, 2, 7, 9, 175, 85, 253, 10)

        Assert.Equal(2, AquaCommPackets.PacketList.Count)
        Dim first As AquaCommPackets.Packet = AquaCommPackets.PacketList(0)
        Assert.Equal(12, first.Command)
        Assert.Equal(5, first.PayLen)
        ' The sixth slot lies past PayLen 5 and reads 0.
        Assert.Equal(New Byte() {85, 1, 2, 0, 3, 0}, Enumerable.Range(0, 6).Select(Function(i) first.PayLoadItem(i)).ToArray())
        Dim second As AquaCommPackets.Packet = AquaCommPackets.PacketList(1)
        Assert.Equal(11, second.Command)
        Assert.Equal(New Byte() {7, 9}, {second.PayLoadItem(0), second.PayLoadItem(1)})
        Assert.Equal(New Byte() {85, 253, 10}, AquaCommPackets.RemainingBytes.ToArray())
    End Sub

    <Fact>
    Public Sub AFrameLongerThanThePayloadSlotsIsQueuedWithoutThrowing()
        ' Junk met on connecting mid-stream can read as a start byte with a length over 65.
        Dim frame(70) As Byte
        frame(0) = 85
        frame(3) = 66
        ' The 71 bytes are exactly 4 header bytes, 66 payload bytes and one final byte.
        Receive(frame)

        Assert.Equal(66, Assert.Single(AquaCommPackets.PacketList).PayLen)
    End Sub

End Class
