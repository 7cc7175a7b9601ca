' Stand-in for the framework's System.Management (WMI), whose Mono build throws
' NotImplementedException: only the members that ClipboardTool calls, answering the WMI classes
' and properties of its hardware ID from Linux's /proc and /sys.
Namespace System.Management
    Public Class ManagementClass
        Private ReadOnly ClassName As String

        Public Sub New(ByVal path As String)
            ClassName = path
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            Dim found As New List(Of ManagementBaseObject)
            ' A class name not handled here gives an empty collection in this stub, where WMI
            ' fails with a ManagementException for an invalid class.
            Select Case ClassName
                Case "Win32_BaseBoard"
                    ' The board serial is root's alone to read: for another user there is no instance.
                    Try
                        If File.Exists("/sys/class/dmi/id/board_serial") Then found.Add(New ManagementBaseObject("SerialNumber", File.ReadAllText("/sys/class/dmi/id/board_serial").Trim()))
                    Catch ex As UnauthorizedAccessException
                    End Try
                Case "Win32_PhysicalMemory"
                    ' This gives one instance holding the size of all online memory blocks, where
                    ' WMI gives one instance per memory module with that module's capacity.
                    If File.Exists("/sys/devices/system/memory/block_size_bytes") Then
                        Dim blocks As Integer = Directory.GetDirectories("/sys/devices/system/memory", "memory*").Count(Function(block) File.ReadAllText(Path.Combine(block, "online")).Trim() = "1")
                        found.Add(New ManagementBaseObject("Capacity", blocks * Convert.ToUInt64(File.ReadAllText("/sys/devices/system/memory/block_size_bytes").Trim(), 16)))
                    End If
                Case "Win32_DiskDrive"
                    ' A disk with no serial file gives no instance here, whereas WMI lists every
                    ' physical disk, with a null SerialNumber where it has none.
                    For Each disk As String In Directory.GetDirectories("/sys/block").OrderBy(Function(name) name)
                        Dim serial As String = Path.Combine(disk, "serial")
                        If Not File.Exists(serial) Then serial = Path.Combine(disk, "device/serial")
                        If File.Exists(serial) Then found.Add(New ManagementBaseObject("SerialNumber", File.ReadAllText(serial).Trim()))
                    Next
                Case "Win32_ComputerSystem"
                    found.Add(New ManagementBaseObject("TotalPhysicalMemory", CULng(ReadField("/proc/meminfo", "MemTotal").Split(" "c)(0)) * 1024UL))
                Case "Win32_Processor"
                    found.Add(New ManagementBaseObject("ProcessorId", ProcessorId()))
                Case "Win32_NetworkAdapterConfiguration"
                    For Each adapter As String In Directory.GetDirectories("/sys/class/net").OrderBy(Function(name) name)
                        Dim address As String = File.ReadAllText(Path.Combine(adapter, "address")).Trim().ToUpperInvariant()
                        found.Add(New ManagementBaseObject("MACAddress", If(address = "" OrElse address = "00:00:00:00:00:00", Nothing, address)))
                    Next
            End Select
            Return New ManagementObjectCollection(found)
        End Function

        ''' <summary>
        ''' The value of the first "name : value" line of the file that has this name.
        ''' </summary>
        Private Shared Function ReadField(ByVal fileName As String, ByVal name As String) As String
            For Each line As String In File.ReadAllLines(fileName)
                Dim parts As String() = line.Split(New Char() {":"c}, 2)
                If parts.Length = 2 AndAlso parts(0).Trim() = name Then Return parts(1).Trim()
            Next
            Return ""
        End Function

        ''' <summary>
        ''' As Windows gives it: the CPUID feature bits (EDX) and signature (EAX) of the first
        ''' processor, in hex. On Arm: the first processor's implementer, variant, architecture,
        ''' part and revision, laid out as in its main ID register, in hex.
        ''' </summary>
        Private Shared Function ProcessorId() As String
            Dim implementer As String = ReadField("/proc/cpuinfo", "CPU implementer")
            If implementer <> "" Then
                Return ((Convert.ToInt64(implementer, 16) << 24) Or (Convert.ToInt64(ReadField("/proc/cpuinfo", "CPU variant"), 16) << 20) Or (CLng(ReadField("/proc/cpuinfo", "CPU architecture")) << 16) Or (Convert.ToInt64(ReadField("/proc/cpuinfo", "CPU part"), 16) << 4) Or CLng(ReadField("/proc/cpuinfo", "CPU revision"))).ToString("X8")
            End If
            Dim family As Integer = CInt(ReadField("/proc/cpuinfo", "cpu family"))
            Dim model As Integer = CInt(ReadField("/proc/cpuinfo", "model"))
            Dim baseFamily As Integer = Math.Min(family, 15)
            Dim signature As Integer = ((family - baseFamily) << 20) Or ((model >> 4) << 16) Or (baseFamily << 8) Or ((model And 15) << 4) Or CInt(ReadField("/proc/cpuinfo", "stepping"))
            Dim edxNames As String() = {"fpu", "vme", "de", "pse", "tsc", "msr", "pae", "mce", "cx8", "apic", "", "sep", "mtrr", "pge", "mca", "cmov", "pat", "pse36", "pn", "clflush", "", "dts", "acpi", "mmx", "fxsr", "sse", "sse2", "ss", "ht", "tm", "ia64", "pbe"}
            Dim flags As String() = ReadField("/proc/cpuinfo", "flags").Split(" "c)
            Dim features As UInteger = 0
            For bit As Integer = 0 To 31
                If edxNames(bit) <> "" AndAlso flags.Contains(edxNames(bit)) Then features = features Or (1UI << bit)
            Next
            Return features.ToString("X8") & signature.ToString("X8")
        End Function
    End Class

    Public Class ManagementObjectCollection
        Private ReadOnly Items As List(Of ManagementBaseObject)

        Friend Sub New(ByVal found As List(Of ManagementBaseObject))
            Items = found
        End Sub

        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(Items)
        End Function

        Public Class ManagementObjectEnumerator
            Private ReadOnly Items As List(Of ManagementBaseObject)
            Private Index As Integer = -1

            Friend Sub New(ByVal found As List(Of ManagementBaseObject))
                Items = found
            End Sub

            Public ReadOnly Property Current As ManagementBaseObject
                Get
                    Return Items(Index)
                End Get
            End Property

            Public Function MoveNext() As Boolean
                Index += 1
                Return Index < Items.Count
            End Function
        End Class
    End Class

    ''' <summary>
    ''' One instance of a WMI class; these stand-ins carry the one property asked for.
    ''' </summary>
    Public Class ManagementBaseObject
        Public ReadOnly Property Properties As New PropertyDataCollection()

        Friend Sub New(ByVal name As String, ByVal value As Object)
            Properties.Values(name) = New PropertyData(value)
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return Properties(propertyName).Value
            End Get
        End Property
    End Class

    Public Class PropertyDataCollection
        Friend ReadOnly Values As New Dictionary(Of String, PropertyData)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyData
            Get
                ' A property name that was not set throws KeyNotFoundException in this stub, where
                ' WMI throws a ManagementException.
                Return Values(propertyName)
            End Get
        End Property
    End Class

    Public Class PropertyData
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal data As Object)
            Value = data
        End Sub
    End Class
End Namespace
