''' <summary>
''' Runs one script that checks the default printer before and after printers are added, so the log
''' can be compared across the two halves. newprinterport names each port IP_ plus its argument and
''' refuses a repeat. newprinter attaches a named printer to a port, with the text after the bar as
''' the driver. Once printers exist, the first one added is reported as the default.
''' </summary>
Public Class PrinterTests

    <Fact>
    Public Sub AddsPortsAndPrintersThenListsThemAndTheDefault()
        Dim run As New ScriptRun()
        Dim log As String = run.Start(String.Join(vbCrLf, {
            "debug true",
            "ifdefaultprinter", "display set before",
            "ifnotdefaultprinter", "display none before",
            "defaultprinter", "display [$defaultprinter$]",
            "newprinterport prn01", "newprinterport prn01", "newprinterport prn02",
            "newprinter ""Office One"" ""IP_prn01"" |Generic", "newprinter ""Two"" ""IP_prn02"" |Generic",
            "displayprinters", "printermessage On:",
            "ifdefaultprinter", "display set after",
            "ifnotdefaultprinter", "display none after",
            "defaultprinter", "display [$defaultprinter$]"}))

        Assert.Contains("Default Printer Found - FALSE", log)
        Assert.Contains("Default Printer NOT Found - TRUE", log)
        Assert.Contains("none before", log)
        Assert.DoesNotContain("set before", log)
        Assert.Contains("  []", log)
        Assert.Contains("Created New Printer Port IP_prn01 prn01 - OK", log)
        Assert.Contains("Printer Port IP_prn01 Already Exists", log)
        Assert.Contains("Created New Printer Port IP_prn02 prn02 - OK", log)
        Assert.Contains("New Printer Office One (IP_prn01) - OK", log)
        Assert.Contains("New Printer Two (IP_prn02) - OK", log)
        Dim listed As String = log.Substring(log.IndexOf("Users Network Printers"))
        ' The listing starts with a dashed rule, then one line per printer in the order added,
        ' then the next command's PRINTERMESSAGE line.
        Assert.Matches("-{30}\n.* Office One \(IP_prn01\)\n.* Two \(IP_prn02\)\n.*PRINTERMESSAGE +On:", listed)
        Assert.Contains("Default Printer Found - TRUE", log)
        Assert.Contains("Default Printer NOT Found - FALSE", log)
        Assert.Contains("set after", log)
        Assert.DoesNotContain("none after", log)
        Assert.Contains("[Office One]", log)
    End Sub

End Class
