' The host program's part: the reader, the checksum of the hex bytes given, and the message loop.
Module Program
    Sub Main(args As String())
        Dim reader As New DesktopReaderNoBio.USBReader
        Dim bytes As Byte() = args.Select(Function(a) Convert.ToByte(a, 16)).ToArray()
        Console.WriteLine("CalcChecksum: " & Hex(reader.CalcChecksum(bytes.Length - 1, bytes)))
        AddHandler Application.Idle, Sub() Application.Exit()
        Application.Run()
        reader.Dispose()
    End Sub
End Module
