' Collects hardware, operating-system, processor and network-adapter details through WMI queries
' and exposes them as read-only properties. GetSystemInfo must be called first. It runs three
' independent queries (operating system, computer system, processor) in sequence, each in its own
' Try, and copies the returned values into private fields. The properties only return those
' fields, so before the call they hold empty strings and zeros. A failed query is logged as a
' warning through WriteMon and leaves its own fields as they were, while the later queries still
' run. GetAdaptersInfo works separately: on each call it builds a fresh AdapterInfo from the
' IP-enabled adapter configurations, filling parallel per-adapter arrays through UpdateAdapter.
Imports System.Management

Public Class clsWMI
    ''' <summary>
    ''' These are cached results written only by GetSystemInfo. Strings start empty and numbers
    ''' start at zero, so a property read before any query returns those defaults.
    ''' </summary>
    Dim m_strComputerName As String = ""
    Dim m_strManufacturer As String = ""
    Dim m_StrModel As String = ""
    Dim m_strOSName As String = ""
    Dim m_strOSVersion As String = ""
    Dim m_strSystemType As String = ""
    Dim m_strWindowsDir As String = ""
    Dim m_Processor As String = ""
    Dim m_ClockSpeed As UInt32
    Dim m_Processor_Type As String = ""
    Dim m_LoadPercent As UInt16
    Dim m_Processor_Version As String = ""
    ''' <summary>
    ''' Free physical memory, free virtual memory and total virtual size come from the
    ''' operating-system query in kilobytes. Total physical memory comes from the computer-system
    ''' query in bytes, which is why the properties scale them differently.
    ''' </summary>
    Dim m_FreePhysical As UInt64
    Dim m_FreeVirtual As UInt64
    Dim m_TotalPhysical As UInt64
    Dim m_TotalVirtual As UInt64
    Dim m_NumProcesses As UInt32
    Dim m_NumUsers As UInt32

    Dim m_OSProductSuite As String = ""
    Dim m_ProductType As String = ""
    Dim m_ServicePack As String = ""

    ''' <summary>
    ''' Refreshes the cached fields from three WMI classes in turn. Each loop assigns the fields
    ''' once per returned instance. If a class returns several instances, for example several
    ''' processors, the values of the last one are kept.
    ''' </summary>
    Sub GetSystemInfo()
        Dim WmiOS As ManagementObjectSearcher
        Dim WmiComputer As ManagementObjectSearcher
        Dim WmiProcessor As ManagementObjectSearcher
        Try
            WmiOS = New ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem")
            Dim objItem As ManagementObject
            ' The Using block disposes both the searcher and the result collection, even when a
            ' property read throws. That exception then reaches the outer Catch.
            Using searcher As ManagementObjectSearcher = WmiOS, results As ManagementObjectCollection = WmiOS.Get
            For Each objItem In results
                ' Any property read in this loop that throws ends the query at the outer Catch, so
                ' the fields assigned after it keep their earlier values.
                m_strOSName = objItem("name").ToString
                m_strOSVersion = objItem("version").ToString
                m_strComputerName = objItem("csname").ToString
                m_strWindowsDir = objItem("windowsdirectory").ToString
                m_NumProcesses = CType(objItem("NumberOfProcesses"), UInt32)
                m_NumUsers = CType(objItem("NumberOfUsers"), UInt32)
                '
                Try
                    ' OSProductSuite is a bit mask. Select Case True takes the first case whose
                    ' bit is set, so only the lowest listed bit is reported. For example, suite =
                    ' 18 (2 + 16) gives "Enterprise", not "Terminal Server". A mask of 0 matches
                    ' no case and leaves the previous value.
                    Dim suite As Integer = Convert.ToInt32(objItem("OSProductSuite"))
                    Select Case True
                        Case (suite And 1) <> 0
                            m_OSProductSuite = "Small Business"
                        Case (suite And 2) <> 0
                            m_OSProductSuite = "Enterprise"
                        Case (suite And 4) <> 0
                            m_OSProductSuite = "BackOffice"
                        Case (suite And 8) <> 0
                            m_OSProductSuite = "Communication Server"
                        Case (suite And 16) <> 0
                            m_OSProductSuite = "Terminal Server"
                        Case (suite And 32) <> 0
                            m_OSProductSuite = "Small Business (Restricted)"
                        Case (suite And 64) <> 0
                            m_OSProductSuite = "Embedded NT"
                        Case (suite And 128) <> 0
                            m_OSProductSuite = "Data Center"
                    End Select
                Catch ex As Exception
                    ' A missing or non-numeric value makes Convert throw. Only the suite is
                    ' cleared here, and the rest of the query goes on.
                    m_OSProductSuite = ""
                End Try

                Try
                    ' Values other than 1, 2 or 3 match no case and leave m_ProductType unchanged.
                    Select Case Convert.ToInt32(objItem("ProductType"))
                        Case 1
                            m_ProductType = "Work Station"
                        Case 2
                            m_ProductType = "Domain Controller"
                        Case 3
                            m_ProductType = "Server"
                    End Select
                Catch ex As Exception
                    m_ProductType = ""
                End Try
                ' Joins the major and minor numbers with a dot, e.g. 3 and 0 give "3.0".
                m_ServicePack = objItem("ServicePackMajorVersion").ToString & "." & objItem("ServicePackMinorVersion").ToString
                m_FreePhysical = CType(objItem("FreePhysicalMemory"), UInt64)
                m_FreeVirtual = CType(objItem("FreeVirtualMemory"), UInt64)
                m_TotalVirtual = CType(objItem("TotalVirtualMemorySize"), UInt64)
                ' Each instance is disposed as soon as its values are copied, which releases its
                ' WMI resources before the next iteration.
                objItem.Dispose()
            Next
            End Using
        Catch ex As Exception
            WriteMon("Warning", "System information not available (WMI on OperatingSystem), " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        ' Get the computer name and model
        Try
            ' This second query does not depend on the first and runs even if the operating-system
            ' query failed.
            WmiComputer = New ManagementObjectSearcher("SELECT * FROM Win32_ComputerSystem")
            Dim objItem As ManagementObject
            Using searcher As ManagementObjectSearcher = WmiComputer, results As ManagementObjectCollection = WmiComputer.Get
            For Each objItem In results
                m_strManufacturer = objItem("manufacturer").ToString
                m_StrModel = objItem("model").ToString
                m_strSystemType = objItem("systemtype").ToString
                ' This value is reported in bytes, unlike the kilobyte figures from the
                ' operating-system query, so Physical_Memory_Total returns it without scaling.
                m_TotalPhysical = CType(objItem("totalphysicalmemory"), UInt64)
                objItem.Dispose()
            Next
            End Using
        Catch ex As Exception
            WriteMon("Warning", "System information not available (WMI on ComputerSystem), " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        ' Get the processor details
        Try
            WmiProcessor = New ManagementObjectSearcher("SELECT * FROM Win32_Processor")
            Dim objItem As ManagementObject
            Using searcher As ManagementObjectSearcher = WmiProcessor, results As ManagementObjectCollection = WmiProcessor.Get
            For Each objItem In results
                ' CStr turns a null property into Nothing instead of throwing, unlike the ToString
                ' calls in the other queries.
                m_Processor = CStr(objItem("Description"))
                m_ClockSpeed = CType(objItem("CurrentClockSpeed"), UInt32)
                ' Family is a numeric code translated by GetProcTypeString. Only when it maps to
                ' "Other" (code 1) is the free-text OtherFamilyDescription used instead. Trim and
                ' ToLower make that comparison independent of padding and case.
                m_Processor_Type = GetProcTypeString(CType(objItem("Family"), UInt16))
                If (m_Processor_Type.Trim.ToLower = "other") Then
                    m_Processor_Type = CStr(objItem("OtherFamilyDescription"))
                End If
                m_LoadPercent = CType(objItem("LoadPercentage"), UInt16)
                m_Processor_Version = CStr(objItem("Version"))
                objItem.Dispose()
            Next
            End Using
        Catch ex As Exception
            WriteMon("Warning", "System information not available (WMI on Processor), " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a new AdapterInfo from the IP-enabled adapter configurations, with one entry per
    ''' distinct MAC address, in the order WMI returns them. The per-adapter arrays are parallel, so
    ''' index i in each of them describes the same adapter, and Count gives how many were filled. On
    ''' an error it logs a warning and returns the object as it stands.
    ''' </summary>
    Function GetAdaptersInfo() As AdapterInfo
        Dim ocoll As ManagementObjectSearcher
        Dim objMgmt As ManagementObject
        Dim AdapterInfo As New AdapterInfo
        Dim item As Integer
        Dim newItem As Integer
        Try
            ' item is both the next free index and, after the loop, the number of adapters stored.
            item = 0
            newItem = 0

            ocoll = New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = TRUE")
            If Not ocoll Is Nothing Then
                Using searcher As ManagementObjectSearcher = ocoll, results As ManagementObjectCollection = ocoll.Get

                For Each objMgmt In results
                    If Not objMgmt Is Nothing Then
                        Try
                            ' IndexOf returns -1 when this MAC is not yet stored, so an adapter is
                            ' added only once even if several configurations share its MAC. If the
                            ' lookup throws, newItem becomes 0, which counts as already present,
                            ' and the entry is skipped.
                            newItem = Array.IndexOf(Of String)(AdapterInfo.MACAddress, objMgmt("MACAddress").ToString)
                        Catch ex As Exception
                            newItem = 0
                        End Try
                        If (newItem < 0) Then
                            ' ReDim Preserve with upper bound item grows each array to item + 1
                            ' elements and keeps the earlier entries. All eight arrays must grow
                            ' together so their indexes stay aligned before UpdateAdapter writes
                            ' slot item. For example, the third new adapter has item = 2, which
                            ' gives arrays of length 3.
                            ReDim Preserve AdapterInfo.IPAddresses(item)
                            ReDim Preserve AdapterInfo.Description(item)
                            ReDim Preserve AdapterInfo.DNSHostName(item)
                            ReDim Preserve AdapterInfo.IPEnabled(item)
                            ReDim Preserve AdapterInfo.MACAddress(item)
                            ReDim Preserve AdapterInfo.SubnetMasks(item)
                            ReDim Preserve AdapterInfo.SubnetPrefix(item)
                            ReDim Preserve AdapterInfo.DefaultIPGateways(item)
                            UpdateAdapter(item, AdapterInfo, objMgmt)
                            ' item advances only for adapters that were actually added, so skipped
                            ' duplicates leave no gaps.
                            item += 1
                        End If
                    End If
                Next
                End Using
            End If
            ' This line is reached only when the loop finishes without an exception.
            AdapterInfo.Count = item
        Catch ex As Exception
            WriteMon("Warning", "Network adapter information not available (WMI on NetworkAdapterConfiguration), " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        Return AdapterInfo
    End Function

    ''' <summary>
    ''' Fills slot index of each array in myAdapterInfo from one WMI configuration object. The
    ''' caller must already have sized every array to include that index. Addresses, masks and
    ''' gateways are stored as the arrays WMI returns, because one adapter can have several of each.
    ''' </summary>
    Private Sub UpdateAdapter(ByVal index As Integer, ByRef myAdapterInfo As AdapterInfo, ByRef objMgmt As ManagementObject)
        myAdapterInfo.IPAddresses(index) = CType(objMgmt("IPAddress"), Array)
        ' Removes that text from the description and leaves the rest, including any surrounding
        ' spaces, as it is.
        myAdapterInfo.Description(index) = objMgmt("Description").ToString.Replace("Packet Scheduler Miniport", "")
        myAdapterInfo.DNSHostName(index) = objMgmt("DNSHostName").ToString
        myAdapterInfo.IPEnabled(index) = CType(objMgmt("IPEnabled"), Boolean)
        myAdapterInfo.SubnetMasks(index) = CType(objMgmt("IPSubnet"), Array)
        Dim counter As Integer = 0
        Dim SubMask As String
        ' NetPrefix gets one element per subnet mask, because its upper bound matches the mask
        ' array. Each prefix therefore lines up with the mask at the same position; for example,
        ' two masks yield prefixes at positions 0 and 1.
        Dim NetPrefix(UBound(myAdapterInfo.SubnetMasks(index), 1)) As Integer
        For Each SubMask In myAdapterInfo.SubnetMasks(index)
            NetPrefix(counter) = NetMask2IPPrefix(SubMask)
            counter += 1
        Next
        myAdapterInfo.SubnetPrefix(index) = NetPrefix
        myAdapterInfo.MACAddress(index) = objMgmt("MACAddress").ToString
        myAdapterInfo.DefaultIPGateways(index) = CType(objMgmt("DefaultIPGateway"), Array)
    End Sub

    ''' <summary>
    ''' Each property from here on returns the value last cached by GetSystemInfo. None of them
    ''' queries WMI itself.
    ''' </summary>
    Public ReadOnly Property Processor As String
        Get
            Processor = m_Processor
        End Get
    End Property

    Public ReadOnly Property CPUSpeed As UInt32
        Get
            CPUSpeed = m_ClockSpeed
        End Get
    End Property

    Public ReadOnly Property Processor_Type As String
        Get
            Processor_Type = m_Processor_Type
        End Get
    End Property

    ''' <summary>
    ''' Convert.ToInt16 checks the range and throws for values above 32767.
    ''' </summary>
    Public ReadOnly Property Load_Percent As Int16
        Get
            Load_Percent = Convert.ToInt16(m_LoadPercent)
        End Get
    End Property

    Public ReadOnly Property Processor_Version As String
        Get
            Processor_Version = m_Processor_Version
        End Get
    End Property

    ''' <summary>
    ''' The cached value is in kilobytes, and multiplying by 1024 converts it to bytes, e.g. 2048
    ''' becomes 2097152. Convert.ToInt64 checks that the unsigned value fits in a signed 64-bit
    ''' result.
    ''' </summary>
    Public ReadOnly Property Physical_Memory_Free As Int64 ' As UInt64
        Get
            Physical_Memory_Free = Convert.ToInt64(m_FreePhysical) * 1024
        End Get
    End Property

    Public ReadOnly Property Virtual_Memory_Free As Int64 ' As UInt64
        Get
            Virtual_Memory_Free = Convert.ToInt64(m_FreeVirtual) * 1024
        End Get
    End Property

    Public ReadOnly Property Physical_Memory_Total As Int64 ' As UInt64
        Get
            ' There is no scaling here because the computer-system query already reports bytes.
            Physical_Memory_Total = Convert.ToInt64(m_TotalPhysical)
        End Get
    End Property

    Public ReadOnly Property Virtual_Memory_Total As Int64 ' As UInt64
        Get
            ' Same kilobyte-to-bytes conversion as the free-memory properties.
            Virtual_Memory_Total = Convert.ToInt64(m_TotalVirtual) * 1024
        End Get
    End Property

    Public ReadOnly Property Process_Count As Integer
        Get
            Process_Count = Convert.ToInt32(m_NumProcesses)
        End Get
    End Property

    Public ReadOnly Property Active_Users_Count As Integer
        Get
            Active_Users_Count = Convert.ToInt32(m_NumUsers)
        End Get
    End Property

    Public ReadOnly Property OS_Product_Suite As String
        Get
            OS_Product_Suite = m_OSProductSuite
        End Get
    End Property

    Public ReadOnly Property OS_Product_Type As String
        Get
            OS_Product_Type = m_ProductType
        End Get
    End Property

    Public ReadOnly Property OS_Service_Pack As String
        Get
            OS_Service_Pack = m_ServicePack
        End Get
    End Property

    Public ReadOnly Property ComputerName() As String
        Get
            ComputerName = m_strComputerName
        End Get
    End Property

    Public ReadOnly Property Manufacturer() As String
        Get
            Manufacturer = m_strManufacturer
        End Get
    End Property

    Public ReadOnly Property Model() As String
        Get
            Model = m_StrModel
        End Get
    End Property

    Public ReadOnly Property OsName() As String
        Get
            OsName = m_strOSName
        End Get
    End Property

    Public ReadOnly Property OSVersion() As String
        Get
            OSVersion = m_strOSVersion
        End Get
    End Property

    Public ReadOnly Property SystemType() As String
        Get
            SystemType = m_strSystemType
        End Get
    End Property

    Public ReadOnly Property WindowsDirectory() As String
        Get
            WindowsDirectory = m_strWindowsDir
        End Get
    End Property

    ''' <summary>
    ''' Maps the numeric processor family code to a display label through a fixed table. Codes not
    ''' listed return "Unknown", as does code 2. Code 1 returns "Other", which GetSystemInfo
    ''' replaces with the reported description.
    ''' </summary>
    Private Function GetProcTypeString(ByVal ptype As UInt16) As String
        'this function converts the processor type
        'to a string
        Dim procval As Integer = 0
        procval = Convert.ToInt32(ptype)
        Select Case procval
            Case 1
                GetProcTypeString = "Other"
            Case 2
                GetProcTypeString = "Unknown"
            Case 3
                GetProcTypeString = "8086"
            Case 4
                GetProcTypeString = "80286"
            Case 5
                GetProcTypeString = "80386"
            Case 6
                GetProcTypeString = "80486"
            Case 7
                GetProcTypeString = "8087"
            Case 8
                GetProcTypeString = "80287"
            Case 9
                GetProcTypeString = "80387"
            Case 10
                GetProcTypeString = "80487"
            Case 11
                GetProcTypeString = "Pentium® brand"
            Case 12
                GetProcTypeString = "Pentium® Pro"
            Case 13
                GetProcTypeString = "Pentium® II"
            Case 14
                GetProcTypeString = "Pentium® processor with MMX technology"
            Case 15
                GetProcTypeString = "Celeron™"
            Case 16
                GetProcTypeString = "Pentium® II Xeon"
            Case 17
                GetProcTypeString = "Pentium® III"
            Case 18
                GetProcTypeString = "M1 Family"
            Case 19
                GetProcTypeString = "M2 Family"
            Case 24
                GetProcTypeString = "K5 Family"
            Case 25
                GetProcTypeString = "K6 Family"
            Case 26
                GetProcTypeString = "K6-2"
            Case 27
                GetProcTypeString = "K6-3"
            Case 28
                GetProcTypeString = "AMD Athlon™ Processor Family"
            Case 29
                GetProcTypeString = "AMD® Duron™ Processor"
            Case 30
                GetProcTypeString = "AMD2900 Family"
            Case 31
                GetProcTypeString = "K6-2+"
            Case 32
                GetProcTypeString = "Power PC Family"
            Case 33
                GetProcTypeString = "Power PC 601"
            Case 34
                GetProcTypeString = "Power PC 603"
            Case 35
                GetProcTypeString = "Power PC 603+"
            Case 36
                GetProcTypeString = "Power PC 604"
            Case 37
                GetProcTypeString = "Power PC 620"
            Case 38
                GetProcTypeString = "Power PC X704"
            Case 39
                GetProcTypeString = "Power PC 750"
            Case 48
                GetProcTypeString = "Alpha Family"
            Case 49
                GetProcTypeString = "Alpha 21064"
            Case 50
                GetProcTypeString = "Alpha 21066"
            Case 51
                GetProcTypeString = "Alpha 21164"
            Case 52
                GetProcTypeString = "Alpha 21164PC"
            Case 53
                GetProcTypeString = "Alpha 21164a"
            Case 54
                GetProcTypeString = "Alpha 21264"
            Case 55
                GetProcTypeString = "Alpha 21364"
            Case 64
                GetProcTypeString = "MIPS Family"
            Case 65
                GetProcTypeString = "MIPS R4000"
            Case 66
                GetProcTypeString = "MIPS R4200"
            Case 67
                GetProcTypeString = "MIPS R4400"
            Case 68
                GetProcTypeString = "MIPS R4600"
            Case 69
                GetProcTypeString = "MIPS R10000"
            Case 80
                GetProcTypeString = "SPARC Family"
            Case 81
                GetProcTypeString = "SuperSPARC"
            Case 82
                GetProcTypeString = "microSPARC II"
            Case 83
                GetProcTypeString = "microSPARC IIep"
            Case 84
                GetProcTypeString = "UltraSPARC"
            Case 85
                GetProcTypeString = "UltraSPARC II"
            Case 86
                GetProcTypeString = "UltraSPARC IIi"
            Case 87
                GetProcTypeString = "UltraSPARC III"
            Case 88
                GetProcTypeString = "UltraSPARC IIIi"
            Case 96
                GetProcTypeString = "68040"
            Case 97
                GetProcTypeString = "68xxx Family"
            Case 98
                GetProcTypeString = "68000"
            Case 99
                GetProcTypeString = "68010"
            Case 100
                GetProcTypeString = "68020"
            Case 101
                GetProcTypeString = "68030"
            Case 112
                GetProcTypeString = "Hobbit Family"
            Case 120
                GetProcTypeString = "Crusoe™ TM5000 Family"
            Case 121
                GetProcTypeString = "Crusoe™ TM3000 Family"
            Case 128
                GetProcTypeString = "Weitek"
            Case 130
                GetProcTypeString = "Itanium™ Processor"
            Case 144
                GetProcTypeString = "PA-RISC Family"
            Case 145
                GetProcTypeString = "PA-RISC 8500"
            Case 146
                GetProcTypeString = "PA-RISC 8000"
            Case 147
                GetProcTypeString = "PA-RISC 7300LC"
            Case 148
                GetProcTypeString = "PA-RISC 7200"
            Case 149
                GetProcTypeString = "PA-RISC 7100LC"
            Case 150
                GetProcTypeString = "PA-RISC 7100"
            Case 160
                GetProcTypeString = "V30 Family"
            Case 176
                GetProcTypeString = "Pentium® III Xeon™"
            Case 177
                GetProcTypeString = "Pentium® III Processor with Intel® SpeedStep™ Technology"
            Case 178
                GetProcTypeString = "Pentium® 4"
            Case 179
                GetProcTypeString = "Intel® Xeon™"
            Case 180
                GetProcTypeString = "AS400 Family"
            Case 181
                GetProcTypeString = "Intel® Xeon™ processor MP"
            Case 182
                GetProcTypeString = "AMD AthlonXP™ Family"
            Case 183
                GetProcTypeString = "AMD AthlonMP™ Family"
            Case 184
                GetProcTypeString = "Intel® Itanium® 2"
            Case 185
                GetProcTypeString = "AMD Opteron™ Family"
            Case 190
                GetProcTypeString = "K7"
            Case 200
                GetProcTypeString = "IBM390 Family"
            Case 201
                GetProcTypeString = "G4"
            Case 202
                GetProcTypeString = "G5"
            Case 250
                GetProcTypeString = "i860"
            Case 251
                GetProcTypeString = "i960"
            Case 260
                GetProcTypeString = "SH-3"
            Case 261
                GetProcTypeString = "SH-4"
            Case 280
                GetProcTypeString = "ARM"
            Case 281
                GetProcTypeString = "StrongARM"
            Case 300
                GetProcTypeString = "6x86"
            Case 301
                GetProcTypeString = "MediaGX"
            Case 302
                GetProcTypeString = "MII"
            Case 320
                GetProcTypeString = "WinChip"
            Case 350
                GetProcTypeString = "DSP"
            Case 500
                GetProcTypeString = "Video Processor"
            Case Else
                GetProcTypeString = "Unknown"
        End Select
    End Function
End Class
