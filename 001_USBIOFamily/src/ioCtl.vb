' Drives a family of HID-class USB I/O boards through fixed-layout reports of at least 65 bytes.
' openDevice walks present HID interfaces through SetupAPI, keeps each one whose vendor and
' product IDs match, and stores its handle, product ID and report capabilities in parallel arrays
' indexed by device number. Each command method fills a send buffer with a command code at index 0
' and packed fields after it, passes it to sendRcv, and unpacks fixed reply offsets into the
' structures declared here. sendRcv adds report ID 0, stamps a sequence byte shared by all devices
' and polls reads until a reply carries it, removing both bytes so callers read replies at the
' offsets they write. openDevice must succeed before any command, and closeDevice must run before
' openDevice can enumerate again.
Imports System.Runtime.InteropServices
Imports System.Text
Public Class ioCtl
#Region "Constant"
    ''' <summary>
    ''' Win32 flag and mode values passed to SetupDiGetClassDevs and CreateFile in openDevice.
    ''' </summary>
    Const DIGCF_PRESENT = 2
    Const DIGCF_DEVICEINTERFACE = 16
    Const FORMAT_MESSAGE_FROM_SYSTEM = 4096
    Const GENERIC_READ = &H80000000
    Const GENERIC_WRITE = &H40000000
    Const FILE_SHARE_READ = 1
    Const FILE_SHARE_WRITE = 2
    Const OPEN_EXISTING = 3
    ''' <summary>
    ''' CreateFile returns this on failure; openDevice skips such handles and closeDevice does not
    ''' close them.
    ''' </summary>
    Const INVALID_HANDLE_VALUE = -1
    ''' <summary>
    ''' openDevice keeps a device only when its vendor ID equals this and its product ID is one of
    ''' MyProductIDs; ctlDIO also uses &amp;H110 and &amp;H111 from that list to decide how many
    ''' input bytes to return.
    ''' </summary>
    Public Const MyVendorID = 4946               ' HIDタイプをVid,Pidで指定する場合の数値
    Public MyProductIDs() As Short = {&H110, &H111, &H120, &H121}
    ''' <summary>
    ''' Bit masks for pins 0 to 7 within one port byte, from the lowest bit &amp;H1 to the highest
    ''' &amp;H80.
    ''' </summary>
    Public Const IO_PIN0 As Byte = &H1
    Public Const IO_PIN1 As Byte = &H2
    Public Const IO_PIN2 As Byte = &H4
    Public Const IO_PIN3 As Byte = &H8
    Public Const IO_PIN4 As Byte = &H10
    Public Const IO_PIN5 As Byte = &H20
    Public Const IO_PIN6 As Byte = &H40
    Public Const IO_PIN7 As Byte = &H80
    Public Const IO_PORT2PULLUP_STOP As Byte = &H1
    Public Const IO_PORT4PULLUP_STOP As Byte = &H8
    ''' <summary>
    ''' Combine with Or: IO_CNTR_ON Or IO_CNTR_HI_LO gives &amp;H3, while IO_CNTR_LO_HI is zero and
    ''' adds nothing, so leaving bit 1 clear selects the low-to-high edge.
    ''' </summary>
    Public Const IO_CNTR_ON As Byte = &H1               ' Counter ON
    Public Const IO_CNTR_HI_LO As Byte = &H2            ' H -> L count
    Public Const IO_CNTR_LO_HI As Byte = &H0            ' L -> H count
    Public Const PWM_ENABLE As Byte = &H1
    Public Const OSC_ENABLE As Byte = &H2
    ''' <summary>
    ''' Tested by ctlOscFmtSet on each of the eight format bytes: a byte with OSC_FMT_AD10 set
    ''' counts 2 received bytes even if other bits are set, one with only OSC_FMT_AD08 or OSC_FMT_DI
    ''' counts 1, and one with none counts 0.
    ''' </summary>
    Public Const OSC_FMT_AD10 As Byte = &H80
    Public Const OSC_FMT_AD08 As Byte = &H40
    Public Const OSC_FMT_DI As Byte = &H20
    ''' <summary>
    ''' Upper bound on the oscilloscope bytes ctlOscInput copies out of one reply, whatever length
    ''' the device reports.
    ''' </summary>
    Public Const OSC_RCV_MAX_LENB = 60
#End Region

#Region "Structre"

    ''' <summary>
    ''' Settings block read by getProperty and written by wrtProperty; each field maps to a fixed
    ''' reply byte (ADCount 1, PullUpStop 2, InputPort1-4 at 5-8, OutDefPort1-4 at 9-12, PwmEnable
    ''' 14, Cntr1 15, Cntr2 16), and bytes 3, 4 and 13 have no field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_PROPERTY
        Dim ADCount As Byte
        Dim PullUpStop As Byte
        Dim InputPort1 As Byte
        Dim InputPort2 As Byte
        Dim InputPort3 As Byte
        Dim InputPort4 As Byte
        Dim OutDefPort1 As Byte
        Dim OutDefPort2 As Byte
        Dim OutDefPort3 As Byte
        Dim OutDefPort4 As Byte
        Dim PwmEnable As Byte
        Dim Cntr1 As Byte
        Dim Cntr2 As Byte
    End Structure

    ''' <summary>
    ''' One A/D request and result for ctlADIn: Chanel is sent unchanged, and AD is assembled from a
    ''' low and a high byte of the reply.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_AD
        Dim Chanel As Byte               ' N/A
        Dim AD As UInt16                ' A/D value(LSB)
    End Structure

    ''' <summary>
    ''' One port write for ctlInOut and ctlOutIn, packed as two bytes, Port then Data.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_OUTPUT
        Dim Port As Byte             ' Output Port(0-3)
        Dim Data As Byte             ' Output Data
    End Structure

    ''' <summary>
    ''' One step for ctlCntOut, packed as four bytes in field order, with the wait split into a low
    ''' byte and a high byte.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_CONTINUE_OUTPUT
        Dim Port As Byte          ' Output Port(0-3)
        Dim Data As Byte          ' Output Data
        Dim WaitL As Byte     ' Wait Time: Low Byte
        Dim WaitS As Byte     ' Wait Time: High Byte
    End Structure

    ''' <summary>
    ''' Filled by ctlDIO with one byte per input port; the array gets one more slot than the number
    ''' of bytes filled.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_INPUT
        Dim Data() As Byte           ' Input Data
    End Structure

    ''' <summary>
    ''' Periods for ctlPwmPreriod; each value goes out as two bytes, low byte first.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_PWM_PERIOD
        Dim Period() As UInt16 'ms
    End Structure


    ''' <summary>
    ''' Duty values for ctlPwmDuty, packed exactly like ST_CTL_PWM_PERIOD.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_PWM_DUTY
        Dim Duty() As UInt16 'ms
    End Structure


    ''' <summary>
    ''' ctlCounter decodes each value from four reply bytes, low byte first.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_COUNTER
        Dim Count As UInt32         ' counter value
        Dim InCounter As UInt32     ' internal counter
    End Structure


    ''' <summary>
    ''' Input to ctlOscFmtSet: Period is sent as two bytes, and only the first eight OscFmt bytes
    ''' are sent, with missing ones sent as zero.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_OSC_FMT
        Dim Period As UInt16       ' Data Export Rate(sub clock is 10 oscilation.)
        Dim OscFmt() As Byte      ' Data Export Format
    End Structure

    ''' <summary>
    ''' Filled by ctlOscInput: OscDataLenB keeps the length the device reported, while OscData holds
    ''' at most OSC_RCV_MAX_LENB of those bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure ST_CTL_OSC_INPUT
        Dim OscDataLenB As Byte             ' OscData Length
        Dim OscData() As Byte           ' OscData(Max 60Byte)
    End Structure

#End Region

#Region "API declarations"
    ''' <summary>
    ''' Handles and pointers are declared as 32-bit Integer throughout, and the A-suffixed entry
    ''' points take strings as ANSI, so the device path reaches CreateFile as single-byte text.
    ''' </summary>
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByRef lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageZId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
    Private Declare Function HidD_FreePreparsedData Lib "hid.dll" (ByVal PreparsedData As Integer) As Integer
    Private Declare Function HidD_GetAttributes Lib "hid.dll" (ByVal HidDeviceObject As Integer, ByRef Attributes As HIDD_ATTRIBUTES) As Integer
    Private Declare Function HidD_GetHidGuid Lib "hid.dll" (ByRef HidGuid As GUID) As Integer
    Private Declare Function HidD_GetPreparsedData Lib "hid.dll" (ByVal HidDeviceObject As Integer, ByRef PreparsedData As Integer) As Integer
    Private Declare Function HidP_GetCaps Lib "hid.dll" (ByVal PreparsedData As Integer, ByRef Capabilities As HIDP_CAPS) As Integer
    Private Declare Function HidP_GetValueCaps Lib "hid.dll" (ByVal ReportType As Short, ByRef ValueCaps As Byte, ByRef ValueCapsLength As Short, ByVal PreparsedData As Integer) As Integer
    Private Declare Function lstrcpy Lib "kernel32" Alias "lstrcpyA" (ByVal dest As String, ByVal source As Integer) As String
    Private Declare Function lstrlen Lib "kernel32" Alias "lstrlenA" (ByVal source As Integer) As Integer
    Private Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    ''' <summary>
    ''' Used only to copy the marshalled detail-data header into the managed buffer in openDevice.
    ''' </summary>
    Private Declare Sub RtlMoveMemory Lib "kernel32" (ByRef Destination As Byte, ByVal Source As IntPtr, ByVal Length As Short)
    Private Declare Function SetupDiCreateDeviceInfoList Lib "setupapi.dll" (ByRef ClassGuid As GUID, ByVal hwndParent As Integer) As Integer
    Private Declare Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" (ByVal DeviceInfoSet As Integer) As Integer
    Private Declare Function SetupDiEnumDeviceInterfaces Lib "setupapi.dll" (ByVal DeviceInfoSet As Integer, ByVal DeviceInfoData As Integer, ByRef InterfaceClassGuid As GUID, ByVal MemberIndex As Integer, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Integer
    Private Declare Function SetupDiGetClassDevs Lib "setupapi.dll" Alias "SetupDiGetClassDevsA" (ByRef ClassGuid As GUID, <MarshalAs(UnmanagedType.LPStr)> ByVal Enumerator As String, ByVal hwndParent As Integer, ByVal Flags As Integer) As Integer
    Private Declare Function SetupDiGetDeviceInterfaceDetail Lib "setupapi.dll" Alias "SetupDiGetDeviceInterfaceDetailA" (ByVal DeviceInfoSet As Integer, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, ByVal DeviceInfoData As Integer) As Integer
    Private Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function GetTickCount Lib "kernel32" () As Integer
    Private Declare Function GetLastError Lib "kernel32.dll" () As Long
#End Region

#Region "Private Structure"
    ''' <summary>
    ''' 16-byte GUID layout filled by HidD_GetHidGuid and handed back to the SetupAPI enumeration
    ''' calls.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure GUID
        Dim Data1 As Integer
        Dim Data2 As Short
        Dim Data3 As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public Data4 As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure HIDD_ATTRIBUTES
        Dim Size As Integer
        Dim VendorID As Short
        Dim ProductID As Short
        Dim VersionNumber As Short
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure HIDP_CAPS
        Dim Usage As Short
        Dim UsagePage As Short
        Dim InputReportByteLength As Short
        Dim OutputReportByteLength As Short
        Dim FeatureReportByteLength As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> Public Reserved() As Short
        Dim NumberLinkCollectionNodes As Short
        Dim NumberInputButtonCaps As Short
        Dim NumberInputValueCaps As Short
        Dim NumberInputDataIndices As Short
        Dim NumberOutputButtonCaps As Short
        Dim NumberOutputValueCaps As Short
        Dim NumberOutputDataIndices As Short
        Dim NumberFeatureButtonCaps As Short
        Dim NumberFeatureValueCaps As Short
        Dim NumberFeatureDataIndices As Short
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As IntPtr
        Dim bInheritHandle As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure SP_DEVICE_INTERFACE_DATA
        Dim cbSize As Integer
        Dim InterfaceClassGuid As GUID
        Dim Flags As Integer
        Dim Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' Used only to produce the header bytes of the detail buffer: with Pack 1 its marshalled size
    ''' is 8 bytes, and that size is stored in cbSize; the path itself is taken from the raw byte
    ''' buffer after its first 4 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure SP_DEVICE_INTERFACE_DETAIL_DATA
        Dim cbSize As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public DevicePath() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure SP_DEVINFO_DATA
        Dim cbSize As Integer
        Dim ClassGuid As GUID
        Dim DevInst As Integer
        Dim Reserved As IntPtr
    End Structure
#End Region

    ''' <summary>
    ''' Open handles of matched devices, indexed by device number 0 to gDeviceCnt - 1; ReDim
    ''' Preserve in openDevice leaves one extra slot at index gDeviceCnt.
    ''' </summary>
    Public gHidDevice() As Integer
    ''' <summary>
    ''' Product ID of each matched device at the same index, read by ctlDIO.
    ''' </summary>
    Public gProductID() As UInt16
    ''' <summary>
    ''' Number of matched devices; a value above 0 makes openDevice refuse to run, and every command
    ''' checks deviceNo against it.
    ''' </summary>
    Public gDeviceCnt As Integer = 0

    ''' <summary>
    ''' Report capabilities per device at the same index; sendRcv and every command size their
    ''' buffers from the report lengths stored here.
    ''' </summary>
    Private gCapabilities() As HIDP_CAPS
    ''' <summary>
    ''' Sequence byte shared by all devices and advanced on every sendRcv; it stays within 1 to 255.
    ''' </summary>
    Private gSequence As Byte = 1

#Region "Error Code"
    ''' <summary>
    ''' Return codes of the command methods; ERR_OPEN is also what openDevice returns when devices
    ''' are already open.
    ''' </summary>
    Public Const ERR_NONE = 0
    Public Const ERR_OPEN = -1
    Public Const ERR_NOT_OPEN = -2
    Public Const ERR_NOT_SUPPORT = -3
    Public Const ERR_OTHER = -9
#End Region

    'HIDデバイスオープン
    Function openDevice() As Integer
        ' Returns the number of matching devices opened, 0 when none match, or ERR_OPEN when an
        ' earlier call left devices open; closeDevice resets the count so this can run again.
        If gDeviceCnt > 0 Then
            Return ERR_OPEN
        End If

        Dim bufferSize As Integer                           ' size of the detailDataBuffer
        Dim detailDataBuffer() As Byte                      ' DeviceInterfaceDetailData structure
        Dim devAttributes As HIDD_ATTRIBUTES
        Dim devicePathName As String                   ' device path
        Dim deviceInfoSet As Integer                        ' handle to the device information set
        Dim hidGuid As GUID                                ' GUIDを取得す
        Dim detailDataBufferHandle As GCHandle
        Dim detailDataBufferAddr As IntPtr
        Dim detailDataStructAddr As IntPtr
        Dim memberIndex As Integer
        Dim DeviceInfoData As SP_DEVINFO_DATA
        Dim MyDeviceInterfaceData As SP_DEVICE_INTERFACE_DATA
        Dim myDeviceDetailData As SP_DEVICE_INTERFACE_DETAIL_DATA
        Dim preparsedData As Integer
        Dim requiredSize As Integer
        Dim returnStatus As Integer
        Dim security As SECURITY_ATTRIBUTES
        Dim hidHandle As Integer
        ' HIDクラスGUIDを取得する
        returnStatus = HidD_GetHidGuid(hidGuid)
        ' Only interfaces that are present and registered under the HID interface class are
        ' listed.
        deviceInfoSet = SetupDiGetClassDevs(hidGuid, vbNullString, 0, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        '　デバイスインターフェイスを取得する
        memberIndex = 0
        ' Walks interface indices from 0 until SetupDiEnumDeviceInterfaces reports no further
        ' entry, which is the only way out of the loop.
        Do
            MyDeviceInterfaceData.cbSize = Marshal.SizeOf(MyDeviceInterfaceData)
            returnStatus = SetupDiEnumDeviceInterfaces(deviceInfoSet, 0, hidGuid, memberIndex, MyDeviceInterfaceData)
            If (returnStatus = 0) Then
                Exit Do ' デバイスインターフェイスがなくなった場合
            End If

            DeviceInfoData.cbSize = Marshal.SizeOf(DeviceInfoData)
            ' This first detail call passes no buffer, so Windows only fills requiredSize with the
            ' size the detail data needs.
            returnStatus = SetupDiGetDeviceInterfaceDetail(deviceInfoSet, MyDeviceInterfaceData, 0, 0, requiredSize, 0)
            bufferSize = requiredSize
            myDeviceDetailData.cbSize = Marshal.SizeOf(myDeviceDetailData)
            ' ReDim gives requiredSize + 1 bytes, one more than the size reported.
            ReDim detailDataBuffer(bufferSize)
            ' The header struct is marshalled to unmanaged memory and its bytes copied to the
            ' start of the buffer, so its cbSize field sits where the second detail call reads it.
            detailDataStructAddr = Marshal.AllocHGlobal(Marshal.SizeOf(myDeviceDetailData))
            Marshal.StructureToPtr(myDeviceDetailData, detailDataStructAddr, False)
            RtlMoveMemory(detailDataBuffer(0), detailDataStructAddr, Marshal.SizeOf(myDeviceDetailData))
            ' The buffer is pinned so the garbage collector cannot move it while the native call
            ' writes into it, and it is unpinned right after.
            detailDataBufferHandle = GCHandle.Alloc(detailDataBuffer, GCHandleType.Pinned)
            detailDataBufferAddr = detailDataBufferHandle.AddrOfPinnedObject
            returnStatus = SetupDiGetDeviceInterfaceDetail(deviceInfoSet, MyDeviceInterfaceData, detailDataBufferAddr, bufferSize, 0, 0)
            detailDataBufferHandle.Free()
            Marshal.FreeHGlobal(detailDataStructAddr)
            ' The whole buffer is decoded with Shift-JIS, and the 4 characters decoded from the
            ' cbSize bytes are dropped to leave the path.
            devicePathName = Encoding.GetEncoding("Shift-JIS").GetString(detailDataBuffer)
            devicePathName = devicePathName.Substring(4)
            ' コンピュータのセキュリティ権限を返す
            security.nLength = Marshal.SizeOf(security)
            security.lpSecurityDescriptor = CType(0, IntPtr)
            security.bInheritHandle = 0
            ' HIDデバイスを開く
            hidHandle = CreateFile(devicePathName, GENERIC_WRITE Or GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, security, OPEN_EXISTING, 0, 0)
            If (Not (hidHandle = INVALID_HANDLE_VALUE)) Then
                'デバイスの属性を取得
                devAttributes.Size = Marshal.SizeOf(devAttributes)
                ' Vendor must equal MyVendorID and the product must be in MyProductIDs; any other
                ' HID device opened here is closed again in the Else branch.
                returnStatus = HidD_GetAttributes(hidHandle, devAttributes)
                ' インストールされているデバイスの属性が指定したVIDとPIDに一致するかどうか
                If (devAttributes.VendorID = MyVendorID And Array.IndexOf(MyProductIDs, devAttributes.ProductID) >= 0) Then
                    ' デバイスキャンした個数,ハンドル、プロダクトID、Capability取得
                    gDeviceCnt += 1
                    ' The arrays grow by one per match and the device's data goes at index
                    ' gDeviceCnt - 1; for example the second match raises the count to 2 and fills
                    ' index 1.
                    ReDim Preserve gHidDevice(gDeviceCnt)
                    ReDim Preserve gProductID(gDeviceCnt)
                    ReDim Preserve gCapabilities(gDeviceCnt)
                    gHidDevice(gDeviceCnt - 1) = hidHandle                  ' hidデバイスのハンドルを登録
                    gProductID(gDeviceCnt - 1) = devAttributes.ProductID    ' プロダクトID登録
                    ' Preparsed data is needed only to read the capabilities and is freed straight
                    ' after.
                    HidD_GetPreparsedData(hidHandle, preparsedData)  ' Capabilityを取得
                    HidP_GetCaps(preparsedData, gCapabilities(gDeviceCnt - 1))   ' Capabilityデータから機能情報を抽出
                    HidD_FreePreparsedData(preparsedData)

                Else

                    ' デバイスが指定したタイプでない場合はクローズ
                    returnStatus = CloseHandle(hidHandle)

                End If

            End If

            memberIndex = memberIndex + 1
        Loop
        ' Frees the enumeration list; the handles of matched devices stay open for later commands.
        SetupDiDestroyDeviceInfoList(deviceInfoSet)
        Return gDeviceCnt
    End Function

    'HIDデバイスクローズ
    Sub closeDevice()
        ' Closes every stored handle and resets gDeviceCnt to 0, which each command treats as no
        ' device open and which lets openDevice enumerate again; gProductID and gCapabilities keep
        ' their contents until the next open resizes them.
        Dim cnt As Integer
        For cnt = 0 To gDeviceCnt - 1
            If gHidDevice(cnt) <> INVALID_HANDLE_VALUE Then
                CloseHandle(gHidDevice(cnt))
            End If
        Next
        gDeviceCnt = 0
        ReDim gHidDevice(0)
    End Sub

    '==========================================
    ' USB-IO送受信
    '==========================================
    Public Function sendRcv(ByVal sendData() As Byte, ByRef rcvData() As Byte, Optional ByVal deviceNo As Integer = 0) As Integer


        ' Any runtime error in this method, such as an index beyond a report buffer, jumps to
        ' ERR_PROC, shows the message and returns ERR_OTHER.
        On Error GoTo ERR_PROC

        Dim i As Integer
        Dim rc As Integer
        Dim bytesRead As Integer
        Dim bytesWritten As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte


        ' A device number outside 0 to gDeviceCnt - 1, including any call made before openDevice,
        ' returns ERR_NOT_OPEN before anything is sent.
        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then
            Return ERR_NOT_OPEN
        End If

        ' Sizes come from the capabilities read at open; the fixed indices below need both reports
        ' to be at least 65 bytes and sendData to hold at least 63 bytes.
        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)
        ReDim rcvBuffer(gCapabilities(deviceNo).InputReportByteLength - 1)

        sndBuffer(0) = 0            ' is always 0

        ' Keeps the sequence within 1 to 255 and never 0: 254 becomes 255, while 255 is reset to 0
        ' and then becomes 1.
        If gSequence >= 255 Then    ' sequense is 1 to 255
            gSequence = 0
        End If
        gSequence += 1

        ' Caller bytes 0 to 62 go to report bytes 1 to 63, so caller index k is report byte k + 1;
        ' report byte 64 is kept for the sequence.
        For i = 1 To 63
            sndBuffer(i) = sendData(i - 1)  ' Report data
        Next

        sndBuffer(64) = gSequence   ' sequense

        ' The WriteFile return value is not used; success is judged only by whether the full
        ' output report length was written.
        rc = WriteFile(gHidDevice(deviceNo), sndBuffer(0), gCapabilities(deviceNo).OutputReportByteLength, bytesWritten, 0)


        If gCapabilities(deviceNo).OutputReportByteLength <> bytesWritten Then
            Return ERR_OTHER
        End If

        ' Polls up to 251 reads (i = 0 to 250) with a 1 ms sleep after each miss, discarding
        ' replies whose byte 64 differs; when the read at i = 250 still does not match, the call
        ' returns ERR_OTHER, so the bound of 256 is never reached.
        For i = 0 To 256
            ReadFile(gHidDevice(deviceNo), rcvBuffer(0), gCapabilities(deviceNo).InputReportByteLength, bytesRead, 0)

            If gSequence = rcvBuffer(64) Then
                Exit For
            End If

            System.Threading.Thread.Sleep(1)

            If i = 250 Then
                Return ERR_OTHER
            End If

        Next

        ' Copies reply bytes 1 to UBound - 1 into rcvData from index 0; for a 65-byte input report
        ' that is bytes 1 to 63, leaving out the report ID and the sequence byte, and report byte
        ' k becomes rcvData(k - 1), the same shift used on send.
        For i = 1 To UBound(rcvBuffer, 1) - 1
            rcvData(i - 1) = rcvBuffer(i)
        Next

        Return ERR_NONE


ERR_PROC:
        MsgBox(Err.Description)
        Return ERR_OTHER

    End Function
    '==========================================
    ' シリアル番号書き込み

    ' 戻り値   = 0: 成功、-2: デバイス未オープン
    '         = -3: 機能が実装されていない
    '            <0: エラー

    ' 注意事項 
    '  for One USB-IO KIT
    '==========================================
    Public Function wrtDeviceSerial(ByVal DeviceSerial As Byte, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Read-modify-write: a &HF0 read fetches the current block, bytes 1 to 61 are copied back
        ' unchanged, byte 62 takes the new serial, and &HF1 writes the block.
        Dim rtn As Integer
        Dim i As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)
        ' The reply buffer is sized from the output report length like the send buffer; sendRcv
        ' fills its indices 0 to InputReportByteLength - 3.
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)

        sndBuffer(0) = &HF0

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        ' Checked ahead of rtn: a reply byte 1 equal to Asc("t") returns ERR_NOT_SUPPORT without
        ' the write step.
        If rcvBuffer(1) = Asc("t") Then ' NG?
            Return ERR_NOT_SUPPORT
        End If

        If rtn = ERR_NONE Then

            sndBuffer(0) = &HF1

            For i = 1 To 61
                sndBuffer(i) = rcvBuffer(i)
            Next

            ' Byte 62 is the serial slot, the same offset getDeviceSerial reads.
            sndBuffer(62) = DeviceSerial

            rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        End If

        Return rtn

    End Function

    '==========================================
    ' シリアル番号取得
    ' 戻り値   = 0: 成功、-2: デバイス未オープン
    '         = -3: 機能が実装されていない
    '            <0: エラー

    ' 注意事項 
    '  for One USB-IO KIT
    '==========================================
    Public Function getDeviceSerial(ByRef DeviceSerial As Byte, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Reads the block with &HF0 and takes the serial from reply byte 62; DeviceSerial is left
        ' unchanged when the transfer fails or the device answers "t".
        Dim rtn As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)

        sndBuffer(0) = &HF0

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        If rcvBuffer(1) = Asc("t") Then ' NG?
            Return ERR_NOT_SUPPORT
        End If

        If rtn = ERR_NONE Then
            DeviceSerial = rcvBuffer(62)
        End If

        Return rtn

    End Function

    '==========================================
    ' USB-IOプロパティ取得
    ' 戻り値   = 0: 成功、-2: デバイス未オープン
    '            <0: エラー

    ' 注意事項 
    '  for One USB-IO KIT
    '==========================================
    Public Function getProperty(ByRef prt As ST_CTL_PROPERTY, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Sends &HF8 and, only on success, copies the fixed reply offsets listed for
        ' ST_CTL_PROPERTY into prt; on failure prt stays as the caller passed it.
        Dim rtn As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte


        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = &HF8

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        If rtn = ERR_NONE Then
            prt.ADCount = rcvBuffer(1)
            prt.PullUpStop = rcvBuffer(2)
            prt.InputPort1 = rcvBuffer(5)
            prt.InputPort2 = rcvBuffer(6)
            prt.InputPort3 = rcvBuffer(7)
            prt.InputPort4 = rcvBuffer(8)
            prt.OutDefPort1 = rcvBuffer(9)
            prt.OutDefPort2 = rcvBuffer(10)
            prt.OutDefPort3 = rcvBuffer(11)
            prt.OutDefPort4 = rcvBuffer(12)
            prt.PwmEnable = rcvBuffer(14)
            prt.Cntr1 = rcvBuffer(15)
            prt.Cntr2 = rcvBuffer(16)
        End If

        Return rtn

    End Function

    '==========================================
    ' USB-IOプロパティ書込み
    ' 戻り値   = 0: 成功、-2: デバイス未オープン
    '            <0: エラー

    ' 注意事項 
    '  for One USB-IO KIT
    '==========================================
    Public Function wrtProperty(ByVal prt As ST_CTL_PROPERTY, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Reads the current block with &HF8 first, so bytes with no field in ST_CTL_PROPERTY (3,
        ' 4, 13 and those after 16) are written back as read; if that read fails nothing is
        ' written and its error code is returned.
        Dim rtn As Integer
        Dim i As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN

        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = &HF8

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        If rtn = ERR_NONE Then

            ' Copies reply indices 0 to UBound - 1 into the send buffer, then index 0 is replaced
            ' by the write command &HF9.
            For i = 0 To UBound(rcvBuffer, 1) - 1
                sndBuffer(i) = rcvBuffer(i)
            Next

            sndBuffer(0) = &HF9
            sndBuffer(1) = prt.ADCount
            sndBuffer(2) = prt.PullUpStop
            sndBuffer(5) = prt.InputPort1
            sndBuffer(6) = prt.InputPort2
            sndBuffer(7) = prt.InputPort3
            sndBuffer(8) = prt.InputPort4
            sndBuffer(9) = prt.OutDefPort1
            sndBuffer(10) = prt.OutDefPort2
            sndBuffer(11) = prt.OutDefPort3
            sndBuffer(12) = prt.OutDefPort4
            sndBuffer(14) = prt.PwmEnable
            sndBuffer(15) = prt.Cntr1
            sndBuffer(16) = prt.Cntr2

            rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        End If
        Return rtn

    End Function

    '==========================================
    ' IO Input->Output
    ' rtn =   0: 成功
    '        <0: エラー

    '  for USB-IO KIT
    '==========================================
    Public Function ctlInOut(ByRef stInput As ST_CTL_INPUT, ByVal stOutput() As ST_CTL_OUTPUT, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Same packing and reply handling as ctlOutIn; only the command byte given to ctlDIO
        ' differs, &H20 here.
        Dim rtn As Integer

        rtn = ctlDIO(&H20, stOutput, stInput, deviceNo)

        Return rtn

    End Function

    '==============================================================
    ' Digital I/O Output -> Input
    ' rtn =   0: 成功
    '        <0: エラー

    '   for USB-IO KIT
    '==============================================================
    Public Function ctlOutIn(ByVal stOutput() As ST_CTL_OUTPUT, ByRef stInput As ST_CTL_INPUT, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Passes &H21 to ctlDIO; the parameter order differs from ctlInOut, but both reach the
        ' same code.
        Dim rtn As Integer

        rtn = ctlDIO(&H21, stOutput, stInput, deviceNo)

        Return rtn

    End Function

    ''' <summary>
    ''' Shared body of ctlInOut and ctlOutIn: packs the outputs after the command byte, exchanges
    ''' one report, and on success returns the leading input bytes of the reply in stInput, their
    ''' count chosen by product ID.
    ''' </summary>
    Private Function ctlDIO(ByVal cmdData As Byte, ByVal stOutput() As ST_CTL_OUTPUT, ByRef stInput As ST_CTL_INPUT, ByVal deviceNo As Integer) As Integer
        Dim rtn As Integer
        Dim i As Integer
        Dim inpNo As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = cmdData

        ' Only elements 0 to UBound - 1 are packed, so an array declared Dim a(2) sends two
        ' entries: a(0) to bytes 1 and 2, a(1) to bytes 3 and 4, and a(2) is not sent; unfilled
        ' bytes stay 0.
        For i = 0 To UBound(stOutput, 1) - 1
            sndBuffer(1 + i * 2) = stOutput(i).Port
            sndBuffer(2 + i * 2) = stOutput(i).Data
        Next

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        If rtn = ERR_NONE Then
            ' Input byte count by product: &H110 gives 3, &H111 gives 4, and any other matched
            ' product gives 2.
            If gProductID(deviceNo) = &H110 Then            ' Product ID is &H110
                inpNo = 3
            ElseIf gProductID(deviceNo) = &H111 Then        ' Product ID is &H111
                inpNo = 4
            Else
                inpNo = 2
            End If

            ' Data gets inpNo + 1 slots, but only slots 0 to inpNo - 1 are filled, from reply
            ' bytes 1 to inpNo.
            ReDim stInput.Data(inpNo)
            For i = 0 To inpNo - 1
                stInput.Data(i) = rcvBuffer(i + 1)
            Next
        End If

        Return rtn

    End Function
    '==============================================================
    ' A/D入力
    ' rtn =   0: 成功、-2: デバイス未オープン
    '      <-1: 機能が実装されていない
    '        <0: エラー

    ' 注意事項 
    '  for One USB-IO KIT
    '==============================================================
    Public Function ctlADIn(ByRef stAD() As ST_CTL_AD, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Each A/D entry takes three bytes: the channel is sent at 1 + 3i, and the reply carries
        ' the value's low byte at 2 + 3i and its high byte at 3 + 3i.
        Dim rtn As Integer
        Dim i As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = &H2A         ' command

        ' As in ctlDIO, the last array element is neither sent nor filled.
        For i = 0 To UBound(stAD, 1) - 1
            sndBuffer(1 + i * 3) = stAD(i).Chanel
        Next

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        If rtn = ERR_NONE Then
            For i = 0 To UBound(stAD, 1) - 1
                ' Assembled low byte first: low byte &H34 and high byte &H02 give &H0234, which is
                ' 564.
                stAD(i).AD = CType(rcvBuffer(3 + i * 3) * 256 Or rcvBuffer(2 + i * 3), UInt16)
            Next
        End If

        Return rtn
    End Function
    '==============================================================
    ' PWM period設定
    ' rtn =   0: 成功、-2: デバイス未オープン
    '      <-1: 機能が実装されていない
    '        <0: エラー
    '==============================================================
    Public Function ctlPwmPreriod(ByVal stPeriod As ST_CTL_PWM_PERIOD, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Each period goes out as two bytes, low then high, at 1 + 2i and 2 + 2i: 1000 (&H03E8) is
        ' sent as &HE8 then &H03. The last array element is not sent, and the reply is not
        ' examined.
        Dim rtn As Integer
        Dim i As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN  ' set error code
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = &H40         ' command

        For i = 0 To UBound(stPeriod.Period, 1) - 1
            sndBuffer(1 + i * 2) = CByte(stPeriod.Period(i) And &HFF)
            sndBuffer(2 + i * 2) = CByte((stPeriod.Period(i) >> 8))
        Next

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        Return rtn

    End Function
    '==============================================================
    ' PWM duty設定
    ' rtn =   0: 成功、-2: デバイス未オープン
    '      <-1: 機能が実装されていない
    '        <0: エラー
    '==============================================================
    Public Function ctlPwmDuty(ByVal stDuty As ST_CTL_PWM_DUTY, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Same layout as ctlPwmPreriod under command &H41, with duty values in place of periods.
        Dim rtn As Integer
        Dim i As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN  ' set error code
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = &H41         ' command

        For i = 0 To UBound(stDuty.Duty, 1) - 1
            sndBuffer(1 + i * 2) = CByte(stDuty.Duty(i) And &HFF)
            sndBuffer(2 + i * 2) = CByte((stDuty.Duty(i) >> 8))
        Next

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        Return rtn

    End Function
    '==============================================================
    ' PWM on/off
    ' rtn =   0: 成功、-2: デバイス未オープン
    '      <-1: 機能が実装されていない
    '        <0: エラー

    ' 注意事項 
    '   for USB-IO KIT
    '==============================================================
    Public Function ctlPwmOn(ByVal PwmOn As Byte, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Sends PwmOn unchanged in byte 1 after command &H42; the caller picks the flag value, for
        ' example PWM_ENABLE.
        Dim rtn As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN  ' set error code
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = &H42         ' command
        sndBuffer(1) = PwmOn

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        Return rtn

    End Function
    '==============================================================
    ' カウンタ入力
    ' rtn =   0: 成功、-2: デバイス未オープン
    '      <-1: 機能が実装されていない
    '        <0: エラー

    ' 注意事項 
    '  for One USB-IO KIT
    '==============================================================
    Public Function ctlCounter(ByRef Cntr() As ST_CTL_COUNTER, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Reads both counters with &H4A; the reply holds counter 0 in bytes 1 to 8 and counter 1
        ' in bytes 9 to 16, each as a four-byte Count followed by a four-byte InCounter, low byte
        ' first.
        Dim rtn As Integer
        Dim i As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN  ' set error code
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = &H4A         ' command

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)  ' データ送受信

        ' Cntr is replaced by a three-slot array and only slots 0 and 1 are filled; decoding runs
        ' whatever rtn is, so the caller has to check the return value before using the counts.
        ReDim Cntr(2)
        For i = 0 To 1
            ' Example: bytes &H10, &H27, 0, 0 give 16 + (39 << 8) = &H2710, which is 10000.
            Cntr(i).Count = rcvBuffer(1 + i * 8) +
                               (CType(rcvBuffer(2 + i * 8), UInt32) << 8) +
                               (CType(rcvBuffer(3 + i * 8), UInt32) << 16) +
                               (CType(rcvBuffer(4 + i * 8), UInt32) << 24)
            Cntr(i).InCounter = rcvBuffer(5 + i * 8) +
                               (CType(rcvBuffer(6 + i * 8), UInt32) << 8) +
                               (CType(rcvBuffer(7 + i * 8), UInt32) << 16) +
                               (CType(rcvBuffer(8 + i * 8), UInt32) << 24)
        Next
        Return rtn

    End Function
    '==============================================================
    ' 連続出力
    ' rtn =   0: 成功、-2: デバイス未オープン
    '      <-1: 機能が実装されていない
    '        <0: エラー
    '==============================================================
    Public Function ctlCntOut(ByVal cntOut() As ST_CTL_CONTINUE_OUTPUT, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Packs each step into four bytes from 1 + 4i (Port, Data, WaitL, WaitS) after command
        ' &H22; the last array element is not sent, and since sendRcv forwards only caller bytes 0
        ' to 62, at most 15 steps reach the device complete.
        Dim rtn As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte
        Dim i As Integer

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN  ' set error code
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = &H22         ' command

        For i = 0 To UBound(cntOut, 1) - 1
            sndBuffer(1 + i * 4) = cntOut(i).Port
            sndBuffer(2 + i * 4) = cntOut(i).Data
            sndBuffer(3 + i * 4) = cntOut(i).WaitL
            sndBuffer(4 + i * 4) = cntOut(i).WaitS
        Next

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        Return rtn

    End Function
    '==============================================================
    ' オシロ出力フォーマット設定
    '   SetCtlOscFmt
    ' rtn =  >0: データ受信バイト数
    '      <=0: エラー
    '==============================================================
    Public Function ctlOscFmtSet(ByVal oscFmt As ST_CTL_OSC_FMT, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Sends the export period, low byte first, and eight format bytes with &H44; on success it
        ' returns the byte total those formats add up to instead of ERR_NONE.
        Dim rtn As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte
        Dim RcvSum As Integer
        Dim i As Integer

        RcvSum = 0      ' initialize receive data size

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN  ' set error code
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length

        sndBuffer(0) = &H44         ' command
        sndBuffer(1) = CByte(oscFmt.Period And &HFF)     ' Data Export Rate Lower Byte
        sndBuffer(2) = CByte((oscFmt.Period >> 8) And &HFF)     ' Data Export Rate Higher Byte

        ' ReDim Preserve on this local copy gives the array nine slots, so indices 0 to 7 exist
        ' whatever length the caller supplied; missing entries are sent as 0 and add nothing to
        ' the total.
        ReDim Preserve oscFmt.OscFmt(8)
        For i = 0 To 7      ' OscFmt 0 To 7
            sndBuffer(3 + i) = oscFmt.OscFmt(i)
            ' Example: formats &H80, &H40, &H20 followed by five zeros add 2 + 1 + 1, so a
            ' successful call returns 4.
            If (oscFmt.OscFmt(i) And OSC_FMT_AD10) <> 0 Then        ' is 10bit AD value?
                RcvSum += 2     ' ten-digit
            ElseIf ((oscFmt.OscFmt(i) And OSC_FMT_AD08) <> 0 Or (oscFmt.OscFmt(i) And OSC_FMT_DI) <> 0) Then   ' is 08bit AD value or digital I/O value?
                RcvSum += 1     ' eight-digit
            End If
        Next

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        ' When no format byte carries a flag, RcvSum is 0, so success then returns 0, the same
        ' value as ERR_NONE.
        If rtn = ERR_NONE Then
            rtn = RcvSum        ' set uploadilng data byte size
        End If

        Return rtn

    End Function

    '==============================================================
    ' オシロ入力
    '   GetOscBuf
    ' rtn =   0: 成功、-2: デバイス未オープン
    '      <-1: 機能が実装されていない
    '        <0: エラー
    '==============================================================
    Public Function ctlOscInput(ByRef oscInput As ST_CTL_OSC_INPUT, Optional ByVal deviceNo As Integer = 0) As Integer

        ' Fetches one block with &H45: reply byte 1 holds the data length and the data starts at
        ' byte 2.
        Dim rtn As Integer
        Dim sndBuffer() As Byte
        Dim rcvBuffer() As Byte
        Dim i As Integer

        If deviceNo < 0 Or deviceNo >= gDeviceCnt Then  ' check for HID device
            Return ERR_NOT_OPEN  ' set error code
        End If

        ReDim sndBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set output report length
        ReDim rcvBuffer(gCapabilities(deviceNo).OutputReportByteLength - 1)     ' set input report length
        sndBuffer(0) = &H45         ' command

        rtn = sendRcv(sndBuffer, rcvBuffer, deviceNo)

        ' The length and data are read whatever rtn is, so callers should check the return value
        ' before using them.
        oscInput.OscDataLenB = rcvBuffer(1)
        ' A length below 60 copies that many bytes, e.g. 12 copies reply bytes 2 to 13 into
        ' OscData(0 to 11); 60 or more copies exactly 60, bytes 2 to 61, while OscDataLenB keeps
        ' the reported value. Either way OscData ends with one spare slot.
        If OSC_RCV_MAX_LENB > oscInput.OscDataLenB Then
            ReDim oscInput.OscData(oscInput.OscDataLenB)
            For i = 0 To oscInput.OscDataLenB - 1
                oscInput.OscData(i) = rcvBuffer(2 + i)
            Next
        Else
            ReDim oscInput.OscData(OSC_RCV_MAX_LENB)
            For i = 0 To OSC_RCV_MAX_LENB - 1
                oscInput.OscData(i) = rcvBuffer(2 + i)
            Next
        End If

        Return rtn

    End Function

End Class
