Imports System.Text.RegularExpressions
Imports DoctorX
Imports Xunit

''' <summary>
''' Checks that the hardware id has a fixed format and stays the same between calls, that
''' GetHardwareIDv2 reproduces GetHardwareID from the captured identifier strings, and how enabled
''' and disabled groups are derived.
''' </summary>
Public Class HardwareIDTests

    <Fact>
    Public Sub HardwareIDIsSixHexGroupsAndStable()
        Dim id As String = HIDxv2.GetHardwareID(True, True, True, True, True, True)
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){5}$", id)
        ' Six four-digit groups plus five dashes make 29 characters.
        Assert.Equal(29, id.Length)
        Assert.Equal(id, HIDxv2.GetHardwareID(True, True, True, True, True, True))
    End Sub

    <Fact>
    Public Sub VersionTwoReproducesTheCodeFromCapturedStrings()
        Assert.Equal(HIDxv2.GetHardwareID(True, True, True, True, True, True),
                     HIDxv2.GetHardwareIDv2(True, True, True, True, True, True, HIDxv2.GetCPU(), HIDxv2.GetMACAddress(), HIDxv2.GetMainboard(), HIDxv2.GetHDDSerial(), HIDxv2.GetBios(), HIDxv2.GetOSID()))
        ' Disabled parts are given no string here, and the result still has to match
        ' GetHardwareID.
        Assert.Equal(HIDxv2.GetHardwareID(False, True, False, True, False, True),
                     HIDxv2.GetHardwareIDv2(False, True, False, True, False, True, smac:=HIDxv2.GetMACAddress(), shdd:=HIDxv2.GetHDDSerial(), sos:=HIDxv2.GetOSID()))
    End Sub

    <Fact>
    Public Sub GroupsFollowTheHashRules()
        ' Bytes 3 and 11 of the MD5 of "abc" in UTF-16 are CF and C0.
        Assert.StartsWith("CFC0-", HIDxv2.GetHardwareIDv2(False, False, False, False, True, False, sbios:="abc"))
        ' A disabled BIOS group is fixed; a disabled CPU group takes bytes 6 and 7 of the MD5 of
        ' "92A4-".
        Dim allOff As String = HIDxv2.GetHardwareIDv2(False, False, False, False, False, False)
        Assert.StartsWith("92A4-CD2D-", allOff)

        ' Only the CPU group is switched on, with "x" as its input, so it can be compared with the
        ' all-off result.
        Dim cpuOn As String() = HIDxv2.GetHardwareIDv2(True, False, False, False, False, False, scpu:="x").Split("-"c)
        Dim groups As String() = allOff.Split("-"c)
        ' Group 0 is the BIOS group, so the CPU switch leaves it alone, while the test requires
        ' every group after it to change.
        Assert.Equal(groups(0), cpuOn(0))
        For i As Integer = 1 To 5
            Assert.NotEqual(groups(i), cpuOn(i))
        Next
    End Sub

End Class
