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
            For k = 0 To MathNetNumeric.SuDeclare.xyTNo
                Dim a = MathNetNumeric.SuDeclare.xyT(k)
                If a.p Is Nothing Then Continue For
                Console.WriteLine("TRACE " & k & " No=" & a.No & " p0=" & a.p(0).X & "," & a.p(0).Y & " pmid=" & a.p(a.No \ 2).X & "," & a.p(a.No \ 2).Y & " plast=" & a.p(a.No).X & "," & a.p(a.No).Y)
            Next
            Console.WriteLine("TITLE " & UI.Window.Text & " MSG " & String.Join("|", UI.Messages))
        Next
    End Sub
End Class
