Imports ErrorCode = VBLibraries.Command.HIDCommand.ErrorCode

Public Class HIDCommandTests

    <Fact>
    Public Sub AMalformedAnswerIsNoResponse()
        Dim Command As New HIDCommand
        ' Rejected in turn: no array, two bytes with no length, 64 zero bytes, a length of 2 with
        ' only one data byte, and status 13.
        For Each Answer As Byte() In {Nothing, New Byte() {1, 0}, New Byte(63) {}, New Byte() {1, 0, 2, 5}, New Byte() {1, 13, 0}}
            Assert.Equal(ErrorCode.HID_NO_RESPONSE_OR_INVALID, Command.ParseDeviceAnswer(Answer))
        Next
    End Sub

    <Fact>
    Public Sub GivesTheStatusAndDataThatTheDeviceSent()
        Dim Command As New HIDCommand
        Dim Data As Byte() = Nothing
        ' Byte 1 holds the status and byte 2 the data length, so only 7 and 8 come back and the
        ' trailing 9 is dropped.
        Assert.Equal(ErrorCode.HID_ACK, Command.ParseDeviceAnswer(New Byte() {5, 0, 2, 7, 8, 9}, Data))
        Assert.Equal(New Byte() {7, 8}, Data)
        For Status As Integer = ErrorCode.HID_BAD_CMD_NUM To ErrorCode.HID_FPGA_NOT_CONFIGURED
            Assert.Equal(CType(Status, ErrorCode), Command.ParseDeviceAnswer(New Byte() {1, CByte(Status), 0}))
        Next
    End Sub

End Class
