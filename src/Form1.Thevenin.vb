' Finds the Thevenin and Norton equivalents seen at the element named "Thevenin" by running node
' analysis twice, and also seeds real dc node voltages and node flags before a solve. Each
' Thevenin routine first copies every Name and Value into NameBack and ValueBack. The marked
' element then becomes a zero current source, so the first solve gives the open-circuit voltage.
' Next all independent sources are zeroed and the mark becomes a 1 V acV, so the second solve
' gives Zth. The routines share the ele and Node arrays and the SourceName and Omega fields, and
' restore names and values before AllPlot.
Imports System.Drawing.Drawing2D
Imports System.Numerics
Imports MathNet.Numerics
Imports MathNet.Numerics.Statistics
Imports System.Math
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub phasorNodeAnalysisThevenin()
        Dim j, i1, iVS, ii As Integer
        Dim VinNo As Integer
        Dim ComplexLoadM As Complex32
        Dim RLComplex32 As Complex32

        ' -1 stays when no reference source is found; this routine only prints it.
        VinNo = -1
        ' Each element's name and value are saved here so the restore loop near the end can undo
        ' the source zeroing and the renaming of the marked element.
        For i1 = 0 To NoElement
            ele(i1).NameBack = ele(i1).Name
            ele(i1).ValueBack = ele(i1).Value
        Next
        For ii = 0 To NoElement
            Debug.Print("i= " & CStr(ii) & "  " & ele(ii).Name & "   " & CStr(ele(ii).SelectedSourceMark))

            If ele(ii).Name = "pV" Or ele(ii).Name = "pI" Then
                VinNo = ii
                Exit For
            End If
        Next
        ' A For loop that ends without Exit For leaves ii at NoElement + 1, so this test means no
        ' source matched; it only prints and goes on.
        If ii > NoElement Then
            Debug.Print(" No Selected Source Mark For Thevenin ")
        End If

        For ii = 0 To NoElement
            If ele(ii).Name = "Thevenin" Then
                iVS = ii
                PlotInf.TNo = ii
                Exit For
            End If
        Next
        ' Without a Thevenin mark the routine leaves before any Name or Value is changed.
        If ii > NoElement Then
            Debug.Print(" No Thevenin Mark For Thevenin ")
            Exit Sub
        End If
        Debug.Print(" Call NodeAnalysis for Thevenin V" & CStr(VinNo) & "  " & CStr(iVS))

        ele(iVS).NameBack = ele(iVS).Name
        ' A current source of value 0 draws nothing, so the port stays open and the node
        ' difference read after the solve is the open-circuit voltage.
        ele(iVS).Name = "pI"
        ele(iVS).Phase = 0.0#
        ele(iVS).Value = 0.0#
        Debug.Print(" SourceNo= " & CStr(VinNo) & "  Omega= " & CStr(ele(iVS).Omega))
        SourceName = "pV"
        Call comThevenin(-1)
        ' Vth is V(L1) minus V(L2), so swapping the element's labels flips its sign.
        ele(iVS).VthComplex32 = _
                   Node(Label2NoNode(ele(iVS).L1)).VComplex32 - Node(Label2NoNode(ele(iVS).L2)).VComplex32
        Debug.Print("Thevenin's Voltage= " & ele(iVS).VthComplex32.ToString)
        Debug.Print("=========================================== ")
        Debug.Print(" Call NodeAnalysis for Thevenin R  ")
        ' Zeroing every independent source leaves only the passive network, which the 1 V test
        ' source then drives.
        For j = 0 To NoElement
            If ele(j).Name = "pI" Then
                ele(j).ValueBack = ele(j).Value
                ele(j).Value = 0.0#
            End If
            If ele(j).Name = "pV" Then
                ele(j).ValueBack = ele(j).Value
                ele(j).Value = 0.0#
            End If
        Next
        ele(iVS).Name = "acV"
        ele(iVS).Value = 1.0#
        ele(iVS).Phase = 0.0#
        SourceName = "acV"
        ' The phasor version solves the impedance at omega 1.
        Omega = 1.0#
        Call comThevenin(iVS)
        ' Zth is the 1 V test phasor over the complex current the solve leaves on the element; for
        ' example 0.2 A gives Zth = 5. A zero current divides by zero.
        ele(iVS).ZthComplex32 = ele(iVS).ValueComplex32 / ele(iVS).CComplex32
        ' Norton current is Vth / Zth, for example 10 / 5 = 2.
        ele(iVS).CnComplex32 = ele(iVS).VthComplex32 / ele(iVS).ZthComplex32
        Debug.Print(RecAndPolar("Thevenin's Voltage : ", ele(iVS).VthComplex32))
        Debug.Print(RecAndPolar("Thevenin's Resistor : ", ele(iVS).ZthComplex32))
        Debug.Print(RecAndPolar("Norton's Current : ", ele(iVS).CnComplex32))

        ' Treats Vth as a peak amplitude (RMS undoes this below), so the conjugate-match power is
        ' |Vth|^2 / (8 Re Zth).
        ' Example: Vth = 10, Zth = 5 gives 100 / 40 = 2.5. A zero real part divides by zero.
        ele(iVS).MaxPower = (ele(iVS).VthComplex32.Magnitude ^ 2) / 8.0# / ele(iVS).ZthComplex32.Real
        Debug.Print("MaxPower= " & NModify(ele(iVS).MaxPower))
        ' For a purely resistive load, power peaks when RL equals |Zth|. For Zth = 3 + 4j, RL = 5.
        ' With Vth = 10 the current is 10 / (8 + 4j), |I|^2 = 100 / 80 = 1.25 and MaxPowerR = 1.25
        ' * 5 / 2 = 3.125.
        RLComplex32 = New Complex32(ele(iVS).ZthComplex32.Magnitude, 0.0F)
        ele(iVS).MaxPowerRL = RLComplex32.Real
        ComplexLoadM = ele(iVS).VthComplex32 / (ele(iVS).ZthComplex32 + RLComplex32)
        ele(iVS).MaxPowerR = ComplexLoadM.MagnitudeSquared * RLComplex32.Real / 2
        ' RMS values need no halving, so it is undone as comCalculateElementVoltageDrop does.
        If simulate.RMS Then ele(iVS).MaxPower *= 2 : ele(iVS).MaxPowerR *= 2
        ' Restores every name and value. Each pV and pI phasor is rebuilt from the restored Value
        ' and Phase; deg2pi turns degrees into radians for Cos and Sin.
        For j = 0 To NoElement
            ele(j).Name = ele(j).NameBack
            ele(j).Value = ele(j).ValueBack
            If ele(j).Name = "pV" Or ele(j).Name = "pI" Then
                ele(j).ValueComplex32 = com2Complex(ele(j).Value * System.Math.Cos(ele(j).Phase * deg2pi), _
                             ele(j).Value * System.Math.Sin(ele(j).Phase * deg2pi))
            End If

        Next

        ' Plots after the restore, so the drawing shows the circuit's own sources.
        Call AllPlot()
        If ele(iVS).TheveninZ = 0 Then Exit Sub
        '*********************************************
        ele(iVS).PCComplex32 = ele(iVS).VthComplex32 / (ele(iVS).ZthComplex32 + ele(iVS).TheveninZ)
        ele(iVS).PowerComplex32 = ele(iVS).PCComplex32 * ele(iVS).PCComplex32.Conjugate * ele(iVS).TheveninZ / 2
        If simulate.RMS Then ele(iVS).PowerComplex32 *= 2
        Debug.Print("Resistor - Current - Power )")
        Debug.Print(ele(iVS).TheveninZ.ToString & "    " & ele(iVS).PCComplex32.ToString & "    " & ele(iVS).PowerComplex32.ToString)
    End Sub
    ''' <summary>
    ''' Same as the phasor version for acV/acI/dcV/dcI circuits. Both solves run at the first
    ''' source's omega.
    ''' </summary>
    Private Sub comNodeAnalysisThevenin()
        Dim j, i1, iVS, ii As Integer
        Dim VinNo As Integer
        Dim ComplexLoadM As Complex32
        Dim RLComplex32 As Complex32

        VinNo = -1
        For i1 = 0 To NoElement
            ele(i1).NameBack = ele(i1).Name
            ele(i1).ValueBack = ele(i1).Value
        Next
        ' The first acV, acI, dcV or dcI found is the reference source, and its omega is used for
        ' both solves.
        For ii = 0 To NoElement
            Debug.Print("i= " & CStr(ii) & "  " & ele(ii).Name & "   " & CStr(ele(ii).SelectedSourceMark))

            If ele(ii).Name = "acV" Or ele(ii).Name = "acI" Or _
                 ele(ii).Name = "dcV" Or ele(ii).Name = "dcI" Then
                VinNo = ii
                Exit For
            End If
        Next
        If ii > NoElement Then
            Debug.Print(" No Selected Source Mark For Thevenin ")
        End If

        For ii = 0 To NoElement
            If ele(ii).Name = "Thevenin" Then
                iVS = ii
                PlotInf.TNo = ii
                Exit For
            End If
        Next
        If ii > NoElement Then
            Debug.Print(" No Thevenin Mark For Thevenin ")
            Exit Sub
        End If
        Debug.Print(" Call NodeAnalysis for Thevenin V" & CStr(VinNo) & "  " & CStr(iVS))

        ele(iVS).NameBack = ele(iVS).Name
        ele(iVS).Name = "acI"
        ele(iVS).Phase = 0.0#
        ' With no source the solves run at omega 1.
        If VinNo = -1 Then
            ele(iVS).Omega = 1.0#
        Else
            ele(iVS).Omega = ele(VinNo).Omega
        End If
        Debug.Print(" SourceNo= " & CStr(VinNo) & "  Omega= " & CStr(ele(iVS).Omega))

        ele(iVS).Value = 0.0#
        SourceName = "acV"
        Omega = ele(iVS).Omega
        Call comThevenin(VinNo)
        ele(iVS).VthComplex32 = _
                   Node(Label2NoNode(ele(iVS).L1)).VComplex32 - Node(Label2NoNode(ele(iVS).L2)).VComplex32
        Debug.Print("Thevenin's Voltage= " & ele(iVS).VthComplex32.ToString)
        Debug.Print("=========================================== ")
        Debug.Print(" Call NodeAnalysis for Thevenin R  ")
        ' Each of the four source kinds is zeroed, so the test source alone drives the second
        ' solve.
        For j = 0 To NoElement
            If ele(j).Name = "dcI" Then
                ele(j).ValueBack = ele(j).Value
                ele(j).Value = 0.0#
            End If
            If ele(j).Name = "dcV" Then
                ele(j).ValueBack = ele(j).Value
                ele(j).Value = 0.0#
            End If
            If ele(j).Name = "acI" Then
                ele(j).ValueBack = ele(j).Value
                ele(j).Value = 0.0#
            End If
            If ele(j).Name = "acV" Then
                ele(j).ValueBack = ele(j).Value
                ele(j).Value = 0.0#
            End If
        Next

        ele(iVS).Name = "acV"
        ele(iVS).Value = 1.0#
        ele(iVS).Phase = 0.0#
        SourceName = "acV"
        Omega = ele(iVS).Omega
        Call comThevenin(iVS)
        ele(iVS).ZthComplex32 = ele(iVS).ValueComplex32 / ele(iVS).CComplex32
        ele(iVS).CnComplex32 = ele(iVS).VthComplex32 / ele(iVS).ZthComplex32
        Debug.Print(RecAndPolar("Thevenin's Voltage : ", ele(iVS).VthComplex32))
        Debug.Print(RecAndPolar("Thevenin's Resistor : ", ele(iVS).ZthComplex32))
        Debug.Print(RecAndPolar("Norton's Current : ", ele(iVS).CnComplex32))

        ele(iVS).MaxPower = (ele(iVS).VthComplex32.Magnitude ^ 2) / 8.0# / ele(iVS).ZthComplex32.Real
        Debug.Print("MaxPower= " & NModify(ele(iVS).MaxPower))
        RLComplex32 = New Complex32(ele(iVS).ZthComplex32.Magnitude, 0.0F)
        ele(iVS).MaxPowerRL = RLComplex32.Real
        ComplexLoadM = ele(iVS).VthComplex32 / (ele(iVS).ZthComplex32 + RLComplex32)
        ele(iVS).MaxPowerR = ComplexLoadM.MagnitudeSquared * RLComplex32.Real / 2
        ' A dc source's value is no peak amplitude, so the halving is undone for it.
        Dim dcSource As Boolean = VinNo > -1 AndAlso (ele(VinNo).Name = "dcV" Or ele(VinNo).Name = "dcI")
        If dcSource Then ele(iVS).MaxPower *= 2 : ele(iVS).MaxPowerR *= 2

        ' Names and values are restored here without rebuilding the phasors, unlike the phasor
        ' version.
        For j = 0 To NoElement
            ele(j).Name = ele(j).NameBack
            ele(j).Value = ele(j).ValueBack
        Next
        Call AllPlot()
        ' A TheveninZ of 0 means no load was given.
        If ele(iVS).TheveninZ = 0 Then Exit Sub

        '*********************************************
        ele(iVS).PCComplex32 = ele(iVS).VthComplex32 / (ele(iVS).ZthComplex32 + ele(iVS).TheveninZ)
        ele(iVS).PowerComplex32 = ele(iVS).PCComplex32 * ele(iVS).PCComplex32.Conjugate * ele(iVS).TheveninZ / 2
        If dcSource Then ele(iVS).PowerComplex32 *= 2
        Debug.Print("Resistor - Current - Power )")
        Debug.Print(ele(iVS).TheveninZ.ToString & "    " & ele(iVS).PCComplex32.ToString & "    " & ele(iVS).PowerComplex32.ToString)
    End Sub
    ''' <summary>
    ''' Builds the label, then "(re, im) = ", then the polar text from Rec2Polar. Each part of the
    ''' rectangular form goes through NModify.
    ''' </summary>
    Private Function RecAndPolar(s As String, a As Complex32) As String
        RecAndPolar = s + "(" + NModify(a.Real) + ", " + NModify(a.Imaginary) + ") = " + Rec2Polar(a)
    End Function
    ''' <summary>
    ''' Gives "(re,im)", with each part formatted by V2StrAdj7.
    ''' </summary>
    Private Function RecForm(a As Complex32) As String
        RecForm = "(" + V2StrAdj7(a.Real) + "," + V2StrAdj7(a.Imaginary) + ")"
    End Function
    Private Function RecForm(s As String, a As Complex32) As String
        RecForm = s + "(" + V2StrAdj7(a.Real) + "," + V2StrAdj7(a.Imaginary) + ")"
    End Function
    ''' <summary>
    ''' Phase is in radians, and dividing by deg2pi turns it into degrees. For example 0 + 1j gives
    ''' magnitude 1 and 90.
    ''' </summary>
    Public Function Rec2Polar(s As String, a As Complex32) As String
        Rec2Polar = s + "(" + V2StrAdj7(a.Magnitude) + _
            "," + V2StrAdj7(a.Phase / deg2pi) + ")"
    End Function
    ''' <summary>
    ''' Runs the complex conversion, then node and element setup, then the solve, in that fixed
    ''' order; both Thevenin solves go through it.
    ''' </summary>
    Private Sub comThevenin(ByVal i As Integer)
        Call comVIRLC2complex(i, False)
        Call comInitialNodeAndElement()
        Call comNodeAnalysis()
    End Sub
    ''' <summary>
    ''' A Voltage of -1 marks a node as unknown. Known voltages spread out from ground through dc
    ''' sources and transistor Vbe drops, and then each node gets the flags that the later solve
    ''' reads.
    ''' </summary>
    Private Sub RealCheckNodeVoltageAndAttribute()
        Dim i, k, kk, ii, Nn, No1, No2 As Integer
        Dim nC, nB, nE As Integer

        Node(Label2NoNode(RefGround)).Voltage = 0.0
        ' These counts limit the number of propagation passes below.
        NodcV = 0
        Nonpn = 0
        For k = 0 To NoElement
            If ele(k).Name = "dcV" Then NodcV = NodcV + 1
            If ele(k).Name = "npn" Or ele(k).Name = "pnp" Then
                Nonpn = Nonpn + 1
            End If
        Next
        ' When two dcV share the same L1 and L2, the larger value moves to the lower index and the
        ' other one is blocked. For example, values 5 at k and 9 at kk swap, leaving 9 at k and a
        ' blocked 5 at kk. A pair with L1 and L2 crossed sets ShortCircuit.
        If NodcV > 1 Then
            For k = 0 To NoElement - 1
                If ele(k).Name = "dcV" Then
                    For kk = k + 1 To NoElement
                        If ele(kk).Name = "dcV" Then
                            If ele(k).L1 = ele(kk).L1 And _
                                ele(k).L2 = ele(kk).L2 Then
                                If ele(k).Value < ele(kk).Value Then
                                    eleTemp = ele(k)
                                    ele(k) = ele(kk)
                                    ele(kk) = eleTemp
                                    ele(kk).Block = True
                                Else
                                    ele(kk).Block = True
                                End If
                            End If
                            If ele(k).L1 = ele(kk).L2 And _
                                ele(k).L2 = ele(kk).L1 Then

                                PlotInf.ShortCircuit = True
                            End If
                        End If
                    Next
                End If
            Next
        End If
        ' Each pass sets nodes one element further from a known node, so NodcV + Nonpn + 1 passes
        ' can cover a chain of that length. For example, a dcV of 5 with L2 at ground sets its L1
        ' node to 0 + 5 = 5.
        For i = 0 To NodcV + Nonpn
            For ii = 0 To NoElement
                If ele(ii).Name = "dcV" Then
                    No1 = Label2NoNode(ele(ii).L1)
                    No2 = Label2NoNode(ele(ii).L2)
                    If Node(No1).Voltage <> -1 And Node(No2).Voltage = -1 Then _
                        Node(No2).Voltage = Node(No1).Voltage - ele(ii).Value
                    If Node(No2).Voltage <> -1 And Node(No1).Voltage = -1 Then _
                        Node(No1).Voltage = Node(No2).Voltage + ele(ii).Value
                End If
                ' For an npn, a known base gives the emitter base minus Vbe, so Vb = 2 with Vbe =
                ' 0.7 gives 1.3. A known emitter gives the base in the same way.
                If ele(ii).Name = "npn" Then
                    nC = Label2NoNode(ele(ii).npnCLabel)
                    nB = Label2NoNode(ele(ii).npnBLabel)
                    nE = Label2NoNode(ele(ii).npnELabel)
                    If Node(nB).Voltage <> -1 Then _
                       Node(nE).Voltage = Node(nB).Voltage - ele(ii).npnVbe
                    If Node(nE).Voltage <> -1 Then _
                        Node(nB).Voltage = Node(nE).Voltage + ele(ii).npnVbe

                End If
                ' For a pnp the signs flip: the emitter sits Vbe above the base.
                If ele(ii).Name = "pnp" Then

                    nC = Label2NoNode(ele(ii).pnpCLabel)
                    nB = Label2NoNode(ele(ii).pnpBLabel)
                    nE = Label2NoNode(ele(ii).pnpELabel)
                    If Node(nB).Voltage <> -1 Then _
                       Node(nE).Voltage = Node(nB).Voltage + ele(ii).pnpVbe
                    If Node(nE).Voltage <> -1 Then _
                        Node(nB).Voltage = Node(nE).Voltage - ele(ii).pnpVbe

                End If
            Next
        Next

        ' The flags below use the voltages after propagation, so this loop has to run after the
        ' passes above.
        For ii = 0 To NoElement
            If ele(ii).Name = "OpAmp" Then
                Nn = Label2NoNode(ele(ii).pLabel)
                Node(Nn).OpAmpNode = True
                Nn = Label2NoNode(ele(ii).nLabel)
                Node(Nn).OpAmpNode = True
                Nn = Label2NoNode(ele(ii).oLabel)
                Node(Nn).OpAmpNode = True
            End If
            ' A dcV with both ends still unknown joins its two nodes into a supernode.
            If ele(ii).Name = "dcV" Then
                No1 = Label2NoNode(ele(ii).L1)
                No2 = Label2NoNode(ele(ii).L2)
                If Node(No1).Voltage = -1 And Node(No2).Voltage = -1 Then
                    ele(ii).SuperNode = True
                    Node(No1).SuperNode = True
                    Node(No2).SuperNode = True
                End If
            End If
            ' For Ccvs or Vcvs with both ends unknown, the two nodes form a supernode. With only
            ' one end known, the unknown end is marked UnderNode.
            If ele(ii).Name = "Ccvs" Or ele(ii).Name = "Vcvs" Then
                No1 = Label2NoNode(ele(ii).L1)
                No2 = Label2NoNode(ele(ii).L2)
                If Node(No1).Voltage = -1 And Node(No2).Voltage = -1 Then
                    ele(ii).SuperNode = True
                    Node(No1).SuperNode = True
                    Node(No2).SuperNode = True
                End If
                If Node(No2).Voltage <> -1 And Node(No1).Voltage = -1 Then _
                       Node(No1).UnderNode = True
                If Node(No1).Voltage <> -1 And Node(No2).Voltage = -1 Then _
                         Node(No2).UnderNode = True
            End If

            ' The collector is always flagged, while the base and emitter are flagged only while
            ' their voltage is still unknown.
            If ele(ii).Name = "npn" Then
                nC = Label2NoNode(ele(ii).npnCLabel)
                nB = Label2NoNode(ele(ii).npnBLabel)
                nE = Label2NoNode(ele(ii).npnELabel)
                Node(nC).npnNode = True
                If Node(nB).Voltage = -1 Then _
                   Node(nB).npnNode = True
                If Node(nE).Voltage = -1 Then _
                    Node(nE).npnNode = True
            End If
            If ele(ii).Name = "pnp" Then

                nC = Label2NoNode(ele(ii).pnpCLabel)
                nB = Label2NoNode(ele(ii).pnpBLabel)
                nE = Label2NoNode(ele(ii).pnpELabel)
                Node(nC).pnpNode = True
                If Node(nB).Voltage = -1 Then _
                   Node(nB).pnpNode = True
                If Node(nE).Voltage = -1 Then _
                    Node(nE).pnpNode = True
            End If
        Next

    End Sub
    Private Sub RealVIRLC(ByVal iEle As Integer,
                       ByVal FlagAll As Boolean)
    End Sub

End Class
