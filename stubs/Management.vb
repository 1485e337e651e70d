' Stand-in for WMI (System.Management), Windows' own service, whose Mono build throws on Get(). It answers the
' two queries the plug-in makes from this machine's real data: Win32_processor's processorId from /proc/cpuinfo,
' Win32_BaseBoard's SerialNumber from /sys/class/dmi/id/board_serial, else /etc/machine-id.
Namespace System.Management
    Public Class ManagementBaseObject
        Private ReadOnly Properties As Dictionary(Of String, Object)

        Friend Sub New(values As Dictionary(Of String, Object))
            Properties = values
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return Properties(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly Query As String

        Public Sub New(queryString As String)
            Query = queryString
        End Sub

        ''' <summary>
        ''' Only the class name ending the query is checked, and any other query yields one object
        ''' with no properties, whereas WMI returns the instances of the queried class.
        ''' </summary>
        Public Function [Get]() As List(Of ManagementBaseObject)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If Query.EndsWith("Win32_processor", StringComparison.OrdinalIgnoreCase) Then values("ProcessorId") = ProcessorId()
            If Query.EndsWith("Win32_BaseBoard", StringComparison.OrdinalIgnoreCase) Then values("SerialNumber") = BoardSerial()
            Return New List(Of ManagementBaseObject) From {New ManagementBaseObject(values)}
        End Function

        ' As on Windows: x86 feature flags (CPUID 1, EDX) then signature (EAX); on Arm the Main ID Register.
        Private Shared Function ProcessorId() As String
            Dim cpu = File.ReadAllLines("/proc/cpuinfo").TakeWhile(Function(l) l.Trim() <> "").Where(Function(l) l.Contains(":")).
                ToDictionary(Function(l) l.Split(":"c)(0).Trim(), Function(l) l.Substring(l.IndexOf(":"c) + 1).Trim())
            If cpu.ContainsKey("cpu family") Then
                Dim family = CInt(cpu("cpu family")), model = CInt(cpu("model"))
                Dim signature = CInt(cpu("stepping")) Or (model And 15) << 4 Or Math.Min(family, 15) << 8 Or (model >> 4) << 16 Or Math.Max(family - 15, 0) << 20
                Dim flags = cpu("flags").Split(" "c)
                Dim names = "fpu vme de pse tsc msr pae mce cx8 apic - sep mtrr pge mca cmov pat pse36 pn clflush - dts acpi mmx fxsr sse sse2 ss ht tm ia64 pbe".Split(" "c)
                Dim features = Enumerable.Range(0, 32).Where(Function(bit) flags.Contains(names(bit))).Sum(Function(bit) CLng(1) << bit)
                Return features.ToString("X8") & signature.ToString("X8")
            End If
            Dim midr = Function(key As String) Convert.ToInt64(cpu(key), 16)
            Return (midr("CPU implementer") << 24 Or midr("CPU variant") << 20 Or 15L << 16 Or midr("CPU part") << 4 Or midr("CPU revision")).ToString("X8")
        End Function

        Private Shared Function BoardSerial() As String
            Try
                Dim serial = File.ReadAllText("/sys/class/dmi/id/board_serial").Trim()
                If serial <> "" Then Return serial
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
            Return File.ReadAllText("/etc/machine-id").Trim()
        End Function
    End Class
End Namespace
