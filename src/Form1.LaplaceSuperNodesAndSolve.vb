' Builds the Laplace-domain nodal equations for voltage-source supernodes and ideal op-amps, then
' solves a system of NDPolynomial entries. The supernode pass walks the element list in index
' order. It merges the current rows of nodes joined by a voltage-type source through
' LaplaceFillAbWithCurrent, then writes the source's voltage constraint into the row that was
' freed. Its helper picks that row by looking at the SuperRow of earlier elements. The op-amp pass
' writes KCL rows for the inputs and a virtual-short row at the output. All of these share state
' through ele, Node, LsA, Lsb, cA and cb, and LaplaceSolve then solves by inverting the matrix.
Imports System.IO.Ports
Imports MathNet.Numerics.LinearAlgebra.Complex32

Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.Interpolation
Imports MathNet.Numerics.Integration
Imports MathNet.Numerics.Statistics
Imports MathNet.Numerics.Distributions
Imports MathNet.Numerics.RootFinding
Imports MathNet.Numerics.Optimization
Imports MathNet.Numerics.Random

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'tranisent
    'phasor
    'laplace
#Region "Laplace"

#Region "Laplace Fill A b"
    ''' <summary>
    ''' Each voltage-type supernode element (acV, sV, Vcvs, Ccvs) adds one constraint row. Its
    ''' nodes' current equations are merged into the element's SuperRow, and the row of the node
    ''' folded in is reused for the voltage equation, so the matrix stays square. Elements are
    ''' handled in index order, which the helper relies on when it looks back.
    ''' </summary>
    Private Sub LaplaceFillAandbFromSuperNode()
        ' Set by the helper only when this element shares a node with an earlier supernode
        ' element; it is the node not yet in that supernode.
        Dim SuperRowWritten As Int32
        ' Reset on each call and passed ByRef to the helper, so only the first supernode element
        ' takes the new-supernode path unconditionally.
        Dim BeginFlag As Boolean = False
        Dim i As Int32

        For i = 0 To NoElement
            If ele(i).Used = False Then Continue For
            If ele(i).SuperNode = False Then Continue For
            Debug.Print("NoElement= " & NoElement)
            With ele(i)
                If .Name = "acV" Or .Name = "Vcvs" Or _
                    .Name = "Ccvs" Or .Name = "sV" Then
                    'step 1.  check how many newtork this address is in
                    Dim SuperRow As Int32
                    ' True means a new supernode rooted at CNo1: both nodes' currents go to row
                    ' CNo1, and row CNo2 holds the constraint. False means the element joins an
                    ' earlier supernode's row, and only its unshared node is merged, freeing that
                    ' node's row.
                    If LaplaceFillAandbFromSuperNodeDetect(i, BeginFlag, SuperRowWritten) = True Then
                        'the first node where the voltage is fill out

                        LaplaceFillAbWithCurrent(.SuperRow, .CNo1)
                        LaplaceFillAbWithCurrent(.SuperRow, .CNo2)
                        SuperRow = .CNo2
                    Else
                        LaplaceFillAbWithCurrent(.SuperRow, SuperRowWritten)
                        SuperRow = SuperRowWritten
                    End If

                    'step 2 : fill out the element
                    Select Case .Name
                        Case "acV"
                            ' acV is written into the complex cA/cb system, not LsA/Lsb, as
                            ' V(CNo1) - V(CNo2) = value.
                            cA(SuperRow, .CNo1) = 1 : cA(SuperRow, .CNo2) = -1
                            cb(SuperRow) = .ValueComplex32
                        Case "sV"
                            LsA(SuperRow, .CNo1) = LaplaceV2Ls(1)
                            LsA(SuperRow, .CNo2) = LaplaceV2Ls(-1)
                            Lsb(SuperRow) = .ValueLs
                        ' The row reads V1 - V2 - gain*(Vc1 - Vc2) = 0. LaplaceFillAb also
                        ' receives each controlling node's VLs along with its coefficient.
                        Case "Vcvs"
                            LsA(SuperRow, .CNo1) = LaplaceV2Ls(1)
                            LsA(SuperRow, .CNo2) = LaplaceV2Ls(-1)
                            Lsb(SuperRow) = LaplaceV2Ls(0)
                            LaplaceFillAb(SuperRow, .VcvsCNo1, -.ValueLs, Node(CNo2NoNode(.VcvsCNo1)).VLs)
                            LaplaceFillAb(SuperRow, .VcvsCNo2, .ValueLs, Node(CNo2NoNode(.VcvsCNo2)).VLs)
                        ' Same as Vcvs, but the gain on the controlling pair is ValueLs/depZLs;
                        ' for example, ValueLs 10 and depZLs 5 give coefficients -2 and +2.
                        Case "Ccvs"
                            LsA(SuperRow, .CNo1) = LaplaceV2Ls(1)
                            LsA(SuperRow, .CNo2) = LaplaceV2Ls(-1)
                            Lsb(SuperRow) = LaplaceV2Ls(0)
                            LaplaceFillAb(SuperRow, .CcvsCNo1, -.ValueLs / .depZLs, Node(CNo2NoNode(.CcvsCNo1)).VLs)
                            LaplaceFillAb(SuperRow, .CcvsCNo2, .ValueLs / .depZLs, Node(CNo2NoNode(.CcvsCNo2)).VLs)
                    End Select
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Sets ele(iEle).SuperRow and reports whether the element starts a supernode. Earlier
    ''' supernode elements are checked in index order, and the first that shares either node wins. A
    ''' shared CNo1 makes CNo2 the node to merge (col), and a shared CNo2 makes it CNo1. Example:
    ''' element 3 spans nodes 2-4 and element 1 spans 4-5 with SuperRow 4; the CNo2 check matches,
    ''' so SuperRow becomes 4 and col becomes 2.
    ''' </summary>
    Private Function LaplaceFillAandbFromSuperNodeDetect(ByVal iEle As Int32, ByRef BeginFlag As Boolean, ByRef col As Int32) As Boolean
        'iEle is working on the supernode element
        'first  searching in the written list see whether the same node is written
        'if not, return true as the node not repfix to the Cno1
        Dim i As Int32

        ' The first supernode element has nothing earlier to join.
        If BeginFlag = False Then
            BeginFlag = True
            ele(iEle).SuperRow = ele(iEle).CNo1
            Return True 'fill in the nodes Cno1 and Cno2

        End If



        ' Earlier elements are tested on SuperNode alone, so their SuperRow must already have been
        ' set by this helper during the same pass.
        For i = 0 To iEle - 1
            If ele(i).SuperNode = True Then
                If ele(i).CNo1 = ele(iEle).CNo1 Or ele(i).CNo2 = ele(iEle).CNo1 Then
                    ele(iEle).SuperRow = ele(i).SuperRow
                    col = ele(iEle).CNo2
                    Return False 'fill in the node  Cno2
                End If
                If ele(i).CNo1 = ele(iEle).CNo2 Or ele(i).CNo2 = ele(iEle).CNo2 Then
                    ele(iEle).SuperRow = ele(i).SuperRow
                    col = ele(iEle).CNo1
                    Return False 'fill in the node  Cno1
                End If
            End If
        Next

        ' No shared node was found, so the element starts its own supernode at CNo1.
        ele(iEle).SuperRow = ele(iEle).CNo1
        Return True 'fill in the nodes Cno1 and Cno2
    End Function
#End Region
#Region "OpAmp"
    'This function must scan and write the A matrix one by one
    'unlike other function letting an element to decide how to change the matrix
    Private Sub LaplaceFillAandbFromOpAmp()
        ' For each OpAmp, KCL is written at the inputs with zero input current. The condition Vp =
        ' Vn is then written into the output node's row, because the output current is unknown and
        ' gives no KCL equation there.
        For i As Int32 = 0 To NoElement
            With ele(i)
                If .Name <> "OpAmp" Then Continue For
                ' Column numbers p, n and o index LsA/Lsb, while pn and nn index Node for stored
                ' voltages.
                Dim p As Int32 = Label2CNo(.pLabel)
                Dim n As Int32 = Label2CNo(.nLabel)
                Dim o As Int32 = Label2CNo(.oLabel)
                Dim pn As Int32 = Label2NoNode(.pLabel)
                Dim nn As Int32 = Label2NoNode(.nLabel)
                Dim j As Int32
                'fill the n row
                'if node n is connect to a VCVS of last element the V already refers to the VLs
                'but when node n connect to a resistor which does not have VLs so we have to
                'fill in the current caontribution.
                For j = 0 To NoElement
                    ' If another element's output drives the n input, KCL for node n is skipped
                    ' here.
                    If ((j <> i) And (.nLabel = ele(j).oLabel)) Then
                        GoTo EndIf1
                    End If
                Next j

                ' KCL is written only when node n's voltage is not already known and n is not the
                ' output node.
                If Node(nn).VLs.EqualEmpty And n <> o Then
                    For j = 0 To NoElement
                        ' For an element whose L1 is this node, an sI is subtracted from b. R, L
                        ' and C add the admittance 1/ValueLs on the diagonal and minus that toward
                        ' their other node. For an L2 match, the sI sign flips. Example: ValueLs
                        ' 1000 from n to node 3 gives +0.001 at (n,n) and -0.001 toward column 3.
                        If ((j <> i) And (.nLabel = ele(j).L1)) Then
                            If ele(j).Name = "sI" Then
                                Lsb(n) = Lsb(n) - ele(j).ValueLs
                            End If
                            If ele(j).Name = "R" Or ele(j).Name = "L" Or ele(j).Name = "C" Then
                                LsA(n, n) = LsA(n, n) + 1 / ele(j).ValueLs
                                LaplaceFillAb(n, ele(j).CNo2, -1 / ele(j).ValueLs, Node(CNo2NoNode(ele(j).CNo2)).VLs)
                            End If

                        End If
                        If ((j <> i) And (.nLabel = ele(j).L2)) Then
                            If ele(j).Name = "sI" Then
                                Lsb(n) = Lsb(n) + ele(j).ValueLs
                            End If
                            If ele(j).Name = "R" Or ele(j).Name = "L" Or ele(j).Name = "C" Then
                                LsA(n, n) = LsA(n, n) + 1 / ele(j).ValueLs
                                LaplaceFillAb(n, ele(j).CNo1, -1 / ele(j).ValueLs, Node(CNo2NoNode(ele(j).CNo1)).VLs)
                            End If

                        End If

                    Next j
                End If
EndIf1:

                'fill the p row
                For j = 0 To NoElement
                    ' The same skip and fill rules as the n row, applied to the p input.
                    If ((j <> i) And (.pLabel = ele(j).oLabel)) Then
                        GoTo EndIf2
                    End If
                Next j

                If Node(pn).VLs.EqualEmpty And p <> o Then
                    For j = 0 To NoElement
                        If ((j <> i) And (.pLabel = ele(j).L1)) Then
                            If ele(j).Name = "sI" Then
                                Lsb(p) = Lsb(p) - ele(j).ValueLs
                            End If
                            If ele(j).Name = "R" Or ele(j).Name = "L" Or ele(j).Name = "C" Then
                                LsA(p, p) = LsA(p, p) + 1 / ele(j).ValueLs
                                LaplaceFillAb(p, ele(j).CNo2, -1 / ele(j).ValueLs, Node(CNo2NoNode(ele(j).CNo2)).VLs)
                            End If

                        End If
                        If ((j <> i) And (.pLabel = ele(j).L2)) Then
                            If ele(j).Name = "sI" Then
                                Lsb(p) = Lsb(p) + ele(j).ValueLs
                            End If
                            If ele(j).Name = "R" Or ele(j).Name = "L" Or ele(j).Name = "C" Then
                                LsA(p, p) = LsA(p, p) + 1 / ele(j).ValueLs
                                LaplaceFillAb(p, ele(j).CNo1, -1 / ele(j).ValueLs, Node(CNo2NoNode(ele(j).CNo1)).VLs)
                            End If

                        End If

                    Next j
                End If


EndIf2:
                'fill the opamp output row
                If Not (Node(nn).VLs.EqualEmpty) And Node(pn).VLs.EqualEmpty Then
                    ' Node n is known and p is not, so row o becomes Vp = V(n). When both inputs
                    ' are known, none of the three cases apply and row o is left untouched.
                    LsA(o, p) = LaplaceV2Ls(1)
                    Lsb(o) = Node(nn).VLs
                End If

                ' Node p is known and n is not, so row o becomes Vn = V(p).
                If Node(nn).VLs.EqualEmpty And Not (Node(pn).VLs.EqualEmpty) Then
                    LsA(o, n) = LaplaceV2Ls(1)
                    Lsb(o) = Node(pn).VLs
                End If
                ' Both inputs are unknown, so row o becomes Vp - Vn = 0.
                If Node(nn).VLs.EqualEmpty And Node(pn).VLs.EqualEmpty Then
                    LsA(o, p) = LaplaceV2Ls(1)
                    LsA(o, n) = LaplaceV2Ls(-1)
                    Lsb(o) = LaplaceV2Ls(0)
                End If
            End With

        Next i
    End Sub

#End Region

    ''' <summary>
    ''' Solves a·x = b by explicit inversion, x = a⁻¹·b, then simplifies each entry. Entries of x
    ''' are assigned by index, so the caller must size x to the matrix order.
    ''' </summary>
    Private Sub LaplaceSolve(ByVal a(,) As NDPolynomial, ByVal b() As NDPolynomial, ByRef x() As NDPolynomial)
        NDPVectorSimple(b)
        NDPMatrixSimple(a)
        PrintNDPMatrix("A matrix ", a)
        PrintNDPVector("b vector ", b)
        ' This assumes a square matrix and gives the highest index, not the rank: a 3×3 matrix has
        ' Length 9, so nrankA is 2.
        Dim nrankA As Double = Math.Sqrt(a.Length) - 1


        Debug.Print("xxxx len= " & nrankA)
        ' A 1×1 system is solved by one division, skipping InverseA.
        If nrankA = 0 Then
            x(0) = b(0) / a(0, 0)
            Exit Sub
        End If
        'if the Ns vector is zero vector then we need not to do the calculation as x=0
        Dim i As Double, j, k As Int32
        ' Jumps to the inversion at the first nonzero b entry. If there is none, every x entry
        ' gets NDPolynomial(0,"1","1") and the inversion is skipped.
        For j = 0 To nrankA
            If Not (b(j).EqualZero = True) Then
                GoTo ContinueCalInverse
            End If
        Next
        For k = 0 To nrankA
            x(k) = New NDPolynomial(0, "1", "1")
        Next
        Exit Sub


ContinueCalInverse:
        Dim IA(,) As NDPolynomial
        ReDim IA(nrankA, nrankA)
        'invert  the a matrix
        InverseA(a, IA)
        PrintNDPMatrix("IA matrix ", IA)

        Dim xa(,) As NDPolynomial
        ReDim xa(nrankA, nrankA)

        'multiple  A-1 & b  => get x
        NDPMbyV(IA, b, x)
        PrintNDPVector("x vector ", x)

        'do simplify
        For i = 0 To nrankA
            ' Entries are simplified again after the multiplication, since the inputs were only
            ' simplified before inversion.
            x(i).Simple()
        Next i

        PrintNDPVector("x vector ", x)
    End Sub

    ''' <summary>
    ''' Maps a source's text to its Laplace form. A "C" prefix makes the rest a numerator over "1",
    ''' and an "L" prefix puts it over "1,0". The fixed strings match standard transforms; for
    ''' example, 75exp(-2t)u(t) gives "75" over "1,2", which is 75/(s+2), so the denominator lists
    ''' coefficients from the highest power of s. Any unmatched text returns NDPolynomial(0).
    ''' </summary>
    Private Function LaplaceSource(ByVal s As String) As NDPolynomial

        Dim tLs As String

        Dim cM As New NDPolynomial(0)

        If Mid(s, 1, 1) = "C" Then 'coeffiecent
            tLs = Mid(s, 2, Len(s) - 1)
            cM = New NDPolynomial(1, tLs, "1")
        End If

        If Mid(s, 1, 1) = "L" Then 'coeffiecent
            tLs = Mid(s, 2, Len(s) - 1)
            cM = New NDPolynomial(1, tLs, "1,0")
        End If
        'basic
        If s = "2delta(t)" Then cM = New NDPolynomial(1, "2", "1")
        If s = "10exp(-t)u(t)" Then cM = New NDPolynomial(1, "10", "1,1")
        If s = "u(t)" Then cM = New NDPolynomial(1, "1", "1,0")
        If s = "10u(t)" Then cM = New NDPolynomial(1, "10", "1,0")
        If s = "30u(t)" Then cM = New NDPolynomial(1, "30", "1,0")
        If s = "75exp(-2t)u(t)" Then cM = New NDPolynomial(1, "75", "1,2")
        Return cM
    End Function
    ''' <summary>
    ''' Returns a fresh NDPolynomial(0) for any input, since s is never read.
    ''' </summary>
    Private Function LaplaceZ(ByVal s As String) As NDPolynomial
        Dim fLs() As String
        Dim tLs As String
        Dim st As Int32

        Dim cM As New NDPolynomial(0)

        Return cM
    End Function


#End Region
End Class
