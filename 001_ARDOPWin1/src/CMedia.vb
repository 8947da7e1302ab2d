' Finds HID devices whose interface path contains vendor ID 0D8C, counts them, opens one and keys
' it by writing a short output report. Each finder walks the present HID interfaces with SetupAPI
' and reads each interface's device path. It then opens the device with CreateFile and confirms
' the vendor ID through HidD_GetAttributes. The module-level HIDHandle is the one open device
' shared by the routines: FindCMediaByPath or FindCMediaByIndex must run first to open it,
' CMediaPTT writes to it, and CloseCMedia releases it. showRA chains these calls into a short
' keyed-then-unkeyed test of the first matching device.
Option Explicit On
Imports System.Runtime.InteropServices
Module CMedia
    ''' <summary>
    ''' Flags for SetupDiGetClassDevs: list only devices present now, and treat the GUID as an
    ''' interface class rather than a setup class.
    ''' </summary>
    Private Const DIGCF_PRESENT As Integer = &H2
    Private Const DIGCF_DEVICEINTERFACE As Integer = &H10
    ''' <summary>
    ''' Share and access flags let the device be opened for both reading and writing while other
    ''' processes also hold it open.
    ''' </summary>
    Private Const FILE_SHARE_READ As Integer = &H1
    Private Const FILE_SHARE_WRITE As Integer = &H2
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    ''' <summary>
    ''' Matches the -1 that CreateFile returns on failure; HIDHandle holds this value whenever no
    ''' device is open.
    ''' </summary>
    Private Const INVALID_HANDLE As Integer = -1
    Private Const OPEN_EXISTING As Integer = 3

    ''' <summary>
    ''' Fills in the interface class GUID for HID devices, which filters the SetupAPI enumeration
    ''' below.
    ''' </summary>
    <DllImport("hid.dll", EntryPoint:="HidD_GetHidGuid")>
    Public Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
    End Sub

    ''' <summary>
    ''' Reads vendor, product and version IDs from an open HID handle; the structure's Size field
    ''' must be set before the call.
    ''' </summary>
    <DllImport("hid.dll", EntryPoint:="HidD_GetAttributes", CharSet:=CharSet.Auto)>
    Public Function HidD_GetAttributes(ByVal HidDeviceObject As Integer, ByRef Attributes As HIDD_ATTRIBUTES) As Integer
    End Function

    ''' <summary>
    ''' Returns False once MemberIndex passes the last interface, and that failure is what ends each
    ''' enumeration loop below.
    ''' </summary>
    <DllImport("setupapi.dll", EntryPoint:="SetupDiEnumDeviceInterfaces")>
    Public Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As Integer, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Integer, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    ''' <summary>
    ''' Returns a handle to the set of present HID interfaces, which must be released with
    ''' SetupDiDestroyDeviceInfoList after the loop.
    ''' </summary>
    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetClassDevs", CharSet:=CharSet.Auto)>
    Public Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As String, ByVal hWndParent As Integer, ByVal Flags As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Called twice per interface: first with a null buffer only to learn RequiredSize, then with a
    ''' buffer of that size.
    ''' </summary>
    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetail", CharSet:=CharSet.Auto)>
    Public Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", EntryPoint:="SetupDiDestroyDeviceInfoList")>
    Public Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle")>
    Public Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CreateFile", CharSet:=CharSet.Auto)>
    Public Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    End Function

    ''' <summary>
    ''' Sends raw bytes to the opened HID device; CMediaPTT uses it for the output report.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WriteFile", CharSet:=CharSet.Auto)>
    Public Function WriteFile(ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The single device handle shared by the Find, PTT and Close routines; -1 means nothing is
    ''' open. Each finder closes whatever is held here before it searches.
    ''' </summary>
    Private HIDHandle As Integer = CMedia.INVALID_HANDLE

    ''' <summary>
    ''' Each device that passes the path test is opened only long enough to read its attributes and
    ''' is then closed, so HIDHandle is never touched here. Returns 0 when nothing matches.
    ''' </summary>
    Public Function CountCMedia() As Byte
        ' This version of the CountCMedai() function is revised to compare only VendorID
        ' The return value indicates the number of interfaces that have been identified as
        ' matching the HID value of the CMedia chips

        Dim HidGuid As Guid
        Dim DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA
        Dim hDevice As Integer
        Dim NeedToGetMoreData As Boolean = False
        Dim nCnt As Integer
        Dim nCount As Byte = 0
        Dim DevAttrib As HIDD_ATTRIBUTES
        Dim NextResult2 As Boolean
        Dim hDevInfo As IntPtr
        Dim Security1 As SECURITY_ATTRIBUTES
        Dim lBuffSize As Integer

        ' The security attributes are passed by reference to CreateFile, and nLength must hold the
        ' structure size.
        Security1.lpSecurityDescriptor = 0
        Security1.bInheritHandle = CMedia.INVALID_HANDLE
        Security1.nLength = Len(Security1)

        ' Get the device interface's GUID.
        HidD_GetHidGuid(HidGuid)
        ' Get the HID PnP Info
        '
        ' Returns: a handle that can be used to access the information set.
        hDevInfo = SetupDiGetClassDevs(HidGuid, vbNullString, 0, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)

        ' Step through the available devices looking for the target
        ' USB HID device.
        nCnt = 0

        ' nCnt is the enumeration index. It rises by one on every pass whether or not the
        ' interface matched, and the loop stops when enumeration fails.
        Do
            ' cbSize must hold the structure size before each enumeration call.
            DeviceInterfaceData.cbSize = Marshal.SizeOf(DeviceInterfaceData)
            NextResult2 = SetupDiEnumDeviceInterfaces(hDevInfo, 0, HidGuid, nCnt, DeviceInterfaceData)
            If Not NextResult2 Then
                ' We've exhausted the list with no discovery.
                NeedToGetMoreData = True
            Else
                'One or more device interfaces have been found...
                ' Call SetupDiGetDeviceInterfaceDetail twice.
                ' First to get the size of the DeviceInterfaceDetailData.  Second to return into it.
                SetupDiGetDeviceInterfaceDetail( _
                    hDevInfo, _
                    DeviceInterfaceData, _
                    IntPtr.Zero, _
                    0, _
                    lBuffSize, _
                    IntPtr.Zero _
                    )

                Dim ptrDetailData As IntPtr
                ptrDetailData = Marshal.AllocHGlobal(lBuffSize)
                Dim ptrTemp As IntPtr
                ptrTemp = IntPtr.Zero
                ' The detail buffer begins with a 32-bit cbSize that must hold the size of its
                ' fixed part: four bytes plus one character. For example, this gives 4 + 2 = 6
                ' when strings are Unicode.
                Marshal.WriteInt32(ptrDetailData, 4 + Marshal.SystemDefaultCharSize)
                SetupDiGetDeviceInterfaceDetail( _
                    hDevInfo, _
                    DeviceInterfaceData, _
                    ptrDetailData, _
                    lBuffSize, _
                    lBuffSize, _
                    ptrTemp _
                )

                Dim DevPathName As String

                ' The path characters start right after the 4-byte cbSize, so they are read from
                ' offset 4. The unmanaged buffer can be freed at once because the path is now a
                ' managed string.
                DevPathName = Marshal.PtrToStringAuto(New IntPtr(ptrDetailData.ToInt64 + 4))
                Marshal.FreeHGlobal(ptrDetailData)
                ' The path text is checked first so that unrelated HID devices are never opened.
                ' The attribute check below then confirms the vendor ID on the opened device.
                If InStr(DevPathName, "hid#vid_0d8c&pid") > 0 Then 'CMedia set to only VendorID - Possibility that more than one device is identified by this routine.
                    hDevice = CreateFile(DevPathName, GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, Security1, OPEN_EXISTING, 0, 0)
                    DevAttrib.Size = Len(DevAttrib)
                    Call HidD_GetAttributes(hDevice, DevAttrib)
                    ' A device counts only if it opened and reports vendor 0D8C. Products are not
                    ' told apart, so two such adapters give 2.
                    If hDevice <> CMedia.INVALID_HANDLE AndAlso DevAttrib.VendorID = &HD8C Then
                        nCount += CByte(1)
                    End If
                    CloseHandle(hDevice)
                End If
            End If
            nCnt = nCnt + 1
        Loop Until NeedToGetMoreData
        ' The device information set is released after the loop, whether or not anything matched.
        SetupDiDestroyDeviceInfoList(hDevInfo)
        Return nCount
    End Function
    ''' <summary>
    ''' Opens the confirmed device whose path equals RAPath and returns its 1-based position among
    ''' confirmed devices, leaving it open in HIDHandle. Returns 0 if RAPath is shorter than two
    ''' characters or no device matches; HIDHandle then ends invalid.
    ''' </summary>
    Public Function FindCMediaByPath(ByVal RAPath As String) As Byte
        Dim HidGuid As Guid
        Dim DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA
        Dim NeedToGetMoreData As Boolean = False
        Dim nCnt As Integer
        Dim DevAttrib As HIDD_ATTRIBUTES
        Dim NextResult2 As Boolean
        Dim hDevInfo As Integer
        Dim Security1 As SECURITY_ATTRIBUTES
        Dim lBuffSize As Integer
        Dim bFound As Boolean = False
        Dim nCount As Byte
        FindCMediaByPath = 0 'Not found or error
        If RAPath.Length < 2 Then Exit Function
        Security1.lpSecurityDescriptor = 0
        Security1.bInheritHandle = CMedia.INVALID_HANDLE
        Security1.nLength = Len(Security1)

        ' Get the device interface's GUID.
        HidD_GetHidGuid(HidGuid)

        ' Get the HID PnP Info
        '
        ' Returns: a handle that can be used to access the information set.
        hDevInfo = SetupDiGetClassDevs(HidGuid, vbNullString, 0, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)

        ' Step through the available devices looking for the target
        ' USB HID device.
        nCnt = 0

        nCount = 0
        ' Any device already held is closed before the search, so at most one handle stays open.
        If HIDHandle <> CMedia.INVALID_HANDLE Then
            CloseHandle(HIDHandle)
        End If
        HIDHandle = CMedia.INVALID_HANDLE
        Do
            DeviceInterfaceData.cbSize = Marshal.SizeOf(DeviceInterfaceData)
            NextResult2 = SetupDiEnumDeviceInterfaces(hDevInfo, 0, HidGuid, nCnt, DeviceInterfaceData)
            If Not NextResult2 Then
                ' We've exhausted the list with no discovery.
                NeedToGetMoreData = True
            Else
                'One or more device interfaces have been found...
                ' Call SetupDiGetDeviceInterfaceDetail twice.
                ' First to get the size of the DeviceInterfaceDetailData.  Second to return into it.
                SetupDiGetDeviceInterfaceDetail( _
                    hDevInfo, _
                    DeviceInterfaceData, _
                    IntPtr.Zero, _
                    0, _
                    lBuffSize, _
                    IntPtr.Zero _
                    )

                Dim ptrDetailData As IntPtr
                ptrDetailData = Marshal.AllocHGlobal(lBuffSize)
                Dim ptrTemp As IntPtr
                ptrTemp = IntPtr.Zero
                Marshal.WriteInt32(ptrDetailData, 4 + Marshal.SystemDefaultCharSize)
                SetupDiGetDeviceInterfaceDetail( _
                    hDevInfo, _
                    DeviceInterfaceData, _
                    ptrDetailData, _
                    lBuffSize, _
                    lBuffSize, _
                    ptrTemp _
                )

                Dim DevPathName As String

                DevPathName = Marshal.PtrToStringAuto(New IntPtr(ptrDetailData.ToInt64 + 4))
                Marshal.FreeHGlobal(ptrDetailData)
                If InStr(DevPathName, "hid#vid_0d8c&pid") > 0 Then
                    HIDHandle = CreateFile(DevPathName, GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, Security1, OPEN_EXISTING, 0, 0)
                    DevAttrib.Size = Len(DevAttrib)
                    Call HidD_GetAttributes(HIDHandle, DevAttrib)
                    Call HidD_GetAttributes(HIDHandle, DevAttrib)
                    If HIDHandle <> CMedia.INVALID_HANDLE AndAlso DevAttrib.VendorID = &HD8C Then
                        nCount += CByte(1)
                        ' Trailing whitespace is trimmed from the enumerated path before
                        ' comparing. FindCMediaByIndex trims its result the same way, so a path it
                        ' returns compares equal here.
                        If RAPath = DevPathName.TrimEnd() Then
                            ' nCount counts only confirmed devices, so the third confirmed device
                            ' returns 3 even when unrelated HID interfaces come between.
                            FindCMediaByPath = nCount
                            bFound = True
                        End If
                    End If
                    ' Devices that are not the one sought are closed at once; only the found one
                    ' stays open, and bFound also ends the loop.
                    If Not bFound Then
                        CloseHandle(HIDHandle)
                        HIDHandle = INVALID_HANDLE
                    End If
                End If
            End If
            nCnt = nCnt + 1
        Loop Until NeedToGetMoreData Or bFound
        SetupDiDestroyDeviceInfoList(hDevInfo)
    End Function
    ''' <summary>
    ''' Returns the trimmed path of the Indice-th confirmed device, counting from 1, or an empty
    ''' string if there are fewer devices. Indice 0 never matches because the counter is raised
    ''' before the comparison. The found device stays open in HIDHandle.
    ''' </summary>
    Public Function FindCMediaByIndex(ByVal Indice As Byte) As String
        Dim HidGuid As Guid
        Dim DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA
        Dim NeedToGetMoreData As Boolean = False
        Dim nCnt As Integer
        Dim DevAttrib As HIDD_ATTRIBUTES
        Dim NextResult2 As Boolean
        Dim hDevInfo As Integer
        Dim Security1 As SECURITY_ATTRIBUTES
        Dim lBuffSize As Integer
        Dim bFound As Boolean = False

        Security1.lpSecurityDescriptor = 0
        Security1.bInheritHandle = CMedia.INVALID_HANDLE
        Security1.nLength = Len(Security1)

        ' Get the device interface's GUID.
        HidD_GetHidGuid(HidGuid)

        ' Get the HID PnP Info
        '
        ' Returns: a handle that can be used to access the information set.
        hDevInfo = SetupDiGetClassDevs(HidGuid, vbNullString, 0, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)

        FindCMediaByIndex = ""
        ' Step through the available devices looking for the target
        ' USB HID device.
        nCnt = 0
        ' Counts confirmed devices only, separately from nCnt, which indexes every HID interface.
        Dim nCount As Byte = 0

        If HIDHandle <> CMedia.INVALID_HANDLE Then
            CloseHandle(HIDHandle)
        End If
        HIDHandle = CMedia.INVALID_HANDLE
        Do
            DeviceInterfaceData.cbSize = Marshal.SizeOf(DeviceInterfaceData)
            NextResult2 = SetupDiEnumDeviceInterfaces(hDevInfo, 0, HidGuid, nCnt, DeviceInterfaceData)
            If Not NextResult2 Then
                ' We've exhausted the list with no discovery.
                NeedToGetMoreData = True
            Else
                'One or more device interfaces have been found...
                ' Call SetupDiGetDeviceInterfaceDetail twice.
                ' First to get the size of the DeviceInterfaceDetailData.  Second to return into it.
                SetupDiGetDeviceInterfaceDetail( _
                    hDevInfo, _
                    DeviceInterfaceData, _
                    IntPtr.Zero, _
                    0, _
                    lBuffSize, _
                    IntPtr.Zero _
                    )

                Dim ptrDetailData As IntPtr
                ptrDetailData = Marshal.AllocHGlobal(lBuffSize)
                Dim ptrTemp As IntPtr
                ptrTemp = IntPtr.Zero
                Marshal.WriteInt32(ptrDetailData, 4 + Marshal.SystemDefaultCharSize)
                SetupDiGetDeviceInterfaceDetail( _
                    hDevInfo, _
                    DeviceInterfaceData, _
                    ptrDetailData, _
                    lBuffSize, _
                    lBuffSize, _
                    ptrTemp _
                )

                Dim DevPathName As String

                DevPathName = Marshal.PtrToStringAuto(New IntPtr(ptrDetailData.ToInt64 + 4))
                Marshal.FreeHGlobal(ptrDetailData)

                If InStr(DevPathName, "hid#vid_0d8c&pid") > 0 Then 'CMedia set to only VendorID - Possibility that more than one device is identified by this routine.

                    HIDHandle = CreateFile(DevPathName, GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, Security1, OPEN_EXISTING, 0, 0)
                    DevAttrib.Size = Len(DevAttrib)
                    Call HidD_GetAttributes(HIDHandle, DevAttrib)
                    If HIDHandle <> CMedia.INVALID_HANDLE AndAlso DevAttrib.VendorID = &HD8C Then
                        nCount += CByte(1)
                        ' With Indice = 2, for example, the first confirmed device is counted,
                        ' closed and skipped, and the second sets the result and stops the loop.
                        If nCount = Indice Then
                            FindCMediaByIndex = DevPathName.TrimEnd()
                            bFound = True
                        End If
                    End If
                    If Not bFound Then
                        CloseHandle(HIDHandle)
                        HIDHandle = CMedia.INVALID_HANDLE
                    End If
                End If
            End If
            nCnt = nCnt + 1
        Loop Until NeedToGetMoreData Or bFound
        SetupDiDestroyDeviceInfoList(hDevInfo)
    End Function
    ''' <summary>
    ''' Writes a fixed output report to the open device: byte 3 is 4 when state is True and 0 when
    ''' False, and only the first five bytes are sent. Nothing is written if no device is open, so a
    ''' Find call must come first.
    ''' </summary>
    Public Sub CMediaPTT(ByVal state As Boolean)
        Dim HexRep As Byte()
        HexRep = {0, 0, 4, 0, 0, 0}

        If state Then
            HexRep(3) = 4
        End If
        Dim nBytesWritten As Integer
        If HIDHandle <> CMedia.INVALID_HANDLE Then
            WriteFile(HIDHandle, HexRep, 5, nBytesWritten, IntPtr.Zero)
        End If
    End Sub
    ''' <summary>
    ''' Closes the shared handle and marks it invalid, so later PTT calls do nothing and a second
    ''' close is skipped.
    ''' </summary>
    Public Sub CloseCMedia()
        If HIDHandle <> CMedia.INVALID_HANDLE Then
            CloseHandle(HIDHandle)
            HIDHandle = CMedia.INVALID_HANDLE
        End If
    End Sub

    ''' <summary>
    ''' True from a successful Find call until CloseCMedia or the next search that fails.
    ''' </summary>
    Public Function IsCMediaOpen() As Boolean
        IsCMediaOpen = (HIDHandle <> CMedia.INVALID_HANDLE)
    End Function

    ''' <summary>
    ''' Tests the first confirmed device: looks up its path by index 1, reopens it by that path,
    ''' keeps it keyed for 2.5 seconds and unkeyed for another 2.5 seconds, then closes it. This
    ''' blocks the calling thread for about five seconds and does nothing when no device is counted.
    ''' </summary>
    Public Sub showRA()
        Dim HidDevicesTotal As Byte
        HidDevicesTotal = CountCMedia()
        If HidDevicesTotal > CByte(0) Then
            ' FindCMediaByIndex leaves the device open, but FindCMediaByPath closes that handle
            ' and reopens the same device by its path.
            CMedia.FindCMediaByPath(CMedia.FindCMediaByIndex(1))
            CMedia.CMediaPTT(True)
            Threading.Thread.Sleep(2500)
            CMedia.CMediaPTT(False)
            Threading.Thread.Sleep(2500)
            CMedia.CloseCMedia()
        End If
    End Sub

    ''' <summary>
    ''' Filled by HidD_GetAttributes; Size is set with Len before each call.
    ''' </summary>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Integer
        Public VendorID As Short
        Public ProductID As Short
        Public VersionNumber As Short
    End Structure

    ''' <summary>
    ''' Passed to CreateFile by reference; the callers set nLength to the structure size.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Public nLength As Integer
        Public lpSecurityDescriptor As Integer
        Public bInheritHandle As Integer
    End Structure

    ''' <summary>
    ''' Filled by SetupDiEnumDeviceInterfaces; cbSize is set with Marshal.SizeOf on each pass.
    ''' </summary>
    Public Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Integer
        Public InterfaceClassGuid As Guid
        Public Flags As Integer
        Public Reserved As Integer
    End Structure

    ''' <summary>
    ''' Shows the layout of the detail buffer, a 32-bit size with the path characters stored after
    ''' it, which is why the path is read at offset 4.
    ''' </summary>
    Private Structure SP_DEVICE_INTERFACE_DETAIL_DATA
        Public cbSize As Integer
        Public DevicePath As String
    End Structure
End Module
