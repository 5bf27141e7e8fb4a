''' <summary>
''' Wraps hid.dll calls that read a HID device's identity and report layout from an open handle.
''' GetDeviceCapabilities gets the preparsed data, fills a capabilities structure from it and then
''' frees it. GetHidUsage formats that structure's usage page and usage, and FlushQueue discards the
''' input reports waiting in the driver's queue.
''' </summary>
Public Class modHid
    Public Structure HIDD_ATTRIBUTES
        Public Size As Integer
        Public VendorID, ProductID, VersionNumber As UShort
    End Structure

    Public Structure HIDP_CAPS
        Public Usage, UsagePage, InputReportByteLength, OutputReportByteLength, FeatureReportByteLength As UShort
        ''' <summary>
        ''' The 17 reserved words keep the counts after them at their native offsets, so SizeConst
        ''' must stay 17 for the marshalling to line up.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> Public Reserved As UShort()
        Public NumberLinkCollectionNodes, NumberInputButtonCaps, NumberInputValueCaps, NumberInputDataIndices, NumberOutputButtonCaps As UShort
        Public NumberOutputValueCaps, NumberOutputDataIndices, NumberFeatureButtonCaps, NumberFeatureValueCaps, NumberFeatureDataIndices As UShort
    End Structure

    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS

    Public Declare Sub HidD_GetHidGuid Lib "hid.dll" (ByRef HidGuid As Guid)
    Public Declare Function HidD_GetAttributes Lib "hid.dll" (HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
    Private Declare Function HidD_GetPreparsedData Lib "hid.dll" (HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As Boolean
    Private Declare Function HidD_FreePreparsedData Lib "hid.dll" (PreparsedData As IntPtr) As Boolean
    Private Declare Function HidP_GetCaps Lib "hid.dll" (PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Integer
    Private Declare Function HidD_FlushQueue Lib "hid.dll" (HidDeviceObject As SafeFileHandle) As Boolean

    Public Function GetDeviceCapabilities(hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim preparsedData As IntPtr
        Dim caps As New HIDP_CAPS
        ' If no preparsed data is obtained, the structure comes back with every field zero and
        ' Reserved set to Nothing, so callers see zero report lengths.
        If HidD_GetPreparsedData(hidHandle, preparsedData) Then
            HidP_GetCaps(preparsedData, caps)
            ' The preparsed data is freed right away, because the capabilities have already been
            ' copied into caps.
            HidD_FreePreparsedData(preparsedData)
        End If
        Return caps
    End Function

    ''' <summary>The usage as "UsagePage:Usage" in hex, e.g. "FF00:1" for a vendor-defined device.</summary>
    Public Function GetHidUsage(caps As HIDP_CAPS) As String
        Return Hex(caps.UsagePage) & ":" & Hex(caps.Usage)
    End Function

    Public Function FlushQueue(hidHandle As SafeFileHandle) As Boolean
        Return HidD_FlushQueue(hidHandle)
    End Function
End Class
