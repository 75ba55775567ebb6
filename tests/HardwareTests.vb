' GetHardwareID, GetUserID and XPath ask WMI, here the System.Management and GetObject stand-ins.
Public Class HardwareTests
    Private ReadOnly n As New MyNormal

    Sub New()
        ' Windows sets both; Environ is case-sensitive here and the code reads both spellings.
        Environment.SetEnvironmentVariable("ComputerName", "PC-TEST")
        Environment.SetEnvironmentVariable("Computername", "PC-TEST")
    End Sub

    <Fact>
    Sub GetHardwareIDGivesThisMachinesDiskCpuMacAndIp()
        Dim serials = Directory.GetDirectories("/sys/block").Where(Function(d) File.Exists(d & "/serial")).Select(Function(d) File.ReadAllText(d & "/serial").Trim())
        ' With no serial at all, "" comes back.
        Assert.Equal(If(serials.FirstOrDefault(Function(s) s > ""), ""), n.GetHardwareID("disk"))

        ' ProcessorId: CPUID's feature flags (bit 0 fpu), then family, model and stepping.
        Dim cpu = File.ReadAllText("/proc/cpuinfo")
        Dim field = Function(k As String) CInt(Regex.Match(cpu, "^" & k & "\s*:\s*(\d+)", RegexOptions.Multiline).Groups(1).Value)
        Dim id = n.GetHardwareID("cpu")
        Assert.Matches("^[0-9A-F]{16}$", id)
        Dim sig = Convert.ToInt32(id.Substring(8), 16)
        Assert.Equal(field("stepping"), sig And 15)
        Assert.Equal(field("model"), (sig >> 4 And 15) Or (sig >> 12 And &HF0))
        Assert.Equal(field("cpu family"), (sig >> 8 And 15) + (sig >> 20 And 255))
        Assert.Equal(cpu.Contains(" fpu "), (Convert.ToInt32(id.Substring(7, 1), 16) And 1) = 1)

        Dim macs = Directory.GetDirectories("/sys/class/net").Select(Function(d) File.ReadAllText(d & "/address").Trim().ToUpper())
        Dim mac = n.GetHardwareID("MAC")
        Assert.Contains(mac, macs)
        Assert.NotEqual("00:00:00:00:00:00", mac)
        Dim ips = NetworkInterface.GetAllNetworkInterfaces().SelectMany(Function(i) i.GetIPProperties().UnicastAddresses).Select(Function(a) a.Address)
        Dim ip = n.GetHardwareID("ip")
        Assert.Contains(ip, ips.Where(Function(a) Not Net.IPAddress.IsLoopback(a)).Select(Function(a) a.ToString()))
    End Sub

    <Fact>
    Sub GetUserIDGivesTheComputerName()
        Assert.Equal("PC-TEST", n.GetUserID())
    End Sub

    <Fact>
    Sub XPathMapsALocalPathToItsShare()
        Dim dir = NewFolder(), conf = Path.Combine(dir, "smb.conf")
        File.WriteAllText(conf, "[data]" & vbLf & "   comment = x" & vbLf & "   path = " & dir & "/data" & vbLf & "[hidden$]" & vbLf & "   path = " & dir & "/hidden" & vbLf)
        Environment.SetEnvironmentVariable("SMB_CONF", conf)
        Try
            Assert.Equal("\\PC-TEST\data/sub/f.txt", n.XPath(dir & "/data/sub/f.txt"))
            ' A path under no share gives ""; shares whose names end in $ are left out.
            Assert.Equal("", n.XPath(dir & "/hidden/f.txt"))
        Finally
            Environment.SetEnvironmentVariable("SMB_CONF", Nothing)
        End Try
    End Sub
End Class
