''' <summary>
''' Stand-in for System.Diagnostics.Process.Start, built into the program only off Windows.
''' Debian's Mono never reaches xdg-open when it shell-executes a web address, so the address
''' is handed to xdg-open here instead.
''' </summary>
Friend Class Process

    Public Shared Function Start(ByVal fileName As String) As System.Diagnostics.Process
        Dim StartInfo As New System.Diagnostics.ProcessStartInfo("xdg-open", """" & fileName & """")
        StartInfo.UseShellExecute = False
        Return System.Diagnostics.Process.Start(StartInfo)
    End Function

End Class
