Imports DoctorX

''' <summary>
''' Prints this machine's identifiers and the hardware id built from all of them.
''' </summary>
Module Program

    Sub Main()
        Console.WriteLine("CPU:        " & HIDxv2.GetCPU())
        Console.WriteLine("MAC:        " & HIDxv2.GetMACAddress())
        Console.WriteLine("Mainboard:  " & HIDxv2.GetMainboard())
        Console.WriteLine("HDD serial: " & HIDxv2.GetHDDSerial())
        Console.WriteLine("BIOS:       " & HIDxv2.GetBios())
        Console.WriteLine("OS id:      " & HIDxv2.GetOSID())
        Console.WriteLine("Hardware id: " & HIDxv2.GetHardwareID(True, True, True, True, True, True))
    End Sub

End Module
