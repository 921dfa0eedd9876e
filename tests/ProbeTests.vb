Public Class ProbeTests
    <Fact>
    Public Sub Probe()
        Dim src = Environment.GetEnvironmentVariable("PROBE")
        If src Is Nothing Then Exit Sub
        For Each c In File.ReadAllText(src).Split(New String() {"---" & vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Console.WriteLine("#### " & c.Replace(vbLf, " / "))
            Try
                Console.WriteLine(UI.Simulate(c.Trim.Split(CChar(vbLf))))
            Catch ex As Exception
                Console.WriteLine("EXC " & ex.ToString)
            End Try
            Console.WriteLine("TITLE " & UI.Window.Text & " MSG " & String.Join("|", UI.Messages))
        Next
    End Sub
End Class
