' Stand-in for System.Management (WMI), which Mono does not implement. It answers the WQL that
' ZENSATEC sends, "SELECT ... FROM Class [WHERE [NOT] Prop = | LIKE 'text']", from this machine:
' disks from /sys/block, the processor from /proc/cpuinfo, network adapters and their addresses,
' and shares from Samba's smb.conf (the file named by SMB_CONF, else /etc/samba/smb.conf).

Public Class ManagementObjectSearcher
    Implements IDisposable
    Private ReadOnly query As String
    Public Sub New(queryString As String)
        query = queryString
    End Sub
    Public Function [Get]() As ManagementObjectCollection
        Dim m = Regex.Match(query, "\bfrom\s+(\w+)(?:\s+where\s+(not\s+)?(\w+)\s*(=|like)\s*'((?:[^'\\]|\\.)*)')?\s*$", RegexOptions.IgnoreCase)
        ' An unparsable query or an unknown class throws ArgumentException here, where
        ' System.Management throws ManagementException (invalid query or invalid class) from Get.
        If Not m.Success Then Throw New ArgumentException("Invalid query: " & query)
        Dim rows As New ManagementObjectCollection
        Select Case m.Groups(1).Value.ToLowerInvariant()
            Case "win32_physicalmedia"
                For Each d In Directory.GetDirectories("/sys/block")
                    If File.Exists(d & "/serial") Then rows.Add(New Win32_PhysicalMedia With {.SerialNumber = File.ReadAllText(d & "/serial").Trim()})
                Next
            Case "win32_processor"
                ' One row per physical processor. ProcessorId is CPUID 1's EDX (the feature flags)
                ' then EAX (family, model and stepping), as Windows gives it.
                Dim edxFlags = "fpu vme de pse tsc msr pae mce cx8 apic - sep mtrr pge mca cmov pat pse36 pn clflush - dts acpi mmx fxsr sse sse2 ss ht tm ia64 pbe".Split(" "c)
                Dim seen As New HashSet(Of String)
                For Each block In Regex.Split(File.ReadAllText("/proc/cpuinfo"), "\n\s*\n")
                    Dim f = Regex.Matches(block, "^([^\t:\n]+?)\s*:[ ]?(.*)$", RegexOptions.Multiline).Cast(Of Match).ToDictionary(Function(x) x.Groups(1).Value, Function(x) x.Groups(2).Value.Trim())
                    If Not f.ContainsKey("flags") OrElse Not seen.Add(If(f.ContainsKey("physical id"), f("physical id"), "")) Then Continue For
                    Dim fam = CInt(f("cpu family")), mdl = CInt(f("model")), edx As UInteger = 0
                    Dim eax = CInt(f("stepping")) Or (mdl And 15) << 4 Or Math.Min(fam, 15) << 8 Or (mdl >> 4) << 16 Or Math.Max(fam - 15, 0) << 20
                    For Each flag In f("flags").Split(" "c)
                        Dim bit = Array.IndexOf(edxFlags, flag)
                        If bit >= 0 Then edx = edx Or (1UI << bit)
                    Next
                    rows.Add(New Win32_Processor With {.ProcessorId = edx.ToString("X8") & eax.ToString("X8")})
                Next
            Case "win32_networkadapterconfiguration"
                For Each nic In NetworkInterface.GetAllNetworkInterfaces()
                    If nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                    Dim ips = nic.GetIPProperties().UnicastAddresses.Select(Function(a) a.Address).OrderBy(Function(a) a.AddressFamily).Select(Function(a) a.ToString()).ToArray()
                    rows.Add(New Win32_NetworkAdapterConfiguration With {
                        .MACAddress = String.Join(":", nic.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2"))),
                        .IPEnabled = ips.Length > 0, .IPAddress = If(ips.Length > 0, ips, Nothing)})
                Next
            Case "win32_share"
                Dim section As String = Nothing
                For Each line In File.ReadAllLines(If(Environment.GetEnvironmentVariable("SMB_CONF"), "/etc/samba/smb.conf"))
                    Dim s = Regex.Match(line, "^\s*\[(.+)\]"), p = Regex.Match(line, "^\s*path\s*=\s*(.*?)\s*$", RegexOptions.IgnoreCase)
                    If s.Success Then section = s.Groups(1).Value.Trim()
                    If p.Success AndAlso section IsNot Nothing AndAlso Not section.Equals("global", StringComparison.OrdinalIgnoreCase) Then rows.Add(New Win32_Share With {.Name = section, .Path = p.Groups(1).Value})
                Next
            Case Else
                Throw New ArgumentException("Invalid class: " & m.Groups(1).Value)
        End Select
        If Not m.Groups(3).Success Then Return rows
        ' WQL compares text without case; LIKE's % is any run of characters and _ any one.
        Dim pattern = "^" & Regex.Escape(Regex.Replace(m.Groups(5).Value, "\\(.)", "$1")) & "$"
        If m.Groups(4).Value.ToLowerInvariant() = "like" Then pattern = pattern.Replace("%", ".*").Replace("_", ".")
        Dim kept As New ManagementObjectCollection
        kept.AddRange(rows.Where(Function(r) Regex.IsMatch(CStr(r(m.Groups(3).Value)), pattern, RegexOptions.IgnoreCase) <> m.Groups(2).Success))
        Return kept
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>A WMI row: each class below holds its properties, which late binding also reads by name.</summary>
Public Class ManagementObject
    Default Public ReadOnly Property Item(propertyName As String) As Object
        Get
            ' A property name the row lacks ends in a NullReferenceException here, where
            ' System.Management throws ManagementException with "Not found".
            Return [GetType]().GetProperty(propertyName, BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance).GetValue(Me)
        End Get
    End Property
End Class

Friend Class Win32_PhysicalMedia
    Inherits ManagementObject
    Public Property SerialNumber As String
End Class

Friend Class Win32_Processor
    Inherits ManagementObject
    Public Property ProcessorId As String
End Class

Friend Class Win32_NetworkAdapterConfiguration
    Inherits ManagementObject
    Public Property MACAddress As String
    Public Property IPAddress As String()
    Public Property IPEnabled As Boolean
End Class

Friend Class Win32_Share
    Inherits ManagementObject
    Public Property Name As String
    Public Property Path As String
End Class
