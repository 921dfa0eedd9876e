''' <summary>
''' Holds a state-space model dX/dt = A·X + B·u, y = C·X + D·u whose entries are NDPolynomial
''' values. It is built either from Double matrices or from a transfer function, where the
''' denominator degree fixes the state count. Each constructor, and Newback, calls Initial to size
''' A, B, C and X0 to eleNo + 1 and pass them to SetZero, then overwrites the entries it uses.
''' Source replaces INPUT; OutputS and StateX then combine A, B, X0 and INPUT and hand the results
''' to InverseLaplace for printing.
''' </summary>
Public Class StateSystemPolynomial
    Public ssNDP As New NDPolynomial(0)
    '  dX/dt = A*X+B*u
    '      y = C*X+D*u
    Public A(,) As NDPolynomial
    Public B() As NDPolynomial
    Public C() As NDPolynomial
    Public D() As NDPolynomial
    Public X0() As NDPolynomial
    Public INPUT As New NDPolynomial(1)
    Public eleNo As Integer

#Region "Instrument Command"
    Private Sub Initial(ByVal eleno As Integer)
        ReDim A(eleno, eleno)
        ReDim B(eleno)
        ReDim C(eleno)
        ReDim X0(eleno)
        ReDim D(0)
        D(0) = New NDPolynomial(0)

        SetZero(A)
        SetZero(B)
        SetZero(C)
        SetZero(D)
        SetZero(X0)

        INPUT = New NDPolynomial(1)

    End Sub

#End Region
    Public Sub New(ByVal aa(,) As Double, ByVal bb() As Double, ByVal cc() As Double, ByVal dd As Double)
        ' aa.Length counts every element, so a square array with bounds (n-1, n-1) gives Sqrt(n²)
        ' - 1 = n - 1; for example, bounds (1,1) give 4 elements and eleNo 1. bb and cc need at
        ' least eleNo + 1 entries.
        eleNo = Math.Sqrt(aa.Length) - 1
        Initial(eleNo)
        D(0) = New NDPolynomial(1, Str(dd), "1")
        For k = 0 To eleNo
            B(k) = New NDPolynomial(1, Str(bb(k)), "1")
            C(k) = New NDPolynomial(1, Str(cc(k)), "1")
            For l As Integer = 0 To eleNo
                A(k, l) = New NDPolynomial(1, Str(aa(k, l)), "1")
            Next
        Next
    End Sub


    Public Sub New(ByVal aa(,) As Double, ByVal bb() As Double, ByVal cc() As Double, ByVal dd As Double, ByVal xx0() As Double)
        eleNo = Math.Sqrt(aa.Length) - 1
        Initial(eleNo)
        D(0) = New NDPolynomial(1, Str(dd), "1")
        For k = 0 To eleNo
            B(k) = New NDPolynomial(1, Str(bb(k)), "1")
            C(k) = New NDPolynomial(1, Str(cc(k)), "1")
            X0(k) = New NDPolynomial(1, Str(xx0(k)), "1")
            For l As Integer = 0 To eleNo
                A(k, l) = New NDPolynomial(1, Str(aa(k, l)), "1")
            Next
        Next
    End Sub
    Public Sub New(ByVal NDP As NDPolynomial)
        ' A denominator of degree n gives n states. Degree 0 makes eleNo -1, which only shows the
        ' message box and leaves A, B, C, D and X0 unallocated.
        eleNo = NDP.D.p.Degree - 1


        NDP.C2One()
        If eleNo = -1 Then
            NDP.ToString()
            MsgBox("The NDPolynomial[" & NDP.ToString & "] is Wrong| !", vbOKOnly, "Information")

        Else

            ssNDP = NDP
            Initial(eleNo)
            Dim NDPa() As Double = NDP.D.p.Coefficients
            ' Companion layout: row 0 holds the negated denominator coefficients in reverse order,
            ' with ones below the diagonal. For degree 2, eleNo is 1, so A(0,0) = -NDPa(1), A(0,1)
            ' = -NDPa(0), A(1,0) = 1, and the input enters state 0 through B(0).
            For i As Integer = 0 To eleNo
                A(0, i) = New NDPolynomial(-NDPa(eleNo - i))
            Next

            If eleNo > 0 Then
                For j As Integer = 1 To eleNo
                    A(j, j - 1) = New NDPolynomial(1)

                Next
            End If

            B(0) = New NDPolynomial(1)


            Dim NDPb() As Double = NDP.N.p.Coefficients

            ' Numerator coefficients fill C from the last state backwards, so the numerator may
            ' have at most eleNo + 1 coefficients; with more, the index falls below 0.
            For i As Integer = 0 To NDPb.Length - 1
                C(eleNo - i) = New NDPolynomial(NDPb(i))
            Next

        End If
    End Sub
    Public Sub Newback(ByVal NDP As NDPolynomial)
        eleNo = NDP.D.p.Degree - 1


        NDP.C2One()
        If eleNo = -1 Then
            NDP.ToString()
            MsgBox("The NDPolynomial[" & NDP.ToString & "] is Wrong| !", vbOKOnly, "Information")

        Else

            ssNDP = NDP
            Initial(eleNo)
            Dim NDPa() As Double = NDP.D.p.Coefficients
            ' Mirror layout: the last row takes the coefficients in forward order, ones sit above
            ' the diagonal, B(eleNo) feeds the last state, and C takes the numerator in forward
            ' order.
            For i As Integer = 0 To eleNo
                A(eleNo, i) = New NDPolynomial(-NDPa(i))
            Next

            If eleNo > 0 Then
                For j As Integer = 0 To eleNo - 1
                    A(j, j + 1) = New NDPolynomial(1)

                Next
            End If

            B(eleNo) = New NDPolynomial(1)


            Dim NDPb() As Double = NDP.N.p.Coefficients

            For i As Integer = 0 To NDPb.Length - 1
                C(i) = New NDPolynomial(NDPb(i))
            Next

        End If
    End Sub

#Region "State Equation"

    Public Sub Source(ByVal s As String)
        INPUT = LaplaceSourceM(s)
    End Sub
    Public Sub IncludeInitial()

    End Sub
    Public Sub PrintABCD()
        Debug.Print("")
        ssNDP.Print("transfer function")
        Debug.Print("====================")
        PrintNDPMatrix("A", A)
        PrintNDPVector("B", B)
        PrintNDPVector("C", C)
        D(0).Print("D")
        PrintNDPVector("x0", X0)


    End Sub

    Public Sub OutputS()

        Dim F(eleNo, eleNo) As NDPolynomial
        Dim G(eleNo, eleNo) As NDPolynomial
        Dim C1(eleNo) As NDPolynomial
        Dim ABCS(eleNo) As NDPolynomial
        Dim fu1(eleNo, eleNo) As NDPolynomial
        Dim OUT As New NDPolynomial(0.0)
        ' Call order follows X(s) = (sI − A)⁻¹(X0 + B·U): F from SetIdentity, G from F and A, fu1
        ' from InverseA, then fu1 times (X0 + B·INPUT) is written back into C1 before the product
        ' with C.
        SetIdentity(F, New NDPolynomial(1, "1,0", "1"))
        NDPMminusM(F, A, G)
        InverseA(G, fu1)
        NDPVbyC(B, INPUT, C1)
        NDPVplusV(X0, C1, ABCS)
        NDPMbyV(fu1, ABCS, C1)
        NDPVbyV(C, C1, OUT)
        OUT.Simple()
        OUT.Print("y")
        Dim Inv As New InverseLaplace(OUT)
        Inv.TimeDomainPrint("t-Domain= ")


    End Sub
    Public Sub StateX(ByVal time As Double)
        Dim F(eleNo, eleNo) As NDPolynomial
        Dim G(eleNo, eleNo) As NDPolynomial
        Dim C1(eleNo) As NDPolynomial
        Dim ABCS(eleNo) As NDPolynomial
        Dim C2(eleNo) As NDPolynomial
        Dim fu1(eleNo, eleNo) As NDPolynomial

        Dim OUT As New NDPolynomial(0.0)
        SetIdentity(F, New NDPolynomial(1, "1,0", "1"))
        NDPMminusM(F, A, G)

        InverseA(G, fu1)
        NDPVbyC(B, INPUT, C1)


        NDPVplusV(X0, C1, ABCS)


        NDPMbyV(fu1, ABCS, C2)


        ' Prints one line per state index k from 0 to eleNo at the given time, instead of the
        ' single combined output that OutputS prints.
        For k = 0 To eleNo
            Dim Inv As New InverseLaplace(C2(k))
            Debug.Print("k== " & k & " Value= " & Inv.TimeDomainValue(time))
        Next

    End Sub

#End Region

End Class
