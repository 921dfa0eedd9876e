' Supplies numbered sample netlists and the Thevenin and Norton equivalent calculation for the
' analysis form. The three builder functions each return one string of ":"-separated entries for a
' chosen sample. As a side effect they set the shared RefGround field, so a caller must read
' RefGround after the call, not before. comThevenin works on the already loaded ele array. It
' makes two passes through the integer overload of comThevenin: the first with the port left open
' gives Vth, and the second, with every independent source zeroed and a unit source at the port,
' gives Zth. It then derives the Norton current and the power figures, sharing Node, Label2NoNode,
' SourceName and Omega with the rest of the form.
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Single


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns the netlist for sample Flag, from 0 to 21. Each entry starts with two node labels,
    ''' then an element type and then its numbers, for example "7 3 R 8". There is no Case Else, so
    ''' any other Flag returns an empty string and leaves RefGround unchanged from its previous
    ''' value.
    ''' </summary>
    Private Function BasicCircuit(ByVal Flag As Integer) As String
        ' The string starts empty and each step appends one entry, so the element order in the
        ' result follows the order of the lines below.
        Dim Circuit = ""

        Select Case Flag
            Case 0
                ' Case 0 is the only sample here whose reference is not node 0. Its labels are 1,
                ' 3, 4, 5 and 7, and the RefGround = 5 assignment picks node 5.
                Circuit = Circuit & "5  1  dcI  3 :"
                Circuit = Circuit & " 5  1  R 10 :"
                Circuit = Circuit & " 1  7 R 5 : "
                Circuit = Circuit & " 7 5 dcI 1 :"
                Circuit = Circuit & " 7 3 R 8 :"
                Circuit = Circuit & " 7  4 R 1 :"
                ' A current source and a resistor share the pair 7 and 4 here, and current sources
                ' also sit on the pairs 5 and 4 and 7 and 5; parallel elements are written as
                ' separate entries, never merged.
                Circuit = Circuit & " 7  4  dcI  2 :"
                Circuit = Circuit & " 5  3  R 4 :"
                Circuit = Circuit & " 3  4  R 8 :"
                Circuit = Circuit & " 4  5  R 2 :"
                Circuit = Circuit & " 5  4  dcI 4 "
                RefGround = 5
            Case 1
                Circuit = Circuit & "6  0  R 2 :"
                Circuit = Circuit & " 6  2 R 4 :"
                Circuit = Circuit & " 2  6 dcI 5 : "
                Circuit = Circuit & " 0  2  dcI 10 :"
                Circuit = Circuit & " 0  2  R  6 "
                RefGround = 0
            Case 2
                Circuit = Circuit & " 0 1  dcI 3 :"
                Circuit = Circuit & " 1  2 R 6 :"
                Circuit = Circuit & " 1  0 R 2 : "
                Circuit = Circuit & " 2  0  dcI 12 :"
                Circuit = Circuit & " 0  2  R  7 "
                RefGround = 0

            Case 3
                Circuit = Circuit & "0  1  dcI  3 :"
                Circuit = Circuit & " 1  2  R 2 :"
                Circuit = Circuit & " 1  3 R 4 : "
                ' Dependent-source entries carry more than one number after the type; this dcCccs
                ' entry has four, and how they are read is left to the netlist parser.
                Circuit = Circuit & " 3  0 dcCccs  2  1  2  2  :"
                Circuit = Circuit & " 2  0  R 4 :"
                Circuit = Circuit & " 2  3  R 8 "
                RefGround = 0

            Case 4

                Circuit = Circuit & "0  1  dcI  4 :"
                Circuit = Circuit & " 1  2  R 3 :"
                Circuit = Circuit & " 1  3 R 2 : "
                Circuit = Circuit & " 3  2 dcCccs  4  2 0  4  :"
                Circuit = Circuit & " 2  0  R 4 :"
                Circuit = Circuit & " 0  3  R 6 "
                RefGround = 0
                '==========================================================================
            Case 5
                Circuit = Circuit & "0  1  dcI  2 :"
                Circuit = Circuit & " 1  0  R 2 :"
                Circuit = Circuit & " 1  2 R 10 : "
                ' A dcV entry gives its value after the type just like dcI, for example 2 between
                ' nodes 2 and 1 here.
                Circuit = Circuit & " 2 1 dcV  2  :"
                Circuit = Circuit & " 2  0  R 4 :"
                Circuit = Circuit & " 2 0  dcI 7 "
                RefGround = 0
                '==========================================================================
            Case 6
                Circuit = Circuit & "1  0  dcV  14 :"
                Circuit = Circuit & " 1  2  R 4 :"
                Circuit = Circuit & " 2 0 R 3  : "
                Circuit = Circuit & " 3 2 dcV  6  :"
                Circuit = Circuit & " 3 0  R 2 :"
                Circuit = Circuit & " 3 0  R 6 "
                RefGround = 0
                '==========================================================================
            Case 7
                Circuit = Circuit & "1  0  R  2 :"
                Circuit = Circuit & " 1  2  dcV 20 :"
                Circuit = Circuit & " 1  4 R 3 : "
                Circuit = Circuit & " 0 2  dcI  10  :"
                Circuit = Circuit & " 2  3  R 6 :"
                Circuit = Circuit & " 3 0  R 4 : "
                Circuit = Circuit & " 4 0  R 1 : "
                ' This dcVcvs entry has three numbers after its type, whereas the dcCcvs entries
                ' in cases 8, 11 and 12 each have four.
                Circuit = Circuit & " 3 4  dcVcvs 3  1  4 "
                RefGround = 0
                '==================================================================================
            Case 8
                Circuit = Circuit & "1  0  R  2 :"
                Circuit = Circuit & " 1  2  dcV 25 :"
                Circuit = Circuit & " 1  3 R 6 : "
                Circuit = Circuit & " 0 2  R  4  :"
                Circuit = Circuit & " 3  2   dcCcvs 5 1  0 2 :"
                Circuit = Circuit & " 3 0  R 3 "
                RefGround = 0
                '==================================================================================
            Case 9
                ' Cases 9 and 10 drive their networks from dcV entries only, with resistors in
                ' between and no current source.
                Circuit = Circuit & "1  0  dcV  15 :"
                Circuit = Circuit & " 1  2  R 5 :"
                Circuit = Circuit & " 2 3 R 6  : "
                Circuit = Circuit & " 2 4 R  10  :"
                Circuit = Circuit & " 4 0  dcV 10 :"
                Circuit = Circuit & " 3 0  R 4 "
                RefGround = 0
                '==================================================================================
            Case 10
                Circuit = Circuit & "1  0  dcV  45 :"
                Circuit = Circuit & " 1  2  R 2 :"
                Circuit = Circuit & " 2 3 R 9  : "
                Circuit = Circuit & " 2 5 R  12  :"
                Circuit = Circuit & " 3  4  dcV 30 :"
                Circuit = Circuit & " 4 5 R  3  :"
                Circuit = Circuit & " 5 0  R 4 "
                RefGround = 0
                '==========================================================================
            Case 11
                Circuit = Circuit & "1  0  dcV  24 :"
                Circuit = Circuit & " 1  2  R 10 :"
                Circuit = Circuit & " 1 3 R 24  : "
                Circuit = Circuit & " 2 3 R  4  :"
                Circuit = Circuit & " 3 0  dcCcvs 4  1  2  10 :"
                Circuit = Circuit & " 2  0  R 12 "
                RefGround = 0
                '==================
            Case 12
                Circuit = Circuit & "1  0  dcV  16 :"
                Circuit = Circuit & " 1  2  R 4 :"
                Circuit = Circuit & " 1 3 R 6  : "
                Circuit = Circuit & " 2 3 R  8  :"
                ' A dependent source may point from node 0 to another node, as in this entry from
                ' 0 to 3; the first label is not required to be the higher-numbered one.
                Circuit = Circuit & " 0 3  dcCcvs 10  1  3  6 :"
                Circuit = Circuit & " 2  0  R 2 "
                RefGround = 0
                '==========================================================================
            Case 13
                Circuit = Circuit & "1  0  R  6 :"
                Circuit = Circuit & " 1  2  R 2 :"
                Circuit = Circuit & " 1 2 dcI  5  : "
                Circuit = Circuit & " 2 3 R  4  :"
                Circuit = Circuit & " 0 3 R 8  : "
                Circuit = Circuit & " 4 3 R  2  :"
                ' This dcCccs entry names nodes 4 and 3 among its numbers, and both labels also
                ' appear in the resistor entry " 4 3 R 2 ".
                Circuit = Circuit & " 2 0  dcCccs 3  4  3  2 :"
                Circuit = Circuit & " 4  0  dcV 10 "
                RefGround = 0
                '==========================================================================
            Case 14
                Circuit = Circuit & "1  0  dcV  8 :"
                Circuit = Circuit & " 1  2  R 2 :"
                Circuit = Circuit & " 1 3 R 2  : "
                Circuit = Circuit & " 2 3 R  4 :"
                Circuit = Circuit & " 2  4  dcI 4 :"
                Circuit = Circuit & " 4  0  R  1 :"
                Circuit = Circuit & " 3  0  R 8 "
                RefGround = 0
                '==========================================================================
            Case 15
                Circuit = Circuit & "1  0  dcV  120 :"
                Circuit = Circuit & " 1  2  R 20 :"
                Circuit = Circuit & " 2 3 R 10  : "
                Circuit = Circuit & " 2 0 R  30 :"
                Circuit = Circuit & " 0 3  dcI 3 :"
                Circuit = Circuit & " 3  0  R 40 "
                RefGround = 0
                '==================================================================================
            Case 16
                Circuit = Circuit & "1  0  R  30 :"
                Circuit = Circuit & " 1  0  R 60 :"
                Circuit = Circuit & " 2 0 R 50  : "
                Circuit = Circuit & " 2 0  R  25 :"
                ' Values need not be whole numbers: "0.5" here and "12.5" in case 20 use a period
                ' as the decimal mark inside the text.
                Circuit = Circuit & " 1 2  dcI 0.5 :"
                Circuit = Circuit & " 2   3 R  100 :"
                Circuit = Circuit & " 3  0  dcV 50 "
                RefGround = 0
                '==================================================================================
            Case 17
                Circuit = Circuit & "1  0  dcV  24 :"
                Circuit = Circuit & " 1  2  R 4 :"
                Circuit = Circuit & " 2 4 R 1  : "
                Circuit = Circuit & " 2 0  R  2 :"
                Circuit = Circuit & " 4  3  dcVcvs 3 4 0 :"
                Circuit = Circuit & " 2   3 R  2 :"
                Circuit = Circuit & " 0   4 R  4 :"
                Circuit = Circuit & " 4  0  R 8 "
                RefGround = 0
                '==================================================================================
            Case 18
                Circuit = Circuit & "1  0  dcV  10 :"
                Circuit = Circuit & " 1  2  R 2 :"
                Circuit = Circuit & " 2 0 R 1  : "
                Circuit = Circuit & " 2 3  R  4 :"
                Circuit = Circuit & " 2  3  dcI 2 :"
                Circuit = Circuit & " 0   3 R  2 :"
                Circuit = Circuit & " 3  0  dcCccs 1  2 3 4 "
                RefGround = 0
                '==================================================================================
            Case 19
                ' Case 19 has the same elements as npnCircuit(1), except that the type is written
                ' "NPN" here and "npn" there.
                Circuit = Circuit & "1  0  dcV  4 :"
                Circuit = Circuit & " 1  2  R 20000 :"
                Circuit = Circuit & " 3  4 R 100  : "
                Circuit = Circuit & " 4  0  dcV  6 :"
                Circuit = Circuit & " 3  2  NPN 0  0.7  50 "
                RefGround = 0
                '==================================================================================
            Case 20
                ' Case 20 has the same elements as TheveninCircuit(15), which only adds a Thevenin
                ' entry across nodes 1 and 0.
                Circuit = Circuit & "1  0  dcV  120 :"
                Circuit = Circuit & " 1  2  R 12.5 :"
                Circuit = Circuit & " 1  3 R 10  : "
                Circuit = Circuit & " 2  0 R  15 :"
                Circuit = Circuit & " 3  0  R 20 : "
                Circuit = Circuit & " 3  2  R 5 : "
                Circuit = Circuit & " 1  0  R 30 : "
                RefGround = 0
                '==================================================================================
            Case 21
                ' Case 21 matches TheveninCircuit(16) plus a dcV 240 between nodes 1 and 0; that
                ' Thevenin sample drops this source and puts its port on the same pair.
                Circuit = Circuit & "1  0  dcV  240 :"
                Circuit = Circuit & " 1  2  R 13 :"
                Circuit = Circuit & " 2  3 R 24  : "
                Circuit = Circuit & " 2  4 R  10 :"
                Circuit = Circuit & " 3  0  R 30 : "
                Circuit = Circuit & " 4  0  R 50 : "
                Circuit = Circuit & " 3  4  R 20  "
                RefGround = 0
                '==================================================================================
        End Select

        Return Circuit
    End Function

    ''' <summary>
    ''' Returns Thevenin sample Flag, from 1 to 16, in the same entry format. Each ends with a
    ''' single "Thevenin" entry whose two labels mark the port that comThevenin analyses. Like
    ''' BasicCircuit it writes RefGround. Flag 0, and any value outside 1 to 16, yields an empty
    ''' string.
    ''' </summary>
    Private Function TheveninCircuit(ByVal Flag As Integer) As String
        ' This local string hides the BasicCircuit function for the rest of this method, so that
        ' function cannot be called from inside here.
        Dim BasicCircuit = ""

        Select Case Flag
            Case 1
                BasicCircuit = BasicCircuit & "1  0  dcV  32 :"
                BasicCircuit = BasicCircuit & " 1  2  R 4 :"
                BasicCircuit = BasicCircuit & " 2 0 R 12  : "
                BasicCircuit = BasicCircuit & " 2 3  R  1 :"
                BasicCircuit = BasicCircuit & " 0 2  dcI 2 :"
                ' Only cases 1 and 2 give the Thevenin entry a number after the type; every other
                ' case leaves it with none.
                BasicCircuit = BasicCircuit & " 3  0  Thevenin  6 "
                RefGround = 0
                '==================================================================================
            Case 2
                BasicCircuit = BasicCircuit & "1  0  dcV  12 :"
                BasicCircuit = BasicCircuit & " 1  2  R 6 :"
                BasicCircuit = BasicCircuit & " 3 0 R 4  : "
                BasicCircuit = BasicCircuit & " 2 3  R  6 :"
                BasicCircuit = BasicCircuit & " 0 2  dcI 2 :"
                BasicCircuit = BasicCircuit & " 3  0  Thevenin  1 "
                RefGround = 0
                '==================================================================================
            Case 3
                BasicCircuit = BasicCircuit & " 0 1  dcI  5 :"
                BasicCircuit = BasicCircuit & " 1  0  R 4 :"
                BasicCircuit = BasicCircuit & " 1 2 R 2  : "
                ' dcVcvs entries appear with four numbers after the type in cases 3 and 12 and
                ' with three in cases 6 and 10.
                BasicCircuit = BasicCircuit & " 2 1  dcVcvs 2 1 0 4 :"
                BasicCircuit = BasicCircuit & " 0 2  R 6 :"
                BasicCircuit = BasicCircuit & " 3 2  R 2 :"
                BasicCircuit = BasicCircuit & " 3  0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 4
                BasicCircuit = BasicCircuit & " 1 0  dcV  6 :"
                BasicCircuit = BasicCircuit & " 1  2  R 5 :"
                BasicCircuit = BasicCircuit & " 3 2 R 3  : "
                ' Numbers after a dependent-source type can be fractional, as 1.5 is here.
                BasicCircuit = BasicCircuit & " 0 2   dcCccs 1.5 2 3 3 :"
                BasicCircuit = BasicCircuit & " 0 3  R 4 :"
                BasicCircuit = BasicCircuit & " 3  0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 5
                ' Cases 5 and 6 contain no dcV, dcI, acV or acI entry. comThevenin's search for an
                ' independent source therefore finds none and leaves its index at 0, so element 0
                ' supplies the frequency and the dc test.
                BasicCircuit = BasicCircuit & " 1 0  dcCccs  2 0 1 2 :"
                BasicCircuit = BasicCircuit & " 1  0  R 4 :"
                BasicCircuit = BasicCircuit & " 1 0  R 2  : "
                BasicCircuit = BasicCircuit & " 1  0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 6
                BasicCircuit = BasicCircuit & " 2 3   dcVcvs  4 1 0 :"
                BasicCircuit = BasicCircuit & " 1  0  R 5 :"
                BasicCircuit = BasicCircuit & " 1 2  R 10  : "
                BasicCircuit = BasicCircuit & " 3  0  R 15  : "
                BasicCircuit = BasicCircuit & " 3  0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 7
                BasicCircuit = BasicCircuit & " 1  2  R 4 :"
                BasicCircuit = BasicCircuit & " 0 1   dcI  2 :"
                BasicCircuit = BasicCircuit & " 1 3  R 8  : "
                BasicCircuit = BasicCircuit & " 0  4  R 8  : "
                BasicCircuit = BasicCircuit & " 3  4  R 5  : "
                BasicCircuit = BasicCircuit & " 2  0 dcV  12  : "
                ' The port need not touch node 0; here it lies across 3 and 4. comThevenin
                ' subtracts the voltage of the element's L2 node from that of its L1 node, so the
                ' label order sets the sign of Vth.
                BasicCircuit = BasicCircuit & " 3  4  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 8
                BasicCircuit = BasicCircuit & " 1  0  dcV 15 :"
                BasicCircuit = BasicCircuit & " 1 2   R  3 :"
                BasicCircuit = BasicCircuit & " 2 3  R 3 : "
                BasicCircuit = BasicCircuit & " 0  3  R 6  : "
                BasicCircuit = BasicCircuit & " 0 2 dcI  4  : "
                BasicCircuit = BasicCircuit & " 3  0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 9
                BasicCircuit = BasicCircuit & " 1  0  R 4 :"
                BasicCircuit = BasicCircuit & " 1 2   R  5 :"
                BasicCircuit = BasicCircuit & " 1 0  dcV 10 : "
                BasicCircuit = BasicCircuit & " 1 2 dcCccs  2  1 0 4  : "
                BasicCircuit = BasicCircuit & " 2  0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 10
                BasicCircuit = BasicCircuit & " 1  0  R 6 :"
                BasicCircuit = BasicCircuit & " 0 1 dcI 10    :"
                BasicCircuit = BasicCircuit & " 1 2  dcVcvs 2 2 0  : "
                BasicCircuit = BasicCircuit & " 2 0 R 2  : "
                BasicCircuit = BasicCircuit & " 2  0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 11
                BasicCircuit = BasicCircuit & " 1  0  dcV 12 :"
                BasicCircuit = BasicCircuit & " 2 1 R 6    :"
                BasicCircuit = BasicCircuit & " 0 2  R 12  : "
                BasicCircuit = BasicCircuit & " 2 3 R 3  : "
                BasicCircuit = BasicCircuit & " 0 3 dcI 2  : "
                BasicCircuit = BasicCircuit & " 4 3 R 2  : "
                BasicCircuit = BasicCircuit & " 4  0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 12
                BasicCircuit = BasicCircuit & " 1  0  dcV 9 :"
                BasicCircuit = BasicCircuit & " 2 1 R 2    :"
                BasicCircuit = BasicCircuit & " 2  3  R 1  : "
                BasicCircuit = BasicCircuit & " 2 4 R 4  : "
                BasicCircuit = BasicCircuit & " 3 0 dcVcvs 3  1  2   2 : "
                BasicCircuit = BasicCircuit & " 4  0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 13
                BasicCircuit = BasicCircuit & " 1  0  dcV 220 :"
                BasicCircuit = BasicCircuit & " 2 1 R 3000    :"
                BasicCircuit = BasicCircuit & " 0 2  R 1000  : "
                BasicCircuit = BasicCircuit & " 1 3 R 400  : "
                BasicCircuit = BasicCircuit & " 0 3 R 600  : "
                ' Cases 13 and 14 share one topology with different values, and both place the
                ' port between the two floating nodes 2 and 3.
                BasicCircuit = BasicCircuit & " 2  3  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 14
                BasicCircuit = BasicCircuit & " 1  0  dcV 16 :"
                BasicCircuit = BasicCircuit & " 2 1 R 60    :"
                BasicCircuit = BasicCircuit & " 0 2  R 40  : "
                BasicCircuit = BasicCircuit & " 1 3 R 20  : "
                BasicCircuit = BasicCircuit & " 0 3 R 30  : "
                BasicCircuit = BasicCircuit & " 2  3  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 15
                BasicCircuit = BasicCircuit & "1  0  dcV  120 :"
                BasicCircuit = BasicCircuit & " 1  2  R 12.5 :"
                BasicCircuit = BasicCircuit & " 1  3 R 10  : "
                BasicCircuit = BasicCircuit & " 2  0 R  15 :"
                BasicCircuit = BasicCircuit & " 3  0  R 20 : "
                BasicCircuit = BasicCircuit & " 3  2  R 5 : "
                BasicCircuit = BasicCircuit & " 1  0  R 30 : "
                BasicCircuit = BasicCircuit & " 1 0  Thevenin "
                RefGround = 0
                '==================================================================================
            Case 16
                ' Case 16 holds resistors and the port only. Nothing drives it in comThevenin's
                ' first pass, and the unit source of the second pass is its only excitation.
                BasicCircuit = BasicCircuit & " 1  2  R 13 :"
                BasicCircuit = BasicCircuit & " 2  3 R 24  : "
                BasicCircuit = BasicCircuit & " 2  4 R  10 :"
                BasicCircuit = BasicCircuit & " 3  0  R 30 : "
                BasicCircuit = BasicCircuit & " 4  0  R 50 : "
                BasicCircuit = BasicCircuit & " 3  4  R 20 : "
                BasicCircuit = BasicCircuit & " 1 0  Thevenin "
                RefGround = 0
        End Select

        Return BasicCircuit
    End Function

    ''' <summary>
    ''' Returns transistor sample Flag, from 1 to 18. An npn or pnp entry lists two labels, the
    ''' type, another node label and two more numbers. That third label is shared with other
    ''' entries; in case 9, for instance, 13 also appears in "13 0 R 3000". An unmatched Flag
    ''' returns an empty string.
    ''' </summary>
    Private Function npnCircuit(ByVal Flag As Integer) As String
        Dim BasicCircuit = ""

        Select Case Flag
            Case 1
                BasicCircuit = BasicCircuit & "1  0  dcV  4 :"
                BasicCircuit = BasicCircuit & " 1  2  R 20000 :"
                BasicCircuit = BasicCircuit & " 3  4 R 100 :"
                BasicCircuit = BasicCircuit & " 4 0   dcV 6 :"
                BasicCircuit = BasicCircuit & " 3  2  npn  0  0.7 50 "
                RefGround = 0
                '==================================================================================
            Case 2
                ' Case 2 has a resistor from node 5 to ground, and the transistor entry links to
                ' that node by naming 5 after its type.
                BasicCircuit = BasicCircuit & "1  0  dcV  5 :"
                BasicCircuit = BasicCircuit & " 1  2  R 10000 :"
                BasicCircuit = BasicCircuit & " 3  4 R 500 :"
                BasicCircuit = BasicCircuit & " 4 0   dcV 12 :"
                BasicCircuit = BasicCircuit & " 5 0  R 200 :"
                BasicCircuit = BasicCircuit & " 3  2  npn  5  0.7 100 "
                RefGround = 0
                '==================================================================================
            Case 3
                BasicCircuit = BasicCircuit & "1  0  dcV  2 :"
                BasicCircuit = BasicCircuit & " 1  2  R 100000 :"
                BasicCircuit = BasicCircuit & " 3  4 R 1000 :"
                BasicCircuit = BasicCircuit & " 4 0   dcV 16 :"
                BasicCircuit = BasicCircuit & " 2 0  R 200000 :"
                BasicCircuit = BasicCircuit & " 3  2  npn  0  0.7 150 "
                RefGround = 0
                '==================================================================================
            Case 4
                BasicCircuit = BasicCircuit & "1  0  dcV  1 :"
                BasicCircuit = BasicCircuit & " 1  2  R 30000 :"
                BasicCircuit = BasicCircuit & " 3  4 R 10000 :"
                BasicCircuit = BasicCircuit & " 4 0   dcV 20 :"
                BasicCircuit = BasicCircuit & " 3 0  R 10000 :"
                BasicCircuit = BasicCircuit & " 3  2  npn  0  0.7 80 "
                RefGround = 0
                '==================================================================================
            Case 5
                BasicCircuit = BasicCircuit & "1  0  dcV  4 :"
                BasicCircuit = BasicCircuit & " 4  2  R 4700 :"
                BasicCircuit = BasicCircuit & " 3  0 R 3300 :"
                BasicCircuit = BasicCircuit & "4  0  dcV  10 :"
                ' This entry sits after one that starts without a space; the ":" still separates
                ' the two entries.
                BasicCircuit = BasicCircuit & " 2 1  npn  3  0.7 100 "
                RefGround = 0
                '==================================================================================
            Case 6
                BasicCircuit = BasicCircuit & "1  0  dcV  5 :"
                BasicCircuit = BasicCircuit & "4  0  dcV  10 :"
                BasicCircuit = BasicCircuit & " 1  2  R 100000 :"
                BasicCircuit = BasicCircuit & " 3  4 R 2000 :"
                BasicCircuit = BasicCircuit & " 3 2  npn  0  0.7 100 "
                RefGround = 0
                '==================================================================================
            Case 7
                BasicCircuit = BasicCircuit & "1  0  dcV  15 :"
                BasicCircuit = BasicCircuit & " 1  2  R 5000 :"
                BasicCircuit = BasicCircuit & " 3  1 R 100000 :"
                BasicCircuit = BasicCircuit & " 3 0  R 50000 :"
                BasicCircuit = BasicCircuit & " 0 4  R 3000 :"
                BasicCircuit = BasicCircuit & " 2 3  npn  4  0.7 100 "
                RefGround = 0
                '==================================================================================
            Case 8
                BasicCircuit = BasicCircuit & "1  0  dcV  10 :"
                ' A negative source value is written with a leading minus inside the entry, as -10
                ' is here.
                BasicCircuit = BasicCircuit & "2  0  dcV  -10 :"
                BasicCircuit = BasicCircuit & " 1  3  R 2000 :"
                BasicCircuit = BasicCircuit & " 4 2  R 1000 :"
                BasicCircuit = BasicCircuit & " 4 0 pnp 3    0.7 100 "
                RefGround = 0
                '==================================================================================
            Case 9
                BasicCircuit = BasicCircuit & "1  0  dcV  15 :"
                BasicCircuit = BasicCircuit & " 1  2  R 100000 :"
                BasicCircuit = BasicCircuit & " 2 0  R 50000 :"
                ' From case 9 on, two-digit labels such as 11, 13, 21 and 23 are used. Labels are
                ' mapped to node indices through Label2NoNode, as comThevenin does, so they need
                ' not be contiguous.
                BasicCircuit = BasicCircuit & " 11  1  R 5000 :"
                BasicCircuit = BasicCircuit & " 13  0  R 3000 :"
                BasicCircuit = BasicCircuit & " 21  0  R 2700 :"
                BasicCircuit = BasicCircuit & " 23  1  R 2000 :"
                ' Two transistor entries may appear in one sample, an npn and a pnp here, sharing
                ' node 11.
                BasicCircuit = BasicCircuit & " 11 2  npn  13  0.7 100 : "
                BasicCircuit = BasicCircuit & " 21 11  pnp  23  0.7 100 "
                RefGround = 0
                '==================================================================================
            Case 10
                BasicCircuit = BasicCircuit & "1  0  dcV  24 :"
                BasicCircuit = BasicCircuit & " 12  0  R 27000 :"
                BasicCircuit = BasicCircuit & " 12 1  R 18000 :"
                BasicCircuit = BasicCircuit & " 11  1  R 5600 :"
                BasicCircuit = BasicCircuit & " 23  0  R 5600 :"
                ' A current source can sit on a transistor's third-named node, as dcI 0.001 from
                ' 13 to 0 does here.
                BasicCircuit = BasicCircuit & " 13  0  dcI 0.001 :"
                BasicCircuit = BasicCircuit & " 11 12  npn  13  0.7 100 : "
                BasicCircuit = BasicCircuit & " 1 13  npn  23  0.7 100 "
                RefGround = 0
                '==================================================================================
            Case 11
                BasicCircuit = BasicCircuit & "1  0  dcV  5 :"
                BasicCircuit = BasicCircuit & " 12  1  R 2700 :"
                BasicCircuit = BasicCircuit & " 12 13  R 7200 :"
                BasicCircuit = BasicCircuit & " 13  0  R 3000 :"
                BasicCircuit = BasicCircuit & "2  0  dcV  12 :"
                BasicCircuit = BasicCircuit & " 2  11  R 2 :"
                BasicCircuit = BasicCircuit & " 11 12  npn  13  0.7 25 : "
                BasicCircuit = BasicCircuit & " 11 13  npn  0  0.7 25 "
                RefGround = 0
                '==================================================================================
            Case 12
                BasicCircuit = BasicCircuit & "1  0  dcV  5 :"
                ' Case 12 holds only stacked dcV sources ending in one resistor to ground, with no
                ' transistor entry.
                BasicCircuit = BasicCircuit & " 2  1  dcV 7 :"
                BasicCircuit = BasicCircuit & " 3 2  dcV 30 :"
                BasicCircuit = BasicCircuit & " 4  3  dcV 30 :"
                BasicCircuit = BasicCircuit & " 5  4  dcV 30 :"
                BasicCircuit = BasicCircuit & " 5 0  R 40 "
                RefGround = 0
                '==================================================================================
            Case 13
                BasicCircuit = BasicCircuit & "1  0  R  22000 :"
                BasicCircuit = BasicCircuit & " 2  1  R 10000 :"
                BasicCircuit = BasicCircuit & " 2 0 dcV 10 :"
                BasicCircuit = BasicCircuit & " 2 3  R 1000 :"
                BasicCircuit = BasicCircuit & "4  0  R  2200 :"
                ' Unlike the cases above it, cases 13 through 18 never assign RefGround, so it
                ' keeps whatever value the last call that set it left behind.
                BasicCircuit = BasicCircuit & " 4 1  pnp  3  0.7 150  "
                '==================================================================================
            Case 14
                BasicCircuit = BasicCircuit & "1  0  dcV  10 :"
                BasicCircuit = BasicCircuit & " 2  0  dcV 10.7 :"
                BasicCircuit = BasicCircuit & " 1 3  R 10000 :"
                BasicCircuit = BasicCircuit & "3  0  R  40000 :"
                BasicCircuit = BasicCircuit & " 2 4  R 2000 :"
                BasicCircuit = BasicCircuit & "5  0  R  4000 :"
                BasicCircuit = BasicCircuit & " 5 3  pnp  4  0.7 95  "
                '==================================================================================
            Case 15
                BasicCircuit = BasicCircuit & "1  0  dcV  8 :"
                BasicCircuit = BasicCircuit & " 2  0  dcV 10.7 :"
                BasicCircuit = BasicCircuit & " 1 3  R 8000 :"
                BasicCircuit = BasicCircuit & " 2 4  R 2000 :"
                BasicCircuit = BasicCircuit & "5  0  R  4000 :"
                BasicCircuit = BasicCircuit & " 5 3  pnp  4  0.7 95  "
                '==================================================================================
            Case 16
                BasicCircuit = BasicCircuit & "1  0  dcV  12 :"
                BasicCircuit = BasicCircuit & " 3 1  R 30000 :"
                BasicCircuit = BasicCircuit & " 3 0  R 10000 :"
                BasicCircuit = BasicCircuit & " 1 4  R 1000 :"
                BasicCircuit = BasicCircuit & "5  0  R  500 :"
                BasicCircuit = BasicCircuit & " 4 3  npn  5  0.7 99  "
                '==================================================================================
            Case 17
                BasicCircuit = BasicCircuit & "1  0  dcV  10 :"
                BasicCircuit = BasicCircuit & " 1 2  R 4700 :"
                BasicCircuit = BasicCircuit & " 2 3  R 470000 :"
                ' Case 17 places the 470000 resistor and the npn entry on the same pair, 2 and 3,
                ' with 0 as the label after the type.
                BasicCircuit = BasicCircuit & " 2 3  npn  0  0.7 300  "
                '==================================================================================
            Case 18
                BasicCircuit = BasicCircuit & "1  0  dcV  10 :"
                BasicCircuit = BasicCircuit & " 3 0  R 10000 :"
                BasicCircuit = BasicCircuit & " 1 4  R 200 :"
                BasicCircuit = BasicCircuit & "5  0  R  100 :"
                BasicCircuit = BasicCircuit & " 5 3  pnp  4  0.7 20  "
                '==================================================================================
        End Select

        Return BasicCircuit
    End Function

    ''' <summary>
    ''' Finds the element named "Thevenin" in ele and fills its VthComplex32, ZthComplex32 and
    ''' CnComplex32 fields. It also fills PCComplex32 and PowerComplex32 when PZComplex32 is
    ''' nonzero. ele must already hold elements at indices 0 through NoElement, and the port's L1
    ''' and L2 labels must be known to Label2NoNode. Element names and source values are left
    ''' altered afterwards: the port stays named "acV" with value 1, and every independent source
    ''' other than the port holds 0.
    ''' </summary>
    Private Sub comThevenin()
        ' This index keeps its default 0 when no independent source exists, and element 0 is then
        ' used for the frequency copy and the dc test.
        Dim NoElementV As Integer
        Dim tNo As Integer
        Dim Found As Boolean = False
        ' This value is only printed; it is not stored on the element.
        Dim MaxPower As Double

        ' Every element's name and value are copied into NameBack and ValueBack before any of them
        ' is changed.
        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next

        ' Only the first independent source in ele counts. When ac and dc sources are mixed,
        ' whichever comes first decides the Omega and the dc doubling used below.
        For i = 0 To NoElement
            If (ele(i).Name = "acV" Or ele(i).Name = "acI" Or ele(i).Name = "dcV" Or ele(i).Name = "dcI") Then
                NoElementV = i
                Exit For
            End If
        Next

        ' Only the first Thevenin entry is used. Without one the method returns here, after the
        ' backups, having changed nothing else.
        For i = 0 To NoElement
            If (ele(i).Name = "Thevenin") Then
                tNo = i
                Found = True
                Exit For
            End If
        Next
        If Not Found Then Exit Sub

        '==================================================

        Debug.Print("================ Call NodeAnalysis for Thevenin with soure  V " & NoElementV & "  Tno= " & tNo)
        ele(tNo).NameBack = ele(tNo).Name
        ' A current source of value 0 draws nothing at the port, so the node voltages from this
        ' pass are the open-circuit values across it.
        ele(tNo).Name = "acI"
        ele(tNo).Phase = 0
        ' Both passes share this frequency because the port keeps the Omega it gets here into the
        ' second solve.
        ele(tNo).Omega = ele(NoElementV).Omega
        ele(tNo).Value = 0
        ' SourceName is set to "acV" for this pass and again for the second one, even when every
        ' source in the circuit is dc.
        SourceName = "acV"
        Omega = ele(tNo).Omega
        ' The overload receives the first source's index for this pass. After it returns, Node
        ' holds the voltages read on the next line.
        comThevenin(NoElementV)
        ' Vth is the voltage at the port's L1 node minus that at its L2 node, each label first
        ' mapped to a node index by Label2NoNode.
        ele(tNo).VthComplex32 = Node(Label2NoNode(ele(tNo).L1)).VComplex32 - Node(Label2NoNode(ele(tNo).L2)).VComplex32
        Debug.Print("Thevenin's Voltage= " & ele(tNo).VthComplex32.ToString)
        Debug.Print("=========================================== ")


        '======= Call NodeA  Now ===================================
        Debug.Print("================ Call NodeAnalysis for Thevenin R ")
        ' Zeroes every independent source, ac or dc, while dependent sources keep their values, so
        ' their effect still shows up in Zth. ValueBack is written again here; the port is named
        ' "acI" with value 0 at this point, so its earlier backup is replaced by 0.
        For i = 0 To NoElement
            If (ele(i).Name = "dcI") Then
                ele(i).ValueBack = ele(i).Value
                ele(i).Value = 0
            End If
            If (ele(i).Name = "dcV") Then
                ele(i).ValueBack = ele(i).Value
                ele(i).Value = 0
            End If
            If (ele(i).Name = "acI") Then
                ele(i).ValueBack = ele(i).Value
                ele(i).Value = 0
            End If
            If (ele(i).Name = "acV") Then
                ele(i).ValueBack = ele(i).Value
                ele(i).Value = 0
            End If
        Next
        ' The port becomes a unit test source, keeping the source's frequency from the first solve.
        ' Because every independent source is now 0, this is the only thing driving the circuit,
        ' and the port current alone gives Zth.
        ele(tNo).Name = "acV"
        ele(tNo).Value = 1
        ele(tNo).Phase = 0

        SourceName = "acV"
        Omega = ele(tNo).Omega

        ' The second pass is indexed by the port itself, which is now the only excitation.
        comThevenin(tNo)


        ' With 1 applied, ValueComplex32 over CComplex32 is port voltage over port current. For
        ' example, a port current of 0.25 gives Zth = 4.
        ele(tNo).ZthComplex32 = ele(tNo).ValueComplex32 / ele(tNo).CComplex32
        ' The Norton current is Vth over Zth; with Vth = 12 and Zth = 4 it is 3.
        ele(tNo).CnComplex32 = ele(tNo).VthComplex32 / ele(tNo).ZthComplex32

        Debug.Print(RecAndPolar("Thevenin's Voltage : ", ele(tNo).VthComplex32))
        Debug.Print(RecAndPolar("Thevenin's Resistor : ", ele(tNo).ZthComplex32))
        Debug.Print(RecAndPolar("Norton's Current : ", ele(tNo).CnComplex32))

        ' Maximum available power is |Vth| squared over 8 times the real part of Zth, which treats
        ' Vth as a peak amplitude. With |Vth| = 12 and Re Zth = 4 this is 144 / 8 / 4 = 4.5. A Zth
        ' with zero real part makes this Double division give infinity or NaN, not an exception.
        MaxPower = (ele(tNo).VthComplex32.Magnitude ^ 2) / 8 / ele(tNo).ZthComplex32.Real
        ' A dc source's value is no peak amplitude, so the halving is undone for it.
        Dim dcSource As Boolean = ele(NoElementV).Name = "dcV" Or ele(NoElementV).Name = "dcI"
        ' In the example above, a dc source doubles 4.5 to 9, which equals 144 / (4 · 4).
        If dcSource Then MaxPower *= 2

        Debug.Print("MaxPower= " & NModify(MaxPower))

        ' PZComplex32 is the load placed on the port. The load figures are computed only when it
        ' is nonzero; otherwise PCComplex32 and PowerComplex32 are left as they were.
        If ele(tNo).PZComplex32 <> 0 Then
            ' The load current is Vth over Zth + PZ. For example, with Vth = 12, Zth = 4 and PZ =
            ' 4, the result is 12 / 8 = 1.5.
            ele(tNo).PCComplex32 = ele(tNo).VthComplex32 / (ele(tNo).ZthComplex32 + ele(tNo).PZComplex32)
            ' Power is the current times its conjugate times PZ, over 2. Continuing the example,
            ' 1.5 · 1.5 · 4 / 2 = 4.5, doubled to 9 for dc, which matches MaxPower because PZ
            ' equals Zth there. A complex PZ leaves the reactive part in the imaginary component.
            ele(tNo).PowerComplex32 = ele(tNo).PCComplex32 * ele(tNo).PCComplex32.Conjugate * ele(tNo).PZComplex32 / 2
            ' This uses the same dcSource flag as MaxPower, so both power figures always use the
            ' same ac or dc convention.
            If dcSource Then ele(tNo).PowerComplex32 *= 2

            Debug.Print("Resistor - Current - Power )")
            Debug.Print(ele(tNo).PZComplex32.ToString & "    " & ele(tNo).PCComplex32.ToString & "    " & ele(tNo).PowerComplex32.ToString)

        End If


    End Sub

End Class
