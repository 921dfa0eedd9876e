''' <summary>
''' The plot buffer that Form1's MyPlot field names; nothing in the program asks more of it.
''' </summary>
Friend Class PlotBufferSu
End Class
