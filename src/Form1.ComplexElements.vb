Imports System
Imports System.Numerics
Imports System.Diagnostics
Imports System.Math
Imports System.Threading.Thread
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.LinearAlgebra.Generic
Imports MathNet.Numerics.LinearAlgebra.Single
Imports MathNet.Numerics.LinearAlgebra.Complex
Imports MathNet.Numerics

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    
    Private Sub comInitialNodeAndElement()
        'it will handle all Nodes cases

        'Initialize all nodes
        Dim count As Integer = 0
        ' Resets Node(0) through Node(100), 101 entries; nodes above index 100 keep whatever they
        ' held.
        Do
            Node(count).connectionNo = 0
            Node(count).VComplex32 = Empty
            Node(count).SuperNode = False
            Node(count).UnderNode = False
            Node(count).npnNode = False
            Node(count).pnpNode = False
            Node(count).OpAmpNode = False
            Node(count).SameCcno = False
            count = count + 1

        Loop Until count > 100
        For ii = 0 To NoElement
            ele(ii).SuperNode = False
        Next ii
        ' NoNode is the highest used index, so 0 means one node. Node(0) is seeded with the first
        ' element's L1, which then matches at j=0 and gets its first connection.
        NoNode = 0
        Node(0).Label = ele(0).L1
        For i = 0 To NoElement
            For j = 0 To NoNode
                ' Each terminal adds one connection to an existing node, and the jump skips
                ' creating a new one. An unseen label becomes a new node with one connection.
                If ele(i).L1 = Node(j).Label Then
                    Node(j).connectionNo += 1
                    GoTo L1
                End If
            Next
            NoNode = NoNode + 1
            Node(NoNode).Label = ele(i).L1
            Node(NoNode).connectionNo = 1
L1:
            For j = 0 To NoNode
                If ele(i).L2 = Node(j).Label Then
                    Node(j).connectionNo += 1
                    GoTo L2
                End If
            Next
            NoNode = NoNode + 1
            Node(NoNode).Label = ele(i).L2
            Node(NoNode).connectionNo = 1
L2:
            ' The third terminal of npn, pnp and OpAmp, held in Value, only counts if its label is
            ' already a node; it adds no node here.
            If ele(i).Name = "npn" Or ele(i).Name = "pnp" Or ele(i).Name = "OpAmp" Then
                For j = 0 To NoNode
                    If ele(i).Value = Node(j).Label Then
                        Node(j).connectionNo += 1
                        GoTo L3
                    End If
                Next
            End If
L3:
        Next i


        ' Runs after the reset and the count, and before the numbering below reads VComplex32.
        comCheckNodeVoltageAndAttribute()

        'Assign the connect number to each node including super node
        'Set Cno for each node                ----ccc1
        CalNo = -1
        Dim NoReferenceNode As Integer = -1
        ' Ground gets -1, unknown nodes get 0..CalNo, and nodes with a known voltage get -2, -3,
        ' ... So CalNo+1 is the number of unknowns, and any negative CNo is not a matrix row.
        ' Example: ground, a, b known, c gives -1, 0, -2, 1 and CalNo 1.
        For j = 0 To NoNode
            If Node(j).Label = RefGround Then
                Node(j).CNo = -1
            ElseIf Node(j).VComplex32 = Empty Then 'no input voltage
                CalNo = CalNo + 1
                Node(j).CNo = CalNo
            Else
                NoReferenceNode = NoReferenceNode - 1
                Node(j).CNo = NoReferenceNode
            End If
        Next

        Debug.Print("=====  Information for Nodes  ====== ")
        Debug.Print("No  L  Cno  Voltage              Super  Under  npn  pnp OpAmp Connection")

        For k = 0 To NoNode
            Debug.Print(k & "   " & Node(k).Label & "   " & Node(k).CNo & "   " & Node(k).VComplex32.ToString & "      " & Node(k).SuperNode _
            & "   " & Node(k).UnderNode & "   " & Node(k).npnNode & "  " & Node(k).pnpNode & "  " & Node(k).OpAmpNode & "   " & Node(k).connectionNo)
        Next
        'Set CNo for each element

        Debug.Print("===== Information for Elements ===== ")
        For i = 0 To NoElement
            ' A label that matches no node leaves that CNo as it was before this call. Controlled
            ' sources also map their controlling labels.
            For jjj = 0 To NoNode
                If ele(i).L1 = Node(jjj).Label Then
                    ele(i).CNo1 = Node(jjj).CNo
                End If
                If ele(i).L2 = Node(jjj).Label Then
                    ele(i).CNo2 = Node(jjj).CNo
                End If
                Select Case ele(i).Name
                    Case "Cccs"
                        If ele(i).CccsLabel1 = Node(jjj).Label Then
                            ele(i).CccsCNo1 = Node(jjj).CNo
                        End If
                        If ele(i).CccsLabel2 = Node(jjj).Label Then
                            ele(i).CccsCNo2 = Node(jjj).CNo
                        End If
                    Case "Vccs"
                        If ele(i).VccsLabel1 = Node(jjj).Label Then
                            ele(i).VccsCNo1 = Node(jjj).CNo
                        End If
                        If ele(i).VccsLabel2 = Node(jjj).Label Then
                            ele(i).VccsCNo2 = Node(jjj).CNo
                        End If
                    Case "Vcvs"
                        If ele(i).VcvsLabel1 = Node(jjj).Label Then
                            ele(i).VcvsCNo1 = Node(jjj).CNo
                        End If
                        If ele(i).VcvsLabel2 = Node(jjj).Label Then
                            ele(i).VcvsCNo2 = Node(jjj).CNo
                        End If
                    Case "Ccvs"
                        If ele(i).CcvsLabel1 = Node(jjj).Label Then
                            ele(i).CcvsCNo1 = Node(jjj).CNo
                        End If
                        If ele(i).CcvsLabel2 = Node(jjj).Label Then
                            ele(i).CcvsCNo2 = Node(jjj).CNo
                        End If
                End Select
            Next
        Next

        Debug.Print("CalNo= " & CalNo & "   NoNode= " & NoNode & "   NoElement= " & NoElement)
        Debug.Print("---- MatrixA  and Vector b   ----")
    End Sub

    ''' <summary>
    ''' Sets ground to 0 V and every node that an acV, pV or dcV ties to a known node, then flags
    ''' the super, under and op-amp nodes whose rows the fill routines write.
    ''' </summary>
    Private Sub comCheckNodeVoltageAndAttribute()
        Dim i, k, No1, No2, NoV As Integer
        Node(Label2NoNode(RefGround)).VComplex32 = com2Complex(0.0, 0.0)
        NoV = 0
        For k = 0 To NoElement
            If ele(k).Name = "acV" Or ele(k).Name = "pV" Or ele(k).Name = "dcV" Then NoV += 1
        Next
        ' Each pass fixes only the nodes one source away from a known node, so NoV + 1 passes
        ' reach the far end of any chain of sources. A known node is never overwritten.
        For i = 0 To NoV
            For k = 0 To NoElement
                If ele(k).Name = "acV" Or ele(k).Name = "pV" Or ele(k).Name = "dcV" Then
                    No1 = Label2NoNode(ele(k).L1)
                    No2 = Label2NoNode(ele(k).L2)
                    If Node(No1).VComplex32 <> Empty And Node(No2).VComplex32 = Empty Then _
                        Node(No2).VComplex32 = Node(No1).VComplex32 - ele(k).ValueComplex32
                    If Node(No2).VComplex32 <> Empty And Node(No1).VComplex32 = Empty Then _
                        Node(No1).VComplex32 = Node(No2).VComplex32 + ele(k).ValueComplex32
                End If
            Next
        Next

        For k = 0 To NoElement
            Select Case ele(k).Name
                Case "OpAmp"
                    Node(Label2NoNode(ele(k).pLabel)).OpAmpNode = True
                    Node(Label2NoNode(ele(k).nLabel)).OpAmpNode = True
                    Node(Label2NoNode(ele(k).oLabel)).OpAmpNode = True
                Case "acV", "pV", "dcV", "Vcvs", "Ccvs"
                    No1 = Label2NoNode(ele(k).L1)
                    No2 = Label2NoNode(ele(k).L2)
                    If Node(No1).VComplex32 = Empty And Node(No2).VComplex32 = Empty Then
                        ele(k).SuperNode = True
                        Node(No1).SuperNode = True
                        Node(No2).SuperNode = True
                    End If
                    ' A dependent source with one end known makes the other end an under node,
                    ' whose row is the source's constraint.
                    If ele(k).Name = "Vcvs" Or ele(k).Name = "Ccvs" Then
                        If Node(No2).VComplex32 <> Empty And Node(No1).VComplex32 = Empty Then Node(No1).UnderNode = True
                        If Node(No1).VComplex32 <> Empty And Node(No2).VComplex32 = Empty Then Node(No2).UnderNode = True
                    End If
            End Select
        Next
    End Sub

    Private Sub CheckNode2EleL2()
        'To check L2 signs
        ' L2+  B  +  ======> L2+=-L2- 
        ' L2+  B  +  ======> L2+=-L2-
        ' L2-  B  -  
        'all nodes  multiIn=0
        For ii = 0 To PlotNodeNo
            Node(ii).MultiIn = 0
        Next ii
        ' Counts how many B elements end with L2 on each plot node; the count is kept in Node at
        ' the PlotNode position. ToUpper lets "b" match too.
        For i = 0 To NoElement
            For jj = 0 To PlotNodeNo
                If ele(i).L2 = PlotNode(jj).Label And ele(i).Name.ToUpper = "B" Then
                    Node(jj).MultiIn += 1
                End If
            Next
        Next i

        For i = 0 To NoElement
            For jjj = 0 To PlotNodeNo
                If ele(i).L2 = PlotNode(jjj).Label And ele(i).Name.ToUpper = "B" Then
                    Debug.Print("i==  " & i & "   jjj= " & jjj & "   node(j).multinIn==  " & Node(jjj).MultiIn)
                    ' Every B that shares its L2 node with another B gets L2Sign True; for
                    ' example, two B ending at one node both get it. L2Sign is never set back to
                    ' False here.
                    If Node(jjj).MultiIn > 1 Then
                        ele(i).L2Sign = True
                    End If
                End If
            Next
        Next
        FlagBlockL2 = True
    End Sub
    Private Sub comRLC2complex()
        '// convert R, L, C into  ---Complex
        For i = 0 To NoElement
            Select Case ele(i).Name
                Case "acV"
                    Omega = ele(i).Omega
                    ele(i).ValueComplex32 = com2Complex(ele(i).Value * Cos(ele(i).Phase * deg2pi), ele(i).Value * Sin(ele(i).Phase * deg2pi))
                Case "acI"
                    Omega = ele(i).Omega
                    ele(i).ValueComplex32 = com2Complex(ele(i).Value * Cos(ele(i).Phase * deg2pi), ele(i).Value * Sin(ele(i).Phase * deg2pi))
                    Debug.Print("Omega= " & Omega)

            End Select
        Next

        For i = 0 To NoElement
            Select Case ele(i).Name
                Case "R"
                    ele(i).ValueComplex32 = com2Complex(ele(i).Value, 0.0)
                Case "L"
                    ' Example: L = 0.01 and Omega = 1000 give 0 + 10j.
                    ele(i).ValueComplex32 = com2Complex(0.0, ele(i).Value * Omega)
                Case "C"
                    ' Needs nonzero Value and Omega. Example: C = 1e-6 and Omega = 1000 give 0 -
                    ' 1000j.
                    ele(i).ValueComplex32 = com2Complex(0.0, -(1 / ele(i).Value) / Omega)
                Case "Vcvs", "Vccs"
                    ' The gain is stored as a real value; for Cccs/Ccvs, depZ is the impedance of
                    ' the controlling branch.
                    ele(i).ValueComplex32 = com2Complex(ele(i).Value, 0.0) 'for  controlled current source
                Case "Cccs", "Ccvs"
                    ele(i).ValueComplex32 = com2Complex(ele(i).Value, 0.0)
                    Select Case ele(i).depName                  'g is R, L, C the dep branch
                        Case "R"
                            ele(i).depZ = com2Complex(ele(i).depValue, 0.0)
                        Case "L"
                            ele(i).depZ = com2Complex(0.0, ele(i).depValue * Omega)
                        Case "C"
                            ele(i).depZ = com2Complex(0.0, -(1 / ele(i).depValue) / Omega)
                    End Select
            End Select
            Debug.Print("ValueComplex32= " & ele(i).ValueComplex32.ToString & "  depZ= " & ele(i).depZ.ToString)
        Next

    End Sub

    Private Sub comVIRLC2complex(ByVal iEle As Integer, ByVal FlagAll As Boolean)
        ' Flag All= True  all sources are considered as active -or not  (use by single element  source analysis)
        '        FlagAll = False all sources are deactivated except  iEle is ture
        ' iele number of element , iele=-1 all sources are off

        'change dc Vsource L ==> short etc C- open  ..... ....................................
        ' analysis method :    1. Assume that at one time only one sourse
        '                          other sources are all zero (voltages are all zero---short)
        '                          (currents are all zeros----open)
        '                      2.We need to deal with One element active case
        '                      3. We also need analyze Zizj at this time

        '   SourceName is selected : dcI or dcV or pI or pV or acV or acI

        'this function will set s, I, ic.I to complex ===================================================
        'change  R to Complex 
        ' Flag All= True  all sources are considered as active --use by single element Analysis
        '           False all sources are deactivated except  iEle is ture
        ' iele number of element

        'change dc Vsource L ==> short etc C- open
        For i = 0 To NoElement
            Debug.Print(" i=== " & i & "  eleName= " & ele(i).Name & "  iEle= " & iEle)

            Select Case ele(i).Name
                ' pV and pI stay active whatever iEle and FlagAll are.
                Case "pV", "pI"                                             'set all dc and ac source to complex
                    ele(i).ValueComplex32 = com2Complex(ele(i).Value * Cos(ele(i).Phase * deg2pi), ele(i).Value * Sin(ele(i).Phase * deg2pi))
                Case "acV", "acI"
                    If i = iEle Or FlagAll Then ' flagAll = True or iele=i
                        ele(i).ValueComplex32 = com2Complex(ele(i).Value * Cos(ele(i).Phase * deg2pi), ele(i).Value * Sin(ele(i).Phase * deg2pi))
                    ElseIf iEle = -1 Then ' turn all source off  for AutoZin 
                        ele(i).ValueComplex32 = 0
                        ' Turning a source off also zeroes Value, so the caller has to restore
                        ' Value from ValueBack.
                        ele(i).Value = 0.0
                    ElseIf ele(i).Omega <> ele(iEle).Omega Then
                        ele(i).ValueComplex32 = 0 ' turn off 
                        ele(i).Value = 0.0
                    Else
                        ele(i).ValueComplex32 = com2Complex(ele(i).Value * Cos(ele(i).Phase * deg2pi), ele(i).Value * Sin(ele(i).Phase * deg2pi))
                    End If
                Case "dcI", "dcV"
                    If i = iEle Or FlagAll Then ' iele number of element
                        ele(i).ValueComplex32 = com2Complex(ele(i).Value, 0.0)
                    Else
                        ele(i).ValueComplex32 = 0 ' turn off for dc source
                        ele(i).Value = 0.0
                    End If

            End Select
        Next

        If SourceName = "dcI" Or SourceName = "dcV" Then

            ' For dc, L becomes a 0 V source (short) and C a 0 A source (open). The rename keeps
            ' the loop below from treating them as L or C, and the caller must restore Name.
            For i = 0 To NoElement
                Select Case ele(i).Name
                    Case "L"
                        ele(i).Name = "dcV"
                        ele(i).Value = 0
                        ele(i).ValueComplex32 = 0
                    Case "C"
                        ele(i).Name = "dcI"
                        ele(i).Value = 0.0
                        ele(i).ValueComplex32 = 0
                End Select
            Next
        End If
        For i = 0 To NoElement
            Select Case ele(i).Name
                Case "Z"
                    ele(i).ValueComplex32 = ele(i).ValueComplex32
                Case "R"
                    ele(i).ValueComplex32 = com2Complex(ele(i).Value, 0.0)
                Case "L"
                    ele(i).ValueComplex32 = com2Complex(0.0, ele(i).Value * Omega)
                Case "C"
                    ele(i).ValueComplex32 = com2Complex(0.0, -(1 / ele(i).Value) / Omega)
                Case "Vcvs", "Vccs"
                    ele(i).ValueComplex32 = com2Complex(ele(i).Value, 0.0) 'set also for R source  by=0.0
                Case "Cccs", "Ccvs"
                    Debug.Print(" valueComplex32= " & ele(i).ValueComplex32.ToString)
                    ' The gain becomes j*Omega*Value; otherwise ValueComplex32 keeps its earlier
                    ' value.
                    If ele(i).M2RLC = "L" Then
                        ele(i).ValueComplex32 = com2Complex(0.0, ele(i).Value * Omega)
                    End If
                    Select Case ele(i).Name
                        Case "Z"
                        Case "R"
                            ele(i).ValueComplex32 = com2Complex(ele(i).Value, 0.0)

                        Case "L"
                            ele(i).ValueComplex32 = com2Complex(0.0, ele(i).Value * Omega)
                        Case "C"

                            ele(i).ValueComplex32 = com2Complex(0.0, -(1 / ele(i).Value) / Omega)

                            Debug.Print("Omega= " & Omega & "   " & ele(i).Value & "   " & ele(i).ValueComplex32.ToString)

                    End Select
                    Select Case ele(i).depName
                        Case "Z"
                            ele(i).depZ = ele(i).depValueComplex32
                        Case "R"
                            ele(i).depZ = com2Complex(ele(i).depValue, 0.0)
                        Case "L"
                            ele(i).depZ = com2Complex(0.0, ele(i).depValue * Omega)
                        Case "C"
                            ele(i).depZ = com2Complex(0.0, -(1 / ele(i).depValue) / Omega)
                    End Select
            End Select

        Next
    End Sub

    Private Sub phasorNodeAnalysisIndividualSource()
        Debug.Print(" *******  comNodeAnalysisIndividualSource begin ******************************** ")
        '----------  variables need be stored ----------------------------------
        'store.....store......ele(i).name and ele(i).value;
        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next
        'changed.......deal with omega
        For il = 0 To NoElement
            Dim changed As Boolean = False
            Select Case ele(il).Name    'change changed AC Source Here -Comprehensive function
                Case "pI", "pV"
                    SourceName = ele(il).Name
                    changed = True
                Case "acI", "acV"
                    ' Omega comes from this ac source before conversion, so L and C use its
                    ' frequency; pI and pV leave Omega as it was.
                    Omega = ele(il).Omega
                    SourceName = ele(il).Name
                    changed = True
            End Select

            If changed Then
                ' Order matters: impedances first, then node numbering, then equations. Only this
                ' source and ac sources of its frequency stay on, with pV and pI always active.
                Call comVIRLC2complex(il, False) '  Change R L C elements to complex and  change ac I,v to complex----------
                comInitialNodeAndElement()
                comNodeAnalysis() ' create equations

                ' Restoring after each pass lets the next source start from the saved names and
                ' values.
                For i = 0 To NoElement   'remember all dc source 's computes answer!
                    ele(i).Value = ele(i).ValueBack
                    ele(i).Name = ele(i).NameBack
                Next
            End If
        Next
    End Sub
End Class
