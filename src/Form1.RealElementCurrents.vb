' Derives each circuit element's branch current from node voltages already stored in Node and
' writes it into ele(i).Current, mapping terminal labels to Node indices through Label2NoNode.
' Resistors use Ohm's law, controlled current sources use their control voltage, transistors and
' op-amps sum the resistor currents at one terminal, and voltage-type sources (dcV, Ccvs, Vcvs)
' get their current from Kirchhoff's current law at a terminal node. RealCalculateElementCurrent
' sets the non-voltage elements first, then the voltage-type sources, then zeroes the currents of
' isolated or blocked branches. RealCalculateElementCurrentBack handles every element in a single
' loop instead. Positive Current means flow from an element's L1 through it to L2.
Imports System.Math
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.LinearAlgebra
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Single-pass variant: voltage-type sources are summed inside the same loop, so any neighbour
    ''' with a higher index still holds the Current it had before this call when the sum reads it.
    ''' </summary>
    Private Sub RealCalculateElementCurrentBack()
        Dim testNo, testNo1, testNo2, newnode1, newnode2, newnode As Integer
        Dim pngLabel, LabelV, LabelI As Integer
        Dim oLabel As Integer
        Dim i As Integer = 0
        Dim j, k, aV, n1, n2, n, m As Integer
        Dim loop1, loop2 As Integer
        Dim NodeNo1, NodeNo2a, NodeNo2 As Integer
        Dim dcCurrent, currentSource As Double
        Dim cccsCurrent, vccsCurrent As Double
        Dim cvsCurrent, cvsVoltage, ccvsCurrent, vcvsCurrent As Double
        Dim cccsNodeNo1, cccsNodeNo2 As Integer
        Dim cvsLabel As Integer
        For i = 0 To NoElement
            Debug.Print("i= " + CStr(i) + "  " + ele(i).Name)

            If ele(i).Name = "npn" Then
                ' CheckR2Transistor fills pngLabel, testNo1 and testNo2, and only testNo1 chooses
                ' the branch. When it is above zero, the base current is the sum of resistor
                ' currents flowing into npnBLabel. That sum is added onto whatever Current holds
                ' on entry, because it is not reset here.
                CheckR2Transistor(i, pngLabel, testNo1, testNo2)
                If testNo1 > 0 Then
                    For loop2 = 0 To NoElement
                        If i <> loop2 And ele(loop2).Name = "R" Then
                            If ele(i).npnBLabel = ele(loop2).L1 Then ele(i).Current = ele(i).Current + (
                                Node(Label2NoNode(ele(loop2).L2)).Voltage - Node(Label2NoNode(ele(loop2).L1)).Voltage) / ele(loop2).Value
                            If ele(i).npnBLabel = ele(loop2).L2 Then ele(i).Current = ele(i).Current + (
                                Node(Label2NoNode(ele(loop2).L1)).Voltage - Node(Label2NoNode(ele(loop2).L2)).Voltage) / ele(loop2).Value
                        End If
                    Next
                Else
                    ' Otherwise the base current comes from the collector: resistor currents
                    ' flowing into npnCLabel are summed and then divided by npnBeta. For example,
                    ' 10 V through 1 kΩ to a collector at 8 V gives 2 mA, and with npnBeta 100 the
                    ' result is 20 µA.
                    For loop2 = 0 To NoElement
                        If i <> loop2 And ele(loop2).Name = "R" Then
                            If ele(i).npnCLabel = ele(loop2).L1 Then ele(i).Current = ele(i).Current + (
                                Node(Label2NoNode(ele(loop2).L2)).Voltage - Node(Label2NoNode(ele(loop2).L1)).Voltage) / ele(loop2).Value
                            If ele(i).npnCLabel = ele(loop2).L2 Then ele(i).Current = ele(i).Current + (
                                Node(Label2NoNode(ele(loop2).L1)).Voltage - Node(Label2NoNode(ele(loop2).L2)).Voltage) / ele(loop2).Value
                        End If
                    Next
                    ele(i).Current = ele(i).Current / ele(i).npnBeta

                End If
            End If
            If ele(i).Name = "pnp" Then
                ' The pnp base current is the sum of resistor currents flowing into pnpBLabel,
                ' accumulated onto the existing value just as in the npn base case.
                For loop2 = 0 To NoElement
                    If i <> loop2 And ele(loop2).Name = "R" Then
                        If ele(i).pnpBLabel = ele(loop2).L1 Then ele(i).Current = ele(i).Current + (
                            Node(Label2NoNode(ele(loop2).L2)).Voltage - Node(Label2NoNode(ele(loop2).L1)).Voltage) / ele(loop2).Value
                        If ele(i).pnpBLabel = ele(loop2).L2 Then ele(i).Current = ele(i).Current + (
                            Node(Label2NoNode(ele(loop2).L1)).Voltage - Node(Label2NoNode(ele(loop2).L2)).Voltage) / ele(loop2).Value
                    End If
                Next
            End If
            If ele(i).Name = "OpAmp" Then
                ' Reset first, then sum the resistor currents flowing away from oLabel. That total
                ' is what the op-amp output supplies, and RealCalculateElementCurrentVSource2
                ' later removes it at ground.
                ele(i).Current = 0.0
                For loop2 = 0 To NoElement
                    If i <> loop2 And ele(loop2).Name = "R" Then
                        If ele(i).oLabel = ele(loop2).L1 Then ele(i).Current = ele(i).Current + (
                            Node(Label2NoNode(ele(loop2).L1)).Voltage - Node(Label2NoNode(ele(loop2).L2)).Voltage) / ele(loop2).Value
                        If ele(i).oLabel = ele(loop2).L2 Then ele(i).Current = ele(i).Current + (
                            Node(Label2NoNode(ele(loop2).L2)).Voltage - Node(Label2NoNode(ele(loop2).L1)).Voltage) / ele(loop2).Value
                    End If
                Next
            End If

            If ele(i).Name = "dcI" Then
                ' A dcI current is its set value, independent of the node voltages.
                ele(i).Current = ele(i).Value
            End If
            If ele(i).Name = "R" Then
                ' Ohm's law from L1 to L2: 5 V and 2 V across 1000 Ω give 0.003 A, and a negative
                ' result means flow from L2 to L1.
                ele(i).Current = (Node(Label2NoNode(ele(i).L1)).Voltage - Node(Label2NoNode(ele(i).L2)).Voltage) / ele(i).Value

            End If
            If ele(i).Name = "Cccs" Then
                cccsNodeNo1 = Label2NoNode(ele(i).dcCccsLabel1)
                cccsNodeNo2 = Label2NoNode(ele(i).dcCccsLabel2)
                ' The voltage across dcCccsR is turned into the controlling current and scaled by
                ' the gain in Value. For example, 0.5 V over 100 Ω is 5 mA, and a gain of 10 gives
                ' 50 mA.
                ele(i).Current = (Node(cccsNodeNo1).Voltage -
                                Node(cccsNodeNo2).Voltage) * ele(i).Value / ele(i).dcCccsR
                Debug.Print("dcCccs current = " + CStr(ele(i).Current))
            End If
            If ele(i).Name = "Vccs" Then
                cccsNodeNo1 = Label2NoNode(ele(i).dcCccsLabel1)
                cccsNodeNo2 = Label2NoNode(ele(i).dcCccsLabel2)
                ' Transconductance form: the control voltage times Value, so 2 V times 0.01 gives
                ' 0.02 A.
                ele(i).Current = (Node(cccsNodeNo1).Voltage -
                                Node(cccsNodeNo2).Voltage) * ele(i).Value
                Debug.Print("dcVccs current = " + CStr(ele(i).Current))
            End If

            ' KCL at L1 sums the currents leaving that node through every other element, which
            ' gives the current this source pushes out of its L1 terminal. Resistors and current
            ' sources add their outward flow. Other voltage-type sources subtract, because their
            ' Current is measured as flow out of their own L1.
            If ele(i).Name = "dcV" Or ele(i).Name = "Ccvs" Or ele(i).Name = "Vcvs" Then
                ele(i).Current = 0.0
                LabelV = ele(i).L1
                For loop2 = 0 To NoElement
                    If i <> loop2 Then
                        If LabelV = ele(loop2).L1 Then
                            Select Case ele(loop2).Name

                                Case = "R"
                                    NodeNo1 = Label2NoNode(ele(loop2).L1)
                                    NodeNo2 = Label2NoNode(ele(loop2).L2)
                                    ele(i).Current = ele(i).Current + (Node(NodeNo1).Voltage - Node(NodeNo2).Voltage) /
                                        ele(loop2).Value
                                Case = "dcI"
                                    ele(i).Current = ele(i).Current + (ele(loop2).Value)
                                Case = "Cccs"
                                    ele(i).Current = ele(i).Current + ele(loop2).Current
                                Case = "Vccs"
                                    ele(i).Current = ele(i).Current + ele(loop2).Current
                                Case = "Ccvs"
                                    ele(i).Current = ele(i).Current - ele(loop2).Current
                                Case = "Vcvs"
                                    ele(i).Current = ele(i).Current - ele(loop2).Current
                                Case = "dcV"
                                    ele(i).Current = ele(i).Current - ele(loop2).Current
                            End Select
                        End If

                        ' This is the same sum for a neighbour whose L2 sits on LabelV. Every sign
                        ' is reversed, because that neighbour's positive direction now points into
                        ' the node.
                        If LabelV = ele(loop2).L2 Then
                            Select Case ele(loop2).Name
                                Case = "R"
                                    NodeNo1 = Label2NoNode(ele(loop2).L1)
                                    NodeNo2 = Label2NoNode(ele(loop2).L2)
                                    ele(i).Current = ele(i).Current + (Node(NodeNo2).Voltage - Node(NodeNo1).Voltage) /
                                        ele(loop2).Value
                                Case = "dcI"
                                    ele(i).Current = ele(i).Current - (ele(loop2).Value)
                                Case = "Cccs"
                                    ele(i).Current = ele(i).Current - ele(loop2).Current
                                Case = "Vccs"
                                    ele(i).Current = ele(i).Current - ele(loop2).Current
                                Case = "Ccvs"
                                    ele(i).Current = ele(i).Current + ele(loop2).Current
                                Case = "Vcvs"
                                    ele(i).Current = ele(i).Current + ele(loop2).Current
                                Case = "dcV"
                                    ele(i).Current = ele(i).Current + ele(loop2).Current

                            End Select
                        End If
                    End If
                Next

                If ele(i).Current = 0 And LabelV = ele(i).L1 Then LabelV = ele(i).L2
            End If

        Next i
        ' Runs once every element has been visited, so it sees all currents set in the loop.
        RealCalculateElementCurrentModifyForVSource()
    End Sub
    Private Sub RealNodeAnalysisAllSources()
        ' This procedure initializes and then  analyze circuit top down branches where the current is not known
        ' This procedure is used for multiple independent sources
        Debug.Print(" *******  RealNodeAnalysisAllSources begin ******************************** ")
        ' The initialization is called directly before RealNodeAnalysis, with no step between
        ' them.
        RealInitialNodeAndElement()
        RealNodeAnalysis()
    End Sub
    ''' <summary>
    ''' Two-pass variant: the first loop fixes currents for everything except voltage-type sources,
    ''' and the second resolves those sources by KCL. The corrections that follow then override some
    ''' results.
    ''' </summary>
    Private Sub RealCalculateElementCurrent()
        Dim loop1, loop2, loop4 As Integer
        Dim LabelV, testNo, testNo1, testNo2, newnode1, newnode2, newnode As Integer
        Dim pngLabel, LabelI As Integer
        Dim oLabel As Integer
        Dim i As Integer = 0
        Dim j, k, aV, n1, n2, n, m As Integer
        Dim NodeNo2a, NodeNo2 As Integer
        Dim dcCurrent, currentSource As Double
        Dim cccsCurrent, vccsCurrent As Double
        Dim cvsCurrent, cvsVoltage, ccvsCurrent, vcvsCurrent As Double
        Dim cccsNodeNo1, cccsNodeNo2 As Integer
        Dim cvsLabel As Integer
        For i = 0 To NoElement
            Debug.Print("i= " + CStr(i) + "  " + ele(i).Name)
            If ele(i).Name = "npn" Then
                ' The transistor, op-amp, resistor and controlled-source formulas below match the
                ' ones in RealCalculateElementCurrentBack. The npn and pnp sums likewise add onto
                ' the Current value held on entry.
                CheckR2Transistor(i, pngLabel, testNo1, testNo2)
                If testNo1 > 0 Then
                    For loop2 = 0 To NoElement
                        If i <> loop2 And ele(loop2).Name = "R" Then
                            If ele(i).npnBLabel = ele(loop2).L1 Then ele(i).Current = ele(i).Current + (
                                Node(Label2NoNode(ele(loop2).L2)).Voltage - Node(Label2NoNode(ele(loop2).L1)).Voltage) / ele(loop2).Value
                            If ele(i).npnBLabel = ele(loop2).L2 Then ele(i).Current = ele(i).Current + (
                                Node(Label2NoNode(ele(loop2).L1)).Voltage - Node(Label2NoNode(ele(loop2).L2)).Voltage) / ele(loop2).Value
                        End If
                    Next
                Else
                    For loop2 = 0 To NoElement
                        If i <> loop2 And ele(loop2).Name = "R" Then
                            If ele(i).npnCLabel = ele(loop2).L1 Then ele(i).Current = ele(i).Current + (
                                Node(Label2NoNode(ele(loop2).L2)).Voltage - Node(Label2NoNode(ele(loop2).L1)).Voltage) / ele(loop2).Value
                            If ele(i).npnCLabel = ele(loop2).L2 Then ele(i).Current = ele(i).Current + (
                                Node(Label2NoNode(ele(loop2).L1)).Voltage - Node(Label2NoNode(ele(loop2).L2)).Voltage) / ele(loop2).Value
                        End If
                    Next
                    ele(i).Current = ele(i).Current / ele(i).npnBeta

                End If
            End If
            If ele(i).Name = "pnp" Then
                For loop2 = 0 To NoElement
                    If i <> loop2 And ele(loop2).Name = "R" Then
                        If ele(i).pnpBLabel = ele(loop2).L1 Then ele(i).Current = ele(i).Current + (
                            Node(Label2NoNode(ele(loop2).L2)).Voltage - Node(Label2NoNode(ele(loop2).L1)).Voltage) / ele(loop2).Value
                        If ele(i).pnpBLabel = ele(loop2).L2 Then ele(i).Current = ele(i).Current + (
                            Node(Label2NoNode(ele(loop2).L1)).Voltage - Node(Label2NoNode(ele(loop2).L2)).Voltage) / ele(loop2).Value
                    End If
                Next
            End If

            If ele(i).Name = "OpAmp" Then
                ele(i).Current = 0.0
                For loop2 = 0 To NoElement
                    If i <> loop2 And ele(loop2).Name = "R" Then
                        If ele(i).oLabel = ele(loop2).L1 Then ele(i).Current = ele(i).Current + (
                            Node(Label2NoNode(ele(loop2).L1)).Voltage - Node(Label2NoNode(ele(loop2).L2)).Voltage) / ele(loop2).Value
                        If ele(i).oLabel = ele(loop2).L2 Then ele(i).Current = ele(i).Current + (
                            Node(Label2NoNode(ele(loop2).L2)).Voltage - Node(Label2NoNode(ele(loop2).L1)).Voltage) / ele(loop2).Value
                    End If
                Next
            End If

            If ele(i).Name = "dcI" Then
                ele(i).Current = ele(i).Value
            End If
            If ele(i).Name = "R" Then
                ele(i).Current = (Node(Label2NoNode(ele(i).L1)).Voltage - Node(Label2NoNode(ele(i).L2)).Voltage) / ele(i).Value

            End If
            If ele(i).Name = "Cccs" Then
                cccsNodeNo1 = Label2NoNode(ele(i).dcCccsLabel1)
                cccsNodeNo2 = Label2NoNode(ele(i).dcCccsLabel2)
                ' The controlling current is the voltage across dcCccsR divided by that
                ' resistance, and it is scaled by the gain in Value.
                ele(i).Current = (Node(cccsNodeNo1).Voltage -
                                Node(cccsNodeNo2).Voltage) * ele(i).Value / ele(i).dcCccsR
                Debug.Print("dcCccs current = " + CStr(ele(i).Current))
            End If
            If ele(i).Name = "Vccs" Then
                ' The control voltage for this Vccs is read between dcVccsLabel1 and dcVccsLabel2.
                cccsNodeNo1 = Label2NoNode(ele(i).dcVccsLabel1)
                cccsNodeNo2 = Label2NoNode(ele(i).dcVccsLabel2)
                ele(i).Current = (Node(cccsNodeNo1).Voltage -
                                Node(cccsNodeNo2).Voltage) * ele(i).Value
                Debug.Print("dcVccs current = " + CStr(ele(i).Current))
            End If
        Next
        ' Voltage-type sources come last, once the currents their KCL sums read are all set.
        For i = 0 To NoElement
            If ele(i).Name = "dcV" Or ele(i).Name = "Ccvs" Or ele(i).Name = "Vcvs" Then
                ' Reset so the KCL sum starts from zero. A result of exactly 0 from
                ' RealCalculateElementCurrentVSource1 is treated as unresolved, and the L2-side
                ' sum in RealCalculateElementCurrentVSource2 is tried on top of that zero.
                ele(i).Current = 0.0
                RealCalculateElementCurrentVSource1(i)
                Debug.Print("current calculation  ele(i).name= " + ele(i).Name + "  source1 current=  " + CStr(ele(i).Current))
                If ele(i).Current = 0 Then
                    RealCalculateElementCurrentVSource2(i)
                    Debug.Print("current calculation  ele(i).name= " + ele(i).Name + "  source2 current=  " + CStr(ele(i).Current))
                End If

            End If

        Next
        ' Called only after every voltage-type source has a value from the pass above.
        RealCalculateElementCurrentModifyForVSource()
        ' A Cccs controlled by a dcV carries the gain times that source's current from L1 to L2,
        ' the opposite of the dcV's own sign.
        For i = 0 To NoElement
            If ele(i).Name = "Cccs" AndAlso ele(i).depName.ToUpper = "DCV" Then
                For j = 0 To NoElement
                    ' The controlling dcV must match both terminals in the same order. For
                    ' example, a gain of 5 and a dcV current of 2 mA give -10 mA; if several dcV
                    ' elements match, the last one in the array wins.
                    If ele(j).Name = "dcV" And ele(j).L1 = ele(i).dcCccsLabel1 And ele(j).L2 = ele(i).dcCccsLabel2 Then ele(i).Current = -ele(i).Value * ele(j).Current
                Next
            End If
        Next
        For loop2 = 0 To NoElement
            If ele(loop2).Name = "dcV" Or ele(loop2).Name = "Ccvs" Or ele(loop2).Name = "Vcvs" Then
                ' A voltage-type source whose L1 or L2 node has connectionNo 1 is forced to zero
                ' current, overriding its KCL result.
                If Node(Label2NoNode(ele(loop2).L1)).connectionNo = 1 Then ele(loop2).Current = 0
                If Node(Label2NoNode(ele(loop2).L2)).connectionNo = 1 Then ele(loop2).Current = 0
                ' Each resistor carrying exactly 0.0 A that shares a terminal with the source is
                ' checked. If that shared node has connectionNo 2, the source takes the resistor's
                ' zero current. For example, a dcV meeting a 0 A resistor at a node with
                ' connectionNo 2 ends at 0.
                For loop4 = 0 To NoElement
                    If ele(loop4).Name = "R" Then
                        If ele(loop4).Current = 0.0 Then
                            If ele(loop2).L1 = ele(loop4).L1 Or ele(loop2).L1 = ele(loop4).L2 Then
                                If Node(Label2NoNode(ele(loop2).L1)).connectionNo = 2 Then ele(loop2).Current = 0
                            End If
                            If ele(loop2).L2 = ele(loop4).L1 Or ele(loop2).L2 = ele(loop4).L2 Then
                                If Node(Label2NoNode(ele(loop2).L2)).connectionNo = 2 Then ele(loop2).Current = 0
                            End If
                        End If
                    End If
                Next
            End If
            ' This check sits outside the voltage-type test, so any element flagged Block ends
            ' with zero current, whatever the passes above computed.
            If ele(loop2).Block = True Then
                ele(loop2).Current = 0.0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirror of the L1 sum: KCL at L2, where currents leaving that node through other unblocked
    ''' elements are subtracted. This gives the current entering the source's L2 terminal, which
    ''' equals its output at L1. The result adds onto Current as it stands on entry.
    ''' </summary>
    Private Sub RealCalculateElementCurrentVSource2(ByVal i As Integer)
        ' This procedure find each independent voltage or current source current
        ' Finds the source cunrent by summing element current attached to its second node
        ' Account for the direction of the current  
        Dim LabelV, testNo1, testNo2, newnode1, newnode2, newnode As Integer
        Dim loop2, NodeNo1, NodeNo2 As Integer
        Debug.Print("**** current Label22222= " + CStr(ele(i).L2))
        LabelV = ele(i).L2
        For loop2 = 0 To NoElement
            ' Blocked elements are skipped, so they add nothing to either terminal sum.
            If i <> loop2 And Not ele(loop2).Block Then
                If LabelV = ele(loop2).L1 Then
                    Select Case ele(loop2).Name
                        Case = "R"
                            NodeNo1 = Label2NoNode(ele(loop2).L1)
                            NodeNo2 = Label2NoNode(ele(loop2).L2)
                            ' A resistor at this node carrying current away from it lowers the
                            ' result. For example, 1 V over 500 Ω leaving the node subtracts 2 mA.
                            ele(i).Current = ele(i).Current - (Node(NodeNo1).Voltage - Node(NodeNo2).Voltage) / ele(loop2).Value
                        Case = "dcI"
                            ele(i).Current = ele(i).Current - ele(loop2).Value
                        Case = "Cccs"
                            ele(i).Current = ele(i).Current - ele(loop2).Current
                        Case = "Vccs"
                            ele(i).Current = ele(i).Current - ele(loop2).Current
                        Case = "Ccvs", "Vcvs", "dcV"
                            ' A neighbouring voltage-type source with Current 0 is taken as
                            ' unresolved. This source is then set to 0 and the method returns at
                            ' once, so it also reads as unresolved to any later sum.
                            If ele(loop2).Current = 0 Then
                                ele(i).Current = 0
                                Exit Sub
                            End If
                            ele(i).Current = ele(i).Current + ele(loop2).Current
                    End Select
                End If
                ' The same accumulation applies for a neighbour whose L2 is on this node, with
                ' each sign reversed relative to the L1 case.
                If LabelV = ele(loop2).L2 Then
                    Select Case ele(loop2).Name
                        Case = "R"
                            NodeNo1 = Label2NoNode(ele(loop2).L1)
                            NodeNo2 = Label2NoNode(ele(loop2).L2)
                            ele(i).Current = ele(i).Current - (Node(NodeNo2).Voltage - Node(NodeNo1).Voltage) / ele(loop2).Value
                        Case = "dcI"
                            ele(i).Current = ele(i).Current + ele(loop2).Value
                        Case = "Cccs"
                            ele(i).Current = ele(i).Current + ele(loop2).Current
                        Case = "Vccs"
                            ele(i).Current = ele(i).Current + ele(loop2).Current
                        Case = "Ccvs", "Vcvs", "dcV"
                            ' The same unresolved-neighbour rule applies here: return immediately
                            ' with Current 0.
                            If ele(loop2).Current = 0 Then
                                ele(i).Current = 0
                                Exit Sub
                            End If
                            ele(i).Current = ele(i).Current - ele(loop2).Current
                    End Select
                End If
            End If
        Next
        ' An op-amp's output current comes from ground, so it leaves the ground node.
        If LabelV = 0 Then
            ' This runs only when L2 is label 0. Each OpAmp's current from the first pass is
            ' subtracted, so one op-amp sourcing 3 mA lowers the result by 3 mA.
            For loop2 = 0 To NoElement
                If ele(loop2).Name = "OpAmp" Then ele(i).Current = ele(i).Current - ele(loop2).Current
            Next
        End If
    End Sub
End Class
