' Builds a machine fingerprint from hardware and OS identifiers read through WMI and the native IP
' Helper API. Each Get* method queries its source once, stores the answer in a shared value/flag
' pair and returns that stored string on later calls. GetHardwareID hashes these strings with MD5
' and keeps two bytes per component, producing six dash-separated groups of four hex digits.
' GetHardwareIDv2 applies the same formatting to strings the caller supplies. The identifier
' overloads and GetManagementCollection are the shared WMI helpers, and GetAdapters reads the
' first adapter's physical address through interop for GetMACAddress.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Management

Class HIDxv2
    ''' <summary>
    ''' Each source has a value/checked pair. Once the flag is set, the method returns the stored
    ''' value without querying again, even when that value is empty, so a lookup that failed is not
    ''' retried for the life of the process.
    ''' </summary>
    Private Shared cpu_value As String = ""
    Private Shared cpu_checked As Boolean = False
    Private Shared mainboard_value As String = ""
    Private Shared mainboard_checked As Boolean = False
    Private Shared bios_value As String = ""
    Private Shared bios_checked As Boolean = False
    Private Shared os_value As String = ""
    Private Shared os_checked As Boolean = False
    Private Shared hdd_value As String = ""
    Private Shared hdd_checked As Boolean = False
    Private Shared mac_value As String = ""
    Private Shared mac_checked As Boolean = False

    ''' <summary>
    ''' Fixed 16-character inline buffer holding an IPv4 address as dotted text.
    ''' </summary>
    Friend Structure IP_ADDRESS_STRING
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)>
        Public Address As String
    End Structure

    ''' <summary>
    ''' Node of a native linked list; Next is a raw pointer and is never followed in this class.
    ''' </summary>
    Friend Structure IP_ADDR_STRING
        Public [Next] As IntPtr
        Public IpAddress As IP_ADDRESS_STRING
        Public IpMask As IP_ADDRESS_STRING
        Public Context As Int32
    End Structure

    ''' <summary>
    ''' Managed mirror of the native IP_ADAPTER_INFO record. PtrToStructure copies fields by
    ''' position, so the field order, types and SizeConst lengths must match the native layout, or
    ''' later fields such as Address read the wrong bytes.
    ''' </summary>
    Friend Structure IP_ADAPTER_INFO
        Public [Next] As IntPtr
        Public ComboIndex As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public AdapterName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=132)>
        Public AdapterDescription As String
        Public AddressLength As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
        Public Address() As Byte
        Public Index As Int32
        Public Type As UInteger
        Public DhcpEnabled As UInteger
        Public CurrentIpAddress As IntPtr
        Public IpAddressList As IP_ADDR_STRING
        Public GatewayList As IP_ADDR_STRING
        Public DhcpServer As IP_ADDR_STRING
        Public HaveWins As Boolean
        Public PrimaryWinsServer As IP_ADDR_STRING
        Public SecondaryWinsServer As IP_ADDR_STRING
        Public LeaseObtained As Int32
        Public LeaseExpires As Int32
    End Structure

    ''' <summary>
    ''' Fills the buffer with adapter records. When the buffer is too small, it writes the required
    ''' byte count back through pBufOutLen and returns an error code, and GetAdapters relies on that
    ''' behaviour.
    ''' </summary>
    <DllImport("iphlpapi.dll", EntryPoint:="GetAdaptersInfo", CharSet:=CharSet.Ansi)>
    Public Shared Function GetAdaptersInfo(ByVal pAdapterInfo As IntPtr, ByRef pBufOutLen As Long) As Integer
    End Function

    ''' <summary>
    ''' Groups always come out in the order BIOS, CPU, MAC, mainboard, HDD, OS, whatever the
    ''' parameter order. The result has six groups of four hex digits, 29 characters in all. Strings
    ''' are hashed as UTF-16 (Encoding.Unicode), so changing the encoding, the byte indexes or the
    ''' group order changes every ID.
    ''' </summary>
    Friend Shared Function GetHardwareID(ByVal cpu As Boolean, ByVal mac As Boolean, ByVal main As Boolean, ByVal hdd As Boolean, ByVal bios As Boolean, ByVal os As Boolean) As String
        Dim result As [String] = ""
        Dim md5 As New MD5CryptoServiceProvider()
        Dim tmpHash As Byte()
        ' Bytes 3 and 11 each become two uppercase hex digits, so a group is always four
        ' characters; for example, byte values 0x0A and 0xF3 give "0AF3".
        If (bios) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(GetBios()))
            result = tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            result = "92A4-"
        End If
        If (cpu) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(GetCPU()))
            result += tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            ' A disabled component hashes the ID built so far and takes different byte positions.
            ' With BIOS and CPU both off, the input is the UTF-16 bytes of "92A4-", so the group
            ' is fixed for that flag combination but still depends on which earlier components
            ' were on.
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(6).ToString("X2")
            result = result + tmpHash(7).ToString("X2") + "-"
        End If
        If (mac) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(GetMACAddress()))
            result += tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(15).ToString("X2")
            result = result + tmpHash(7).ToString("X2") + "-"
        End If
        If (main) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(GetMainboard()))
            result += tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(2).ToString("X2")
            result = result + tmpHash(14).ToString("X2") + "-"
        End If
        If (hdd) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(GetHDDSerial()))
            result += tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(1).ToString("X2")
            result = result + tmpHash(9).ToString("X2") + "-"
        End If
        ' The last group gets no trailing dash.
        If (os) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(GetOSID()))
            result += tmpHash(3).ToString("X2")
            result += tmpHash(11).ToString("X2")
        Else
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(6).ToString("X2")
            result += tmpHash(8).ToString("X2")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same algorithm, constants and byte positions as GetHardwareID, but it hashes the caller's
    ''' strings instead of querying the machine. Passing the exact strings the Get* methods return
    ''' gives an identical ID; omitted strings default to empty and are hashed as such when their
    ''' flag is on.
    ''' </summary>
    Friend Shared Function GetHardwareIDv2(ByVal cpu As Boolean, ByVal mac As Boolean, ByVal main As Boolean, ByVal hdd As Boolean, ByVal bios As Boolean, ByVal os As Boolean, Optional ByVal scpu As String = "", Optional ByVal smac As String = "", Optional ByVal smain As String = "", Optional ByVal shdd As String = "", Optional ByVal sbios As String = "", Optional ByVal sos As String = "") As String
        Dim result As [String] = ""
        Dim md5 As New MD5CryptoServiceProvider()
        Dim tmpHash As Byte()
        If (bios) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(sbios))
            result = tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            result = "92A4-"
        End If
        If (cpu) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(scpu))
            result += tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(6).ToString("X2")
            result = result + tmpHash(7).ToString("X2") + "-"
        End If
        If (mac) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(smac))
            result += tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(15).ToString("X2")
            result = result + tmpHash(7).ToString("X2") + "-"
        End If
        If (main) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(smain))
            result += tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(2).ToString("X2")
            result = result + tmpHash(14).ToString("X2") + "-"
        End If
        If (hdd) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(shdd))
            result += tmpHash(3).ToString("X2")
            result = result + tmpHash(11).ToString("X2") + "-"
        Else
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(1).ToString("X2")
            result = result + tmpHash(9).ToString("X2") + "-"
        End If
        If (os) Then
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(sos))
            result += tmpHash(3).ToString("X2")
            result += tmpHash(11).ToString("X2")
        Else
            tmpHash = md5.ComputeHash(Encoding.Unicode.GetBytes(result))
            result += tmpHash(6).ToString("X2")
            result += tmpHash(8).ToString("X2")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the first non-empty value of one property across all instances of a WMI class, or an
    ''' empty string if none has one or the query fails.
    ''' </summary>
    Friend Shared Function identifier(ByVal wmiClass As String, ByVal wmiProperty As String) As String
        Dim result As String = ""
        Try
            Dim mc As New ManagementClass(wmiClass)
            Dim moc As ManagementObjectCollection = mc.GetInstances()
            For Each mo As ManagementObject In moc
                If result = "" Then
                    Try
                        ' A null property makes ToString throw; that is caught and the result
                        ' stays empty, so the next instance is tried. Once a value is found, later
                        ' instances are skipped, though the loop still runs to the end.
                        result = mo(wmiProperty).ToString()
                    Catch
                        result = ""
                    End Try
                End If
            Next
        Catch
            result = ""
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Works on a collection that was already fetched, so a caller can query a class once and read
    ''' several properties. Each call enumerates the collection again.
    ''' </summary>
    Friend Shared Function identifier(ByVal moc As ManagementObjectCollection, ByVal wmiProperty As String) As String
        Dim result As String = ""
        Try
            For Each mo As ManagementObject In moc
                If result = "" Then
                    Try
                        result = mo(wmiProperty).ToString()
                    Catch
                        result = ""
                    End Try
                End If
            Next
        Catch
            result = ""
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Has no exception handling, so WMI errors reach the caller.
    ''' </summary>
    Friend Shared Function GetManagementCollection(ByVal wmiClass As String) As ManagementObjectCollection
        Dim mc As New ManagementClass(wmiClass)
        Dim moc As ManagementObjectCollection = mc.GetInstances()
        Return moc
    End Function

    ''' <summary>
    ''' Takes ProcessorId from the first processor that reports a non-empty one. Any failure leaves
    ''' the cached value empty.
    ''' </summary>
    Public Shared Function GetCPU() As String
        If Not cpu_checked Then
            Try
                Dim cpuInfo As String = String.Empty
                Dim bufInfo As String = String.Empty

                Dim managClass As New ManagementClass("Win32_Processor")
                Dim managObj As ManagementObjectCollection = managClass.GetInstances()

                For Each CPU As ManagementObject In managObj
                    If cpuInfo = String.Empty Then
                        ' only return cpuInfo from first CPU
                        Try
                            cpuInfo = CPU.Properties("ProcessorId").Value.ToString()
                            If cpuInfo.Length = 0 Then
                                cpuInfo = String.Empty
                            Else
                                ' Exit Try only leaves the inner block; the loop continues, but
                                ' the empty check skips every later processor.
                                Exit Try
                            End If
                        Catch
                        End Try
                    End If
                Next

                cpu_value = cpuInfo
            Catch
            End Try
            ' Set after the outer Try, so an exception still marks the CPU as checked.
            cpu_checked = True
        End If
        Return cpu_value
    End Function

    Public Shared Function GetMainboard() As String
        If Not mainboard_checked Then
            mainboard_checked = True
            Try
                Dim moc As ManagementObjectCollection = GetManagementCollection("Win32_BaseBoard")
                ' The three values are joined with no separator, and a missing property just adds
                ' nothing.
                mainboard_value = identifier(moc, "Product") & identifier(moc, "Manufacturer") & identifier(moc, "SerialNumber")
            Catch
            End Try
        End If
        Return mainboard_value
    End Function

    Public Shared Function GetBios() As String
        If Not bios_checked Then
            ' Because the flag is set before the query, an exception from WMI here propagates on
            ' the first call, and later calls return the empty cached value.
            bios_checked = True
            Dim moc As ManagementObjectCollection = GetManagementCollection("Win32_BIOS")
            bios_value = identifier(moc, "Manufacturer") & identifier(moc, "SMBIOSBIOSVersion") & identifier(moc, "ReleaseDate") & identifier(moc, "Version")
        End If
        Return bios_value
    End Function

    Public Shared Function GetOSID() As String
        If Not os_checked Then
            os_checked = True
            ' Reads the serial from the first operating-system instance that has one.
            os_value = identifier("Win32_OperatingSystem", "SerialNumber")
        End If
        Return os_value
    End Function

    ''' <summary>
    ''' Returns the trimmed serial of the first non-USB, non-1394 disk that has a usable serial in
    ''' Win32_PhysicalMedia, matched on Tag = DeviceID.
    ''' </summary>
    Public Shared Function GetHDDSerial() As String
        If hdd_checked Then Return hdd_value
        hdd_checked = True
        Dim moPhysicalMediaSerialNumber As ManagementObjectCollection
        Dim ar As New ArrayList()
        Dim mos As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")
        For Each mo As ManagementObject In mos.Get()
            If mo("DeviceID") IsNot Nothing Then
                If mo("InterfaceType") IsNot Nothing Then
                    ' Drives whose interface is USB or IEEE 1394 are left out; drives with no
                    ' DeviceID or no InterfaceType are also skipped.
                    If mo("InterfaceType").ToString() <> "USB" AndAlso mo("InterfaceType").ToString() <> "1394" Then
                        ar.Add(mo("DeviceID").ToString())
                    End If
                End If
            End If
        Next
        mos = New ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMedia")
        moPhysicalMediaSerialNumber = mos.Get()
        ' Drives are tried in the order WMI listed them, and the physical-media collection is
        ' scanned again for each one.
        For Each DeviceID As String In ar
            For Each mo As ManagementObject In moPhysicalMediaSerialNumber
                If mo("Tag") IsNot Nothing Then
                    Dim tag As String = mo("Tag").ToString()
                    If tag = DeviceID Then
                        If mo("SerialNumber") IsNot Nothing Then
                            Dim result As Object = mo("SerialNumber")
                            ' Rejects a serial that is empty or whose first character is 0x1F.
                            If result IsNot Nothing AndAlso result.ToString() <> [String].Empty AndAlso result.ToString()(0) <> Convert.ToChar(&H1F) Then
                                hdd_value = result.ToString().Trim()
                                Return hdd_value
                            End If
                            ' The matching media entry had an unusable serial, so the search moves
                            ' on to the next drive.
                            Exit For
                        End If
                    End If
                End If
            Next
        Next
        ' The flag is already set and hdd_value is still empty, so later calls also return an
        ' empty string.
        Return ""
    End Function

    ''' <summary>
    ''' Prefers the native adapter lookup and falls back to WMI only when that returns nothing.
    ''' </summary>
    Public Shared Function GetMACAddress() As String
        If Not mac_checked Then
            Try
                Dim macInfo As String = GetAdapters()
                If macInfo.Length = 0 Then
                    macInfo = String.Empty
                    Dim managClass As New ManagementClass("Win32_NetworkAdapterConfiguration")
                    Dim managObj As ManagementObjectCollection = managClass.GetInstances()

                    For Each oMAC As ManagementObject In managObj
                        ' Only the first IP-enabled configuration with a non-empty MacAddress is
                        ' used.
                        If macInfo = String.Empty Then
                            ' only return MAC Address from first card
                            Try
                                If oMAC("IPEnabled") IsNot Nothing Then
                                    If (CBool(oMAC("IPEnabled"))) Then
                                        If Not oMAC("MacAddress") Is Nothing Then
                                            If oMAC("MacAddress").ToString().Length > 0 Then
                                                macInfo = oMAC("MacAddress").ToString().ToUpper()
                                                ' Puts the WMI form into the same shape as the
                                                ' native one; for example, "00:1a:2b:3c:4d:5e"
                                                ' becomes "001A2B3C4D5E".
                                                macInfo = macInfo.Replace(":", "")
                                            End If
                                        End If
                                    End If
                                End If
                            Catch
                            End Try
                        Else
                            ' Stops scanning once a MAC has been found.
                            Exit For
                        End If
                    Next
                End If
                mac_value = macInfo
            Catch
            End Try
            mac_checked = True
        End If
        Return mac_value
    End Function

    ''' <summary>
    ''' Returns the physical address of the first adapter the native call reports, as uppercase hex,
    ''' or an empty string on any error.
    ''' </summary>
    Friend Shared Function GetAdapters() As [String]
        Dim buf As IP_ADAPTER_INFO = Nothing
        Dim result As [String] = [String].Empty
        Dim size As Long
        Dim structSize As IntPtr

        Try
            Dim error_Renamed As Integer
            ' The first call allocates room for exactly one record.
            size = Marshal.SizeOf(GetType(IP_ADAPTER_INFO))
            structSize = New System.IntPtr(size)
            Dim ptrStructure As IntPtr = Marshal.AllocHGlobal(structSize)
            error_Renamed = GetAdaptersInfo(ptrStructure, size)
            ' 111 is the Win32 ERROR_BUFFER_OVERFLOW code. The call has already written the
            ' required byte count into size, so the buffer is grown to that size and the call is
            ' repeated once.
            If error_Renamed = 111 Then
                structSize = New System.IntPtr(size)
                ptrStructure = Marshal.ReAllocHGlobal(ptrStructure, structSize)
                error_Renamed = GetAdaptersInfo(ptrStructure, size)
            End If
            If error_Renamed = 0 Then
                ' Only the first record is read and Next is not followed, so with several adapters
                ' only the first one counts.
                buf = CType(Marshal.PtrToStructure(ptrStructure, GetType(IP_ADAPTER_INFO)), IP_ADAPTER_INFO)
                ' Each byte becomes two hex digits; an AddressLength of 6 gives 12 characters,
                ' such as "001A2B3C4D5E".
                For i As Integer = 0 To CInt(buf.AddressLength) - 1
                    result += buf.Address(i).ToString("X2")
                Next
                Marshal.FreeHGlobal(ptrStructure)
            Else
                Marshal.FreeHGlobal(ptrStructure)
            End If
        Catch
        End Try
        Return result
    End Function

End Class
