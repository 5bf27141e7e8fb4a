' On the stand-in in stubs/.
Public Class USBReaderTests
    ''' <summary>
    ''' Each test first sets the device list, given as hex VID:PID entries separated by commas, and
    ''' then builds a reader.
    ''' </summary>
    Private Shared Function Create(devices As String) As USBReader
        Environment.SetEnvironmentVariable("HID_DEVICES", devices)
        ' Fails here, not in a MsgBox that blocks, when the stand-in is not found.
        modHid.HidD_GetHidGuid(Nothing)
        Return New USBReader
    End Function

    ''' <summary>
    ''' Reads a private instance field by reflection. A misspelled name makes GetField return
    ''' Nothing, so GetValue throws.
    ''' </summary>
    Private Shared Function Field(reader As USBReader, name As String) As Object
        Return GetType(USBReader).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(reader)
    End Function

    <Fact> Sub FindsAndOpensTheReaderAmongAnotherDevice()
        Using reader = Create("046D:C52B,04D8:F997")
            ' The expected path has the vendor and product in lower case, and belongs to the
            ' second entry, not the first.
            Assert.Equal("\\?\hid#vid_04d8&pid_f997#1", Field(reader, "myDevicePathName"))
            Assert.False(Field(reader, "readHandle").IsInvalid)
            Assert.False(Field(reader, "writeHandle").IsInvalid)
            Assert.NotEqual(IntPtr.Zero, Field(reader, "deviceNotificationHandle"))
        End Using
    End Sub

    ''' <summary>
    ''' With 2500 ms of waiting, a search that runs each second gets at least two ticks to see the
    ''' device that is added after construction.
    ''' </summary>
    <Fact> Sub SearchesEachSecondWhileAbsentAndStopsOnceFound()
        Using reader = Create("046D:C52B")
            Assert.False(CBool(Field(reader, "myDeviceDetected")))
            Assert.True(Field(reader, "tmrFindHid").Enabled)
            Environment.SetEnvironmentVariable("HID_DEVICES", "046D:C52B,04D8:F997")
            Threading.Thread.Sleep(2500)
            Assert.NotNull(Field(reader, "writeHandle"))
            Assert.False(Field(reader, "tmrFindHid").Enabled)
            ' InvokeRequired is False when it is read on the thread that created the window.
            Assert.False(Field(reader, "frmUSBX").InvokeRequired)
        End Using
    End Sub

    ''' <summary>
    ''' The Idle handler ends the message loop on its first idle pass, so Run returns. Removing the
    ''' handler keeps it from ending later loops.
    ''' </summary>
    <Fact> Sub ClosesItsHandlesOnApplicationExit()
        Using reader = Create("04D8:F997")
            Dim leave As EventHandler = Sub() Application.Exit()
            AddHandler Application.Idle, leave
            Application.Run()
            RemoveHandler Application.Idle, leave
            Assert.True(Field(reader, "hidHandle").IsClosed)
            Assert.True(Field(reader, "readHandle").IsClosed)
            Assert.True(Field(reader, "writeHandle").IsClosed)
        End Using
    End Sub

    ''' <summary>
    ''' The count is 2 and bytes 1 and 2 are added: 0x80 + 0x90 = 0x110, whose low byte is 0x10.
    ''' Byte 0, 0xFF, is left out.
    ''' </summary>
    <Fact> Sub ChecksumLeavesOutByteZeroAndKeepsTheLowByte()
        Using reader = Create("")
            Assert.Equal(CByte(&H10), reader.CalcChecksum(2, New Byte() {&HFF, &H80, &H90}))
        End Using
    End Sub

    <Fact> Sub DisposeReleasesTheWindow()
        ' No Using block here, so the window can be checked after an explicit Dispose.
        Dim reader = Create("")
        reader.Dispose()
        Assert.True(CType(Field(reader, "frmUSBX"), Form).IsDisposed)
    End Sub

    <Fact> Sub ReaderHeldByAnotherProgramIsOpenedWithoutWriteHandle()
        ' A trailing "!" marks the device as held by another program; the reader should then
        ' record exclusive access and make no write handle.
        Using reader = Create("04D8:F997!")
            Assert.True(CBool(Field(reader, "exclusiveAccess")))
            Assert.Null(Field(reader, "writeHandle"))
        End Using
    End Sub
End Class
