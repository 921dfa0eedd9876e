' Builds the node table from the element list. Each distinct terminal label becomes an entry in
' Node, with a count of the element terminals on it. Each node then gets a solve index CNo, which
' elements copy into their own CNo fields. Both builders reset Node(0..100), call
' LaplaceChangeNode2change, collect labels, run LaplaceCheckNodeVoltageAndAttribute and then
' number the nodes, in that order. LaplaceInitialNodeAndElement counts only Used elements and
' repeats the collection while LaplaceDeleteElement keeps marking elements on an under-connected
' node as unused. LaplaceChangeNode3restore undoes label replacements by adding nodes for the
' original labels and restoring each element's saved L1Back and L2Back.
Imports MathNet.Numerics
Imports System.IO.File


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Reverses the label merges recorded in NodeChange(1..NoNodeChange). For every node whose
    ''' label is a replacement label, it appends two nodes with the same data under the original
    ''' labels L1 and L2, then points elements back at their saved labels. With no recorded change
    ''' it returns before touching RefGround.
    ''' </summary>
    Private Sub LaplaceChangeNode3restore()
        If NoNodeChange = 0 Then Exit Sub
        Debug.Print(" change3   nonode= " & NoNode & "   nonodechange= " & NoNodeChange)
        Dim i, j As Integer

        ' j fixes the scan range to the nodes present before this call, so nodes appended inside
        ' the loop are never rescanned. Each match grows NoNode by two: with NoNode at 4, one
        ' merged node yields new entries 5 and 6.
        j = NoNode
        For k = 1 To NoNodeChange
            For i = 0 To j
                If Node(i).Label = NodeChange(k).replaceL Then
                    NoNode = NoNode + 1
                    Node(NoNode) = Node(i)
                    Node(NoNode).Label = NodeChange(k).L1
                    NoNode = NoNode + 1
                    Node(NoNode) = Node(i)
                    Node(NoNode).Label = NodeChange(k).L2
                End If
            Next
        Next
        For i = 0 To NoNode
            Node(i).VLs.Print("xxxxx node i= " & i & "  Label= " & Node(i).Label)
        Next
        ' Only terminals still holding the replacement label are restored, and L1Back and L2Back
        ' are taken as the labels the element had before the merge.
        For k = 1 To NoNodeChange
            For i = 0 To NoElement
                If ele(i).L1 = NodeChange(k).replaceL Then ele(i).L1 = ele(i).L1Back
                If ele(i).L2 = NodeChange(k).replaceL Then ele(i).L2 = ele(i).L2Back
            Next
        Next
        Debug.Print(" change restore3 ==== ")
        For k = 0 To NoElement
            Debug.Print(" element i= " & k & "  name= " & ele(k).Name & "   value= " & ele(k).Value & "  L1= " & ele(k).L1 & "  L2= " & ele(k).L2)
        Next
        ' Reread only when there were changes to restore; CInt raises an exception if the ground
        ' box text is not numeric.
        RefGround = CInt(GroundBox.Text)
    End Sub
    ''' <summary>
    ''' Variant of LaplaceInitialNodeAndElement that counts every element whether Used or not and
    ''' does no pruning. It matches the third terminal of npn, pnp and OpAmp through Value rather
    ''' than L3. It assigns NDPEmpty without creating it, so that value must already exist.
    ''' </summary>
    Private Sub LaplaceInitialNodeAndElementBack()
        Dim i, j, k, m As Integer

        ' Slots 0 to 100 are cleared regardless of NoNode, so Node must have at least 101 entries.
        For i = 0 To 100
            Node(i).connectionNo = 0
            Node(i).VComplex32 = Empty
            Node(i).VLs = NDPEmpty
            Node(i).SuperNode = False
            Node(i).UnderNode = False
            Node(i).npnNode = False
            Node(i).pnpNode = False
            Node(i).OpAmpNode = False
            Node(i).SameCcno = False
        Next
        For i = 0 To NoElement
            ele(i).SuperNode = False
        Next
        LaplaceChangeNode2change()
        NoNode = 0
        ' Slot 0 is seeded with the first element's L1 so the search below finds it. Its
        ' connectionNo was just reset to 0, so that terminal brings it to 1 like any new node.
        Node(0).Label = ele(0).L1
        For i = 0 To NoElement
            ' Linear search for the label: a hit raises the count and the jump skips the append,
            ' otherwise the label becomes a new node with one connection. E.g. elements (1,2) and
            ' (2,0) give nodes 1, 2, 0 with counts 1, 2, 1.
            For m = 0 To NoNode
                If ele(i).L1 = Node(m).Label Then
                    Node(m).connectionNo += 1
                    GoTo FoundL1
                End If
            Next
            NoNode += 1
            Node(NoNode).Label = ele(i).L1
            Node(NoNode).connectionNo = 1
FoundL1:
            For m = 0 To NoNode
                If ele(i).L2 = Node(m).Label Then
                    Node(m).connectionNo += 1
                    GoTo FoundL2
                End If
            Next
            NoNode += 1
            Node(NoNode).Label = ele(i).L2
            Node(NoNode).connectionNo = 1
FoundL2:
            ' A three-terminal device's Value is matched as a label and only raises the count of
            ' an existing node; a label not yet in the table adds no node here.
            If ele(i).Name = "npn" Or ele(i).Name = "pnp" Or ele(i).Name = "OpAmp" Then
                For m = 0 To NoNode
                    If ele(i).Value = Node(m).Label Then
                        Node(m).connectionNo += 1
                        Exit For
                    End If
                Next
            End If
        Next
        LaplaceCheckNodeVoltageAndAttribute()
        ' The ground node gets -1, nodes whose VLs is still empty get 0, 1, 2, … in table order,
        ' and nodes with a known voltage get -2, -3, …. E.g. labels 0 (ground), 1 (known), 2, 3
        ' give CNo -1, -2, 0, 1 and leave CalNo at 1, one less than the number of unknowns.
        CalNo = -1
        Dim numN As Integer = -1
        For j = 0 To NoNode
            If Node(j).Label = RefGround Then
                Node(j).CNo = -1
                Continue For
            End If
            If Node(j).VLs.EqualEmpty Then
                CalNo += 1
                Node(j).CNo = CalNo
            Else
                numN = numN - 1
                Node(j).CNo = numN
            End If
        Next

        Debug.Print("=====  Information for Nodes  ====== ")
        Debug.Print("No  L  Cno  Voltage              Super  Under  npn  pnp OpAmp Connection")
        For k = 0 To NoNode
            Debug.Print(k & "   " & Node(k).Label & "   " & Node(k).CNo & "   " & Node(k).VLs.Coefficients2String & "      " & Node(k).SuperNode & "   " & Node(k).UnderNode & "   " & Node(k).npnNode & "  " & Node(k).pnpNode & "  " & Node(k).OpAmpNode & "   " & Node(k).connectionNo)
        Next
        Debug.Print("===== Information for Elements ===== ")
        ' Copies node indices into each element by label, including the controlling labels of the
        ' four dependent source kinds. A label with no matching node leaves the element's previous
        ' CNo value in place.
        For i = 0 To NoElement
            For k = 0 To NoNode
                If ele(i).L1 = Node(k).Label Then ele(i).CNo1 = Node(k).CNo
                If ele(i).L2 = Node(k).Label Then ele(i).CNo2 = Node(k).CNo
                Select Case ele(i).Name
                    Case "Cccs"
                        If ele(i).CccsLabel1 = Node(k).Label Then
                            ele(i).CccsCNo1 = Node(k).CNo
                        End If
                        If ele(i).CccsLabel2 = Node(k).Label Then
                            ele(i).CccsCNo2 = Node(k).CNo
                        End If
                    Case "Vccs"
                        If ele(i).VccsLabel1 = Node(k).Label Then
                            ele(i).VccsCNo1 = Node(k).CNo
                        End If
                        If ele(i).VccsLabel2 = Node(k).Label Then
                            ele(i).VccsCNo2 = Node(k).CNo
                        End If
                    Case "Vcvs"
                        If ele(i).VcvsLabel1 = Node(k).Label Then
                            ele(i).VcvsCNo1 = Node(k).CNo
                        End If
                        If ele(i).VcvsLabel2 = Node(k).Label Then
                            ele(i).VcvsCNo2 = Node(k).CNo
                        End If
                    Case "Ccvs"
                        If ele(i).CcvsLabel1 = Node(k).Label Then
                            ele(i).CcvsCNo1 = Node(k).CNo
                        End If
                        If ele(i).CcvsLabel2 = Node(k).Label Then
                            ele(i).CcvsCNo2 = Node(k).CNo
                        End If

                End Select
            Next
        Next
        Debug.Print("CalNo= " & CalNo & "   NoNode= " & NoNode & "   NoElement= " & NoElement)

    End Sub
    ''' <summary>
    ''' Returns False when every node has at least two connections. Otherwise it marks unused each
    ''' element with L1 or L2 on the first such node, or with L3 there for npn, pnp and OpAmp, and
    ''' returns True when that drops a used element.
    ''' </summary>
    Private Function LaplaceDeleteElement() As Boolean
        Dim i, k As Integer

        ' The loop exits with i on the first node that has fewer than two terminal connections.
        ' Only that one node is handled per call, so the caller has to call again to reach the
        ' others.
        For i = 0 To NoNode
            If Node(i).connectionNo < 2 Then
                GoTo cccc
            End If
        Next
        Return False

' Label2NoNode turns each terminal label into a node index to compare with i. Elements already
' unused are skipped, and the result is True only if this call clears some Used flag; otherwise it
' keeps the default False.
cccc:
        For k = 0 To NoElement
            If ele(k).Used And (Label2NoNode(ele(k).L1) = i Or Label2NoNode(ele(k).L2) = i) Then
                ele(k).Used = False
                LaplaceDeleteElement = True
            End If
            ' Three-terminal devices are also dropped when their L3 terminal sits on that node.
            If ele(k).Name = "npn" Or ele(k).Name = "pnp" Or ele(k).Name = "OpAmp" Then
                If ele(k).Used And Label2NoNode(ele(k).L3) = i Then
                    Debug.Print(" kasjdfkaskfjskj jjkjkj ")

                    ele(k).Used = False
                    LaplaceDeleteElement = True
                End If

            End If
        Next
    End Function

    ''' <summary>
    ''' Builds the node table from Used elements only and drops elements on an under-connected node,
    ''' repeating until a pass drops nothing. Unlike the variant above, it creates NDPEmpty and adds
    ''' the L3 terminals of npn, pnp and OpAmp as nodes.
    ''' </summary>
    Private Sub LaplaceInitialNodeAndElement()
        NDPEmpty = New NDPolynomial(EmptyD, EmptyS, EmptyS)
        Dim i, j, k, m As Integer

        For i = 0 To 100
            Node(i).connectionNo = 0
            Node(i).VComplex32 = Empty
            Node(i).VLs = NDPEmpty
            Node(i).SuperNode = False
            Node(i).UnderNode = False
            Node(i).npnNode = False
            Node(i).pnpNode = False
            Node(i).OpAmpNode = False
            Node(i).SameCcno = False
        Next
        For i = 0 To NoElement
            ele(i).SuperNode = False
        Next
        LaplaceChangeNode2change()
43:
        ' Restart point after pruning. The reset above is not repeated, but NoNode returns to 0
        ' and every appended node gets its count set to 1, so only slot 0 needs its count cleared
        ' here.
        NoNode = 0
        Node(0).connectionNo = 0
        ' Slot 0 takes the first Used element's L1. If no element is Used, Cancel ends the program
        ' and OK carries on with whatever label slot 0 already held.
        For i = 0 To NoElement
            If ele(i).Used Then
                Node(0).Label = ele(i).L1
                GoTo FirstUsed
            End If
        Next
        If MsgBox("No any Element is used ! Continue ?", MsgBoxStyle.OkCancel, "Information") = MsgBoxResult.Ok Then


        Else
            End
        End If
FirstUsed:
        For i = 0 To NoElement
            ' Unused elements add neither labels nor connections, so a node reached only through
            ' dropped elements disappears from the rebuilt table.
            If ele(i).Used = False Then Continue For


            For m = 0 To NoNode
                If ele(i).L1 = Node(m).Label Then
                    Node(m).connectionNo += 1
                    GoTo FoundL1
                End If
            Next
            NoNode += 1
            Node(NoNode).Label = ele(i).L1
            Node(NoNode).connectionNo = 1
FoundL1:
            For m = 0 To NoNode
                If ele(i).L2 = Node(m).Label Then
                    Node(m).connectionNo += 1
                    GoTo FoundL2
                End If
            Next
            NoNode += 1
            Node(NoNode).Label = ele(i).L2
            Node(NoNode).connectionNo = 1
FoundL2:
            ' For npn, pnp and OpAmp the third terminal L3 is counted and appended like L1 and L2;
            ' other element kinds skip this block.
            If ele(i).Name = "npn" Or ele(i).Name = "pnp" Or ele(i).Name = "OpAmp" Then
                For m = 0 To NoNode
                    If ele(i).L3 = Node(m).Label Then
                        Node(m).connectionNo += 1
                        GoTo FoundL3
                    End If
                Next
                NoNode += 1
                Node(NoNode).Label = ele(i).L3
                Node(NoNode).connectionNo = 1
            End If
FoundL3:
        Next

        ' Each True result marks at least one more element unused, so the rebuild repeats only a
        ' bounded number of times. E.g. a resistor from node 5 to node 2 with nothing else on 5
        ' leaves node 5 with count 1, so the resistor is dropped and node 2 is recounted without
        ' it, which can cascade.
        If LaplaceDeleteElement() Then GoTo 43

        LaplaceCheckNodeVoltageAndAttribute()
        CalNo = -1
        Dim numN As Integer = -1
        ' Same numbering as in the variant above, now applied to the pruned table.
        For j = 0 To NoNode
            If Node(j).Label = RefGround Then
                Node(j).CNo = -1
                Continue For
            End If

            If Node(j).VLs.EqualEmpty Then
                CalNo += 1
                Node(j).CNo = CalNo
            Else
                numN = numN - 1
                Node(j).CNo = numN
            End If
        Next

        Debug.Print("=====  Information for Nodes  ====== ")
        Debug.Print("No  L  Cno  Voltage              Super  Under  npn  pnp OpAmp Connection")
        For k = 0 To NoNode
            Debug.Print(k & "   " & Node(k).Label & "   " & Node(k).CNo & "   " & Node(k).VLs.Coefficients2String & "      " & Node(k).SuperNode & "   " & Node(k).UnderNode & "   " & Node(k).npnNode & "  " & Node(k).pnpNode & "  " & Node(k).OpAmpNode & "   " & Node(k).connectionNo)
        Next
        Debug.Print("===== Information for Elements ===== ")
        For i = 0 To NoElement


            ' Dropped elements are skipped here and keep whatever CNo values they had before.
            If ele(i).Used = False Then Continue For

            For k = 0 To NoNode
                If ele(i).L1 = Node(k).Label Then ele(i).CNo1 = Node(k).CNo
                If ele(i).L2 = Node(k).Label Then ele(i).CNo2 = Node(k).CNo
                Select Case ele(i).Name
                    Case "Cccs"
                        If ele(i).CccsLabel1 = Node(k).Label Then
                            ele(i).CccsCNo1 = Node(k).CNo
                        End If
                        If ele(i).CccsLabel2 = Node(k).Label Then
                            ele(i).CccsCNo2 = Node(k).CNo
                        End If
                    Case "Vccs"
                        If ele(i).VccsLabel1 = Node(k).Label Then
                            ele(i).VccsCNo1 = Node(k).CNo
                        End If
                        If ele(i).VccsLabel2 = Node(k).Label Then
                            ele(i).VccsCNo2 = Node(k).CNo
                        End If
                    Case "Vcvs"
                        If ele(i).VcvsLabel1 = Node(k).Label Then
                            ele(i).VcvsCNo1 = Node(k).CNo
                        End If
                        If ele(i).VcvsLabel2 = Node(k).Label Then
                            ele(i).VcvsCNo2 = Node(k).CNo
                        End If
                    Case "Ccvs"
                        If ele(i).CcvsLabel1 = Node(k).Label Then
                            ele(i).CcvsCNo1 = Node(k).CNo
                        End If
                        If ele(i).CcvsLabel2 = Node(k).Label Then
                            ele(i).CcvsCNo2 = Node(k).CNo
                        End If

                End Select
            Next
        Next
        Debug.Print("CalNo= " & CalNo & "   NoNode= " & NoNode & "   NoElement= " & NoElement)

    End Sub
End Class
