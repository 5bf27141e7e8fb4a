' Finds one USB HID device by vendor and product ID and keeps open handles to it. A one-second
' System.Timers.Timer polls for the device, and the constructor runs the first search at once.
' Once the device is found, the class registers a window for device notifications, reads the
' device capabilities and opens separate read and write handles. Shutdown runs through the
' application exit event or Dispose, closes those handles and ends the notifications.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Public Class USBReader
    Implements IDisposable

    Private ReadOnly tmrUSB As New System.Timers.Timer
    ''' <summary>
    ''' Its Elapsed event runs on a thread-pool thread every 1000 ms while the timer is enabled, and
    ''' the tick handler alone turns it on and off.
    ''' </summary>
    Private ReadOnly tmrFindHid As New System.Timers.Timer(1000)

    ''' <summary>
    ''' Filled by RegisterForDeviceNotifications and handed back to StopReceivingDeviceNotifications
    ''' in Shutdown.
    ''' </summary>
    Private deviceNotificationHandle As IntPtr

    Private exclusiveAccess As Boolean

    ''' <summary>
    ''' Opened with no read or write access and used only to query attributes and capabilities. It
    ''' stays open for the matched device and is closed for each non-matching one.
    ''' </summary>
    Private hidHandle As SafeFileHandle

    Private hidUsage As String

    Private myDeviceDetected As Boolean

    Private myDevicePathName As String
    Private readHandle As SafeFileHandle
    Private writeHandle As SafeFileHandle

    Private ReadOnly MyDeviceManagement As New modHIDDeviceManagement

    Private hidUSBCSN As New modHid

    Private ReadOnly frmUSBX As New Reader

    Public Sub New()
        Startup()
        ' Creates the window on this thread, whose message loop gets the notices, not on a timer thread.
        Dim windowHandle As IntPtr = frmUSBX.Handle
        AddHandler tmrFindHid.Elapsed, AddressOf tmrFindHid_Tick
        AddHandler System.Windows.Forms.Application.ApplicationExit, AddressOf OnApplicationExit
        tmrFindHid_Tick(Nothing, Nothing)
    End Sub

    Private Sub Startup()
        Try
            hidUSBCSN = New modHid
        Catch ex As Exception
            MsgBox(System.Reflection.MethodBase.GetCurrentMethod().Name & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Serves both the exit event and Dispose. Removing the handlers stops further searches and
    ''' drops the reference that the shared exit event holds to this object.
    ''' </summary>
    Private Sub OnApplicationExit(sender As Object, e As EventArgs)
        Try
            Shutdown()
        Catch ex As Exception
            MsgBox(System.Reflection.MethodBase.GetCurrentMethod().Name & ex.Message)
        End Try
        RemoveHandler tmrFindHid.Elapsed, AddressOf tmrFindHid_Tick
        RemoveHandler System.Windows.Forms.Application.ApplicationExit, AddressOf OnApplicationExit
    End Sub

    Private Sub Shutdown()
        Try
            If hidHandle IsNot Nothing Then
                If Not hidHandle.IsInvalid Then hidHandle.Close()
            End If
            If readHandle IsNot Nothing Then
                If Not readHandle.IsInvalid Then readHandle.Close()
            End If
            If writeHandle IsNot Nothing Then
                If Not writeHandle.IsInvalid Then writeHandle.Close()
            End If
            MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
        Catch ex As Exception
            MsgBox(System.Reflection.MethodBase.GetCurrentMethod().Name & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the bytes at indexes 1 through intSize, leaving index 0 out, and keeps the low eight
    ''' bits. For example, bytes 200, 100 and 10 at indexes 1 to 3 with intSize 3 sum to 310, and
    ''' 310 And 255 gives 54. arrByte must hold at least intSize + 1 elements.
    ''' </summary>
    Public Function CalcChecksum(intSize As Integer, arrByte() As Byte) As Byte
        Dim sum As UShort = 0
        For i As Integer = 1 To intSize
            sum += arrByte(i)
        Next
        Return CByte(sum And &HFF)
    End Function
    Private Function FindTheHid() As Boolean
        Dim deviceFound As Boolean
        Dim success As Boolean

        Dim devicePathName As String() = New String(127) {}
        Dim hidGuid As New Guid

        Dim deviceIndex As Integer

        Const Jallerel_ProductID As Integer = &HF997
        Const Jallerel_VendorID As Integer = &H4D8

        Try
            myDeviceDetected = False

            ' All HIDs are listed under this interface GUID, so the search covers every HID and
            ' filters by ID afterwards.
            modHid.HidD_GetHidGuid(hidGuid)

            deviceFound = MyDeviceManagement.FindDeviceFromGuid(hidGuid, devicePathName)

            If deviceFound Then
                deviceIndex = 0

                Do
                    hidHandle = SafeNativeMethods.CreateFile(devicePathName(deviceIndex), 0, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, 0)

                    If Not hidHandle.IsInvalid Then

                        ' HidD_GetAttributes needs Size set to the structure size before the call.
                        hidUSBCSN.DeviceAttributes.Size = Marshal.SizeOf(hidUSBCSN.DeviceAttributes)
                        success = modHid.HidD_GetAttributes(hidHandle, hidUSBCSN.DeviceAttributes)

                        If success Then

                            ' The handle stays open only on a match, and the loop then ends
                            ' because myDeviceDetected is True.
                            If (hidUSBCSN.DeviceAttributes.VendorID = Jallerel_VendorID And hidUSBCSN.DeviceAttributes.ProductID = Jallerel_ProductID) Then
                                myDeviceDetected = True
                                myDevicePathName = devicePathName(deviceIndex)
                            Else
                                hidHandle.Close()
                            End If

                        Else
                            hidHandle.Close()
                        End If

                    End If
                    deviceIndex += 1
                Loop Until myDeviceDetected Or deviceIndex = devicePathName.Length

            End If

            If myDeviceDetected Then

                success = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, frmUSBX.Handle, hidGuid, deviceNotificationHandle)

                ' Capabilities are read even if notification registration failed, but the read and
                ' write handles are opened only when it succeeded.
                hidUSBCSN.Capabilities = hidUSBCSN.GetDeviceCapabilities(hidHandle)

                If success Then

                    hidUsage = hidUSBCSN.GetHidUsage(hidUSBCSN.Capabilities)

                    ' Overlapped mode lets input reports be read asynchronously. If this open
                    ' fails, exclusiveAccess is set and no write handle is opened.
                    readHandle = SafeNativeMethods.CreateFile(myDevicePathName, GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_OVERLAPPED, 0)

                    If (readHandle.IsInvalid) Then
                        exclusiveAccess = True
                    Else
                        writeHandle = SafeNativeMethods.CreateFile(myDevicePathName, GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, 0)
                        ' Discards input reports that are already buffered, so later reads see
                        ' fresh data.
                        hidUSBCSN.FlushQueue(readHandle)
                    End If

                End If

            End If

        Catch ex As Exception
            MsgBox(System.Reflection.MethodBase.GetCurrentMethod().Name & ex.Message)
        End Try
        Return myDeviceDetected
    End Function

    Private Sub tmrFindHid_Tick(sender As Object, e As EventArgs)
        ' The timer is stopped first so that a slow search cannot overlap the next tick. It
        ' restarts only when FindTheHid returns False, so polling ends once the device is found.
        tmrFindHid.Enabled = False
        Try
            tmrFindHid.Enabled = Not FindTheHid()
        Catch ex As Exception
            MsgBox(System.Reflection.MethodBase.GetCurrentMethod().Name & ex.Message)
        End Try
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Releases the device and the exit handler also when the application never exits.
                OnApplicationExit(Nothing, Nothing)
                frmUSBX.Dispose()
                tmrFindHid.Dispose()
                tmrUSB.Dispose()
            End If
        End If
        ' This is set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

    Private Delegate Sub ReadInputReportDelegate(hidHandle As SafeFileHandle, readHandle As SafeFileHandle, writeHandle As SafeFileHandle, ByRef myDeviceDetected As Boolean, ByRef readBuffer As Byte(), ByRef success As Boolean)

End Class
