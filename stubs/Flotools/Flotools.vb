' Stands for the Flotools viewer (flotools_multicorp.exe) that LineModelResult.generateFlotoolsReport
' (part 005) starts with the report's path. It reads that report and writes to standard output the
' block keywords in their order, the node count of the NETWORK block and the name of each CATALOG entry.
' Usage: mono flotools_multicorp.exe report.mflo
Module Flotools

    Private ReadOnly Blocks As String() = {"METADATA", "NETWORK", "CATALOG", "PROFILES", "TIMEPROFILES"}

    Sub Main(args As String())
        Dim lines = IO.File.ReadAllLines(args(0))
        Dim found As New List(Of String)
        Dim nodes = 0
        Dim names As New List(Of String)
        For i = 0 To lines.Length - 1
            If Not Blocks.Contains(lines(i)) Then Continue For
            found.Add(lines(i))
            If lines(i) = "NETWORK" Then
                ' The branch count, "BRANCH,name", then the node count.
                nodes = CInt(lines(i + 3))
            ElseIf lines(i) = "CATALOG" Then
                ' The entry count, then one "name,PROFILE or TIMEPROFILE,unit,name" line per entry.
                For e = 1 To CInt(lines(i + 1))
                    names.Add(lines(i + 1 + e).Split(","c)(0))
                Next
            End If
        Next
        Console.WriteLine("Blocks: " + String.Join(" ", found))
        Console.WriteLine("Nodes: " & nodes)
        For Each name In names
            Console.WriteLine("Profile: " + name)
        Next
    End Sub

End Module
