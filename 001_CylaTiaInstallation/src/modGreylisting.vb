''' <summary>
''' Writes a fixed set of greylisting exception files into a Connections\Greylist\Exceptions folder
''' under the mail configuration directory, one file per address or address prefix.
''' CreateGreyListExclusions first builds that folder chain and then calls AddGreyListExclusion once
''' per entry, so the folders must exist before any file is written. Each file is named after its
''' range and holds at most the optional comment line. Both routines suppress runtime errors after
''' setup, so a failed write leaves a gap without any signal to the caller.
''' </summary>
Public Module modGreylisting
    Public Sub AddGreyListExclusion(ByRef sRange As String, Optional ByVal Comment As String = "")
        ' FreeFile runs before error trapping starts, so a failure to get a file number raises to
        ' the caller.
        Dim FileOut As Short = FreeFile()
        On Error Resume Next

        Dim FileName As String
        ' The range becomes the file name unchanged, e.g. "192.168" gives
        ' ...\Exceptions\192.168.tab.
        FileName = GetMailConfigDirectory & "\Connections\Greylist\Exceptions\" & sRange & ".tab"

        ' Output mode creates the file or truncates an existing one, so a rerun replaces earlier
        ' contents with the current comment only.
        FileOpen(FileOut, FileName, OpenMode.Output)

        ' With no comment the file is still created but left empty, so its presence alone records
        ' the range.
        If Comment <> "" Then
            PrintLine(FileOut, Comment)
        End If

        ' FileClose also runs after a failed open, and its error is skipped too.
        FileClose(FileOut)
    End Sub

    Public Function CreateGreyListExclusions() As Integer
        ' Errors are ignored so that MkDir on an existing folder, or one failed entry, does not
        ' stop the remaining calls.
        On Error Resume Next

        ' MkDir makes one level per call, so the parent folders are created first, in this order.
        MkDir(GetMailConfigDirectory() & "\Connections")
        MkDir(GetMailConfigDirectory() & "\Connections\Greylist")
        MkDir(GetMailConfigDirectory() & "\Connections\Greylist\Exceptions")

        ' Comments passed in begin with "#" and are written verbatim as the file's single line.
        AddGreyListExclusion("127.0.0.1", "#Local loop back address")

        'reserved ranges
        AddGreyListExclusion("192.168", "#Reserved for private/internal address")

        AddGreyListExclusion("10", "#Reserved for private/internal address  (class A)")
        ' These sixteen calls, 172.16 through 172.31, each produce an empty file, because no
        ' comment is passed. Together with "10" and "192.168" they name the private address blocks
        ' by one-octet or two-octet prefixes rather than full addresses.
        AddGreyListExclusion("172.16")
        AddGreyListExclusion("172.17")
        AddGreyListExclusion("172.18")
        AddGreyListExclusion("172.19")
        AddGreyListExclusion("172.20")
        AddGreyListExclusion("172.21")
        AddGreyListExclusion("172.22")
        AddGreyListExclusion("172.23")
        AddGreyListExclusion("172.24")
        AddGreyListExclusion("172.25")
        AddGreyListExclusion("172.26")
        AddGreyListExclusion("172.27")
        AddGreyListExclusion("172.28")
        AddGreyListExclusion("172.29")
        AddGreyListExclusion("172.30")
        AddGreyListExclusion("172.31")


        ' From here on, entries name individual senders as a full four-octet address or a shorter
        ' prefix, each with the reason for the exemption.
        AddGreyListExclusion("12.5.136.141", "#Southwest Airlines (unique sender, no retry)")

        AddGreyListExclusion("12.5.136.142", "#Southwest Airlines (unique sender, no retry)")
        AddGreyListExclusion("12.5.136.143", "#Southwest Airlines (unique sender, no retry)")
        AddGreyListExclusion("12.5.136.144", "#Southwest Airlines (unique sender, no retry)")


        AddGreyListExclusion("12.107.209.244", "#kernel.org mailing lists (high traffic, unique sender per mail)")

        ' The consecutive prefixes 40.92 to 40.95 get one file each, since a file name holds a
        ' single dotted prefix, not a span.
        AddGreyListExclusion("40.92", "#Outlook.com outbound IP space")
        AddGreyListExclusion("40.93", "#Outlook.com outbound IP space")
        AddGreyListExclusion("40.94", "#Outlook.com outbound IP space")
        AddGreyListExclusion("40.95", "#Outlook.com outbound IP space")

        AddGreyListExclusion("63.82.37.110", "#SLmail")

        AddGreyListExclusion("63.169.44.143", "#Southwest Airlines (unique sender, no retry)")
        AddGreyListExclusion("63.169.44.144", "#Southwest Airlines (unique sender, no retry)")

        AddGreyListExclusion("64.7.153.18", "#sentex.ca (common pool)")

        AddGreyListExclusion("64.12.137", "#AOL (common pool) - http://postmaster.aol.com/servers/imo.html")
        AddGreyListExclusion("64.12.138", "#AOL (common pool)")

        AddGreyListExclusion("64.124.204.39", "#moveon.org (unique sender per attempt)")

        AddGreyListExclusion("64.125.132.254", "## collab.net (unique sender per attempt)")


        AddGreyListExclusion("66.94.237", "#Yahoo Groups servers (common pool, no retry)")

        AddGreyListExclusion("66.135.209", "#Ebay (for time critical alerts)")
        AddGreyListExclusion("66.135.197", "#Ebay (common pool)")


        AddGreyListExclusion("66.206.22.82", "#PLEXOR")
        AddGreyListExclusion("66.206.22.83", "#PLEXOR")
        AddGreyListExclusion("66.206.22.84", "#PLEXOR")
        AddGreyListExclusion("66.206.22.85", "#PLEXOR")


        AddGreyListExclusion("66.218.66", "#Yahoo Groups servers (common pool, no retry)")
        AddGreyListExclusion("66.218.67", "#Yahoo Groups servers (common pool, no retry)")
        AddGreyListExclusion("66.218.69", "#Yahoo Groups servers (common pool, no retry)")

        AddGreyListExclusion("152.163.225", "#AOL (common pool)")

        AddGreyListExclusion("194.245.101.88", "#Joker.com (email forwarding server)")

        AddGreyListExclusion("195.238.2", "#skynet.be (wierd retry pattern, common pool)")
        AddGreyListExclusion("195.238.3", "#skynet.be (wierd retry pattern, common pool)")

        AddGreyListExclusion("204.107.120.10", "#Ameritrade (no retry)")

        AddGreyListExclusion("205.188.139.136", "#AOL (common pool)")
        AddGreyListExclusion("205.188.139.137", "#AOL (common pool)")
        AddGreyListExclusion("205.188.144.207", "#AOL (common pool)")
        AddGreyListExclusion("205.188.144.208", "#AOL (common pool)")
        AddGreyListExclusion("205.188.156.66", "#AOL (common pool)")
        AddGreyListExclusion("205.188.157", "#AOL (common pool)")
        ' Some comments open with "##" instead of "#" and are written with both characters kept.
        AddGreyListExclusion("205.188.159.7", "## AOL (common pool)")

        AddGreyListExclusion("205.206.231", "#SecurityFocus.com (unique sender per attempt)")

        AddGreyListExclusion("205.211.164.50", "## sentex.ca (common pool)")

        AddGreyListExclusion("207.115.63", "#Prodigy (broken software that retries continually with no delay)") 'Ugh

        AddGreyListExclusion("207.171.168", "#Amazon.com (common pool)")
        AddGreyListExclusion("207.171.180", "#Amazon.com (common pool)")
        AddGreyListExclusion("207.171.187", "#Amazon.com (common pool)")
        AddGreyListExclusion("207.171.188", "#Amazon.com (common pool)")
        AddGreyListExclusion("207.171.190", "#Amazon.com (common pool)")

        AddGreyListExclusion("209.132.176.174", "## sourceware.org mailing lists (high traffic, unique sender per mail)")

        AddGreyListExclusion("211.29.132", "#optusnet.com.au (wierd retry pattern and more than 48hrs)")

        AddGreyListExclusion("213.136.52.31", "## Mysql.com (unique sender)")

        AddGreyListExclusion("217.158.50.178", "## AXKit mailing list (unique sender per attempt)")

    End Function
End Module
