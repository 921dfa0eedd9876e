' Provides square-matrix and vector arithmetic over NDPolynomial entries, held in two-dimensional
' and one-dimensional arrays whose size is read from their Length. Determinants come from
' recursive cofactor expansion: A2dA extracts each minor and DeterminantNDP2by2 ends the
' recursion. adjA reuses those determinants to build the adjugate, and InverseA divides the
' adjugate by the determinant. The product, sum and scaling routines write into caller-allocated
' output arrays passed ByRef and call Simple on the entries they produce.
Imports System
Imports MathNet.Numerics
Imports System.Numerics


Module NDPolynomialMatrix

    ''' <summary>
    ''' Wraps the given coefficients in a MathNet Polynomial, which reads them in ascending power
    ''' order.
    ''' </summary>
    Public Function pod2p(ByVal ParamArray d() As Double) As MathNet.Numerics.Polynomial
        pod2p = New MathNet.Numerics.Polynomial(d)
    End Function

    Public Sub SetZero(ByRef a(,) As NDPolynomial)
        ' The size is the square root of the element count, so a 3x3 array (Length 9) gives N = 2,
        ' the highest index. An empty array gives -1 and the routine returns without doing
        ' anything.
        Dim N As Integer = Math.Sqrt(a.Length) - 1

        If (N = -1) Then Exit Sub

        For i As Integer = 0 To N
            For j As Integer = 0 To N
                ' Each cell gets its own new zero polynomial.
                a(i, j) = New NDPolynomial(0.0)
            Next
        Next

    End Sub
    Public Sub SetZero(ByRef a() As NDPolynomial)
        Dim N As Integer = a.Length - 1

        If (N = -1) Then Exit Sub

        For j As Integer = 0 To N
            a(j) = New NDPolynomial(0.0)
        Next

    End Sub
    Public Sub SetIdentity(ByRef a(,) As NDPolynomial, ByVal NDP As NDPolynomial)
        Dim N As Integer = Math.Sqrt(a.Length) - 1

        If (N = -1) Then Exit Sub

        For i As Integer = 0 To N
            For j As Integer = 0 To N
                If i = j Then
                    ' Every diagonal cell receives the same NDP argument, so the identity can be
                    ' scaled by any polynomial. Off-diagonal cells get fresh zeros.
                    a(i, j) = NDP
                Else
                    a(i, j) = New NDPolynomial(0.0)
                End If
            Next
        Next

    End Sub
    Public Function DeterminantNDP(ByRef a(,) As NDPolynomial) As NDPolynomial
        Dim N As Integer = Math.Sqrt(a.Length) - 1
        ' A 2x2 matrix ends the recursion through the closed formula.
        If (N = 1) Then Return DeterminantNDP2by2(a)

        Dim detA As New NDPolynomial(0.0)
        Dim temp As NDPolynomial

        ' Expands along row 1, the second row: each a(1,j) multiplies the determinant of the minor
        ' left after removing row 1 and column j. The sign (-1)^(1+j) is applied by subtracting
        ' when j is even, so for a 3x3 matrix j = 0, 1, 2 give -, +, -.
        For j As Integer = 0 To N
            ' VB bounds are upper indices, so dA(N-1,N-1) holds an N by N minor, one size smaller
            ' than a.
            Dim dA(N - 1, N - 1) As NDPolynomial
            A2dA(1, j, a, dA)
            temp = a(1, j) * DeterminantNDP(dA)
            If (j + 1) Mod 2 <> 0 Then detA -= temp Else detA += temp
        Next

        Return detA

    End Function
    Public Sub A2dA(ByVal r As Integer, ByVal c As Integer, ByRef a(,) As NDPolynomial, ByRef dA(,) As NDPolynomial)

        Dim N As Integer = Math.Sqrt(a.Length) - 1
        ' i and j track the next free destination row and column, starting at -1 so the first kept
        ' entry lands at (0,0). Entries outside row r and column c are packed together, and dA
        ' must already be allocated one size smaller than a.
        Dim i As Integer = -1, j As Integer

        For rr As Integer = 0 To N
            If rr <> r Then
                i += 1
                j = -1
                For cc As Integer = 0 To N
                    If cc <> c Then
                        j += 1
                        dA(i, j) = a(rr, cc)
                    End If
                Next
            End If
        Next

    End Sub
    Public Function DeterminantNDP2by2(ByRef a(,) As NDPolynomial) As NDPolynomial

        ' Computes ad - bc for a 2x2 polynomial matrix.
        DeterminantNDP2by2 = a(0, 0) * a(1, 1) - a(0, 1) * a(1, 0)

    End Function
    Public Sub adjA2(ByRef a(,) As NDPolynomial, ByRef adjA(,) As NDPolynomial)

        ' Swaps the diagonal and negates the off-diagonal entries, giving the 2x2 adjugate
        ' [[d,-b],[-c,a]].
        adjA(0, 0) = a(1, 1)
        adjA(1, 1) = a(0, 0)

        adjA(0, 1) = -a(0, 1)
        adjA(1, 0) = -a(1, 0)


    End Sub
    Public Sub adjA(ByRef a(,) As NDPolynomial, ByRef adjA(,) As NDPolynomial)

        Dim N As Integer = Math.Sqrt(a.Length) - 1

        If (N = 1) Then
            adjA2(a, adjA)
            Exit Sub
        End If

        ' Minors are stored transposed: the determinant of the minor without row i and column j
        ' goes to adjA(j,i).
        For i As Integer = 0 To N
            For j As Integer = 0 To N
                Dim dA(N - 1, N - 1) As NDPolynomial
                A2dA(i, j, a, dA)
                adjA(j, i) = DeterminantNDP(dA)
            Next
        Next

        ' Transposing leaves the parity of i+j unchanged, so the checkerboard sign is applied
        ' afterwards by negating the C member of each odd-position entry.
        For i As Integer = 0 To N
            For j As Integer = 0 To N
                If ((i + j) Mod 2) = 1 Then adjA(i, j).C = -1.0 * adjA(i, j).C
            Next
        Next
    End Sub


    Public Sub PrintNDPMatrix(ByVal ss As String, ByRef a(,) As NDPolynomial)

        Dim N As Integer = Math.Sqrt(a.Length) - 1

        For i As Integer = 0 To N
            For j As Integer = 0 To N
                ' Each line carries the caller's prefix and the entry's indices.
                Dim s As String = ss & " : M(" & i & "," & j & ") = "
                s = s & a(i, j).Coefficients2String
                Debug.Print(s)
            Next
        Next

    End Sub

    Public Sub PrintNDPVector(ByVal ss As String, ByRef a() As NDPolynomial)

        Dim N As Integer = a.Length - 1

        For i As Integer = 0 To N
            Dim s As String = ss & " : V(" & i & ") = "
            s = s & a(i).Coefficients2String
            Debug.Print(s)
        Next

    End Sub

    Public Sub NDPMatrixSimple(ByRef a(,) As NDPolynomial)
        Dim N As Integer = Math.Sqrt(a.Length) - 1
        ' Unlike SetZero, sizes below 2x2 are reported and skipped here.
        If N < 1 Then Debug.Print(" MMM dim(a) < 1 ") : Exit Sub

        For i As Integer = 0 To N
            For j As Integer = 0 To N
                a(i, j).Simple()
            Next
        Next
    End Sub

    Public Sub NDPVectorSimple(ByRef v() As NDPolynomial)
        Dim N As Integer = v.Length - 1
        If N < 0 Then Debug.Print(" VVV dim(v) < 0 ") : Exit Sub

        For i As Integer = 0 To N
            v(i).Simple()
        Next
    End Sub

    Public Sub InverseA(ByRef a(,) As NDPolynomial, ByRef InverseA(,) As NDPolynomial)

        Dim N As Integer = Math.Sqrt(a.Length) - 1
        If N < 1 Then Debug.Print(" dim(a) < 1 ") : Exit Sub

        ' The determinant is taken before a's entries are simplified. Dividing each adjugate entry
        ' by it yields the inverse.
        Dim d As NDPolynomial = DeterminantNDP(a)

        NDPMatrixSimple(a)

        adjA(a, InverseA)

        For i As Integer = 0 To N
            For j As Integer = 0 To N
                InverseA(i, j) = InverseA(i, j) / d
                ' LeadOne is applied to every quotient, and the whole result is simplified once at
                ' the end.
                InverseA(i, j).LeadOne()
            Next
        Next

        NDPMatrixSimple(InverseA)
    End Sub

    Public Sub NDPVbyM(ByRef V() As NDPolynomial, ByRef M(,) As NDPolynomial, ByRef x() As NDPolynomial)
        Dim N As Integer = V.Length - 1
        If N < 0 Then Debug.Print(" dim(a) < 1 ") : Exit Sub
        Dim t As NDPolynomial

        ' Computes a row vector times a matrix: x(k) sums V(i)*M(i,k) over i, pairing V with
        ' column k of M. V's length sets the size, and x must already exist with that length.
        For k As Integer = 0 To N
            x(k) = New NDPolynomial(0.0)
            For i As Integer = 0 To N
                t = M(i, k) * V(i)
                t.Simple()
                x(k) += t
                x(k).Simple()
            Next
        Next
    End Sub
    Public Sub NDPMbyV(ByRef M(,) As NDPolynomial, ByRef V() As NDPolynomial, ByRef x() As NDPolynomial)

        Dim N As Integer = V.Length - 1
        If N < 0 Then Debug.Print(" dim(a) < 1 ") : Exit Sub
        Dim t As NDPolynomial

        ' Computes a matrix times a column vector: x(i) sums M(i,k)*V(k) over k.
        For i As Integer = 0 To N
            x(i) = New NDPolynomial(0.0)
            For k As Integer = 0 To N
                t = M(i, k) * V(k)
                t.Simple()
                x(i) += M(i, k) * V(k)
                x(i).Simple()
            Next
        Next
    End Sub
    Public Sub NDPVbyC(ByRef V1() As NDPolynomial, ByRef C As NDPolynomial, ByRef V() As NDPolynomial)
        Dim N As Integer = V1.Length - 1
        If N < 0 Then Debug.Print(" dim(a) < 1 ") : Exit Sub

        ' Multiplies every component by the same polynomial C, writing the results into V.
        For i As Integer = 0 To N
            V(i) = V1(i) * C
            V(i).Simple()
        Next
    End Sub
    Public Sub NDPVplusV(ByRef V1() As NDPolynomial, ByRef V2() As NDPolynomial, ByRef V() As NDPolynomial)
        Dim N As Integer = V1.Length - 1
        If N < 0 Then Debug.Print(" dim(a) < 1 ") : Exit Sub

        ' Computes a componentwise sum, so V2 and V must be at least as long as V1.
        For i As Integer = 0 To N
            V(i) = V1(i) + V2(i)
            V(i).Simple()
        Next
    End Sub
    Public Sub NDPVbyV(ByRef V1() As NDPolynomial, ByRef V2() As NDPolynomial, ByRef x As NDPolynomial)
        Dim N As Integer = V1.Length - 1
        If N < 0 Then Debug.Print(" dim(a) < 1 ") : Exit Sub

        ' Accumulates the dot product from zero, simplifying after each added term.
        x = New NDPolynomial(0.0)
        Dim t As NDPolynomial

        For i As Integer = 0 To N
            t = V1(i) * V2(i)
            t.Simple()
            x += t
            x.Simple()
        Next
    End Sub

    Public Sub NDPMbyM(ByRef M1(,) As NDPolynomial, ByRef M2(,) As NDPolynomial, ByRef MM(,) As NDPolynomial)
        Dim N As Integer = Math.Sqrt(M1.Length) - 1
        If N < 0 Then Debug.Print(" dim(a) < 1 ") : Exit Sub
        Dim t, temp As NDPolynomial
        ' MM(i,j) is the sum over k of M1(i,k)*M2(k,j). It is built in temp and stored once the
        ' inner loop completes.
        For i As Integer = 0 To N
            For j As Integer = 0 To N
                temp = New NDPolynomial(0.0)
                For k As Integer = 0 To N
                    t = M1(i, k) * M2(k, j)
                    t.Simple()
                    temp += t
                    temp.Simple()
                Next
                MM(i, j) = temp
            Next
        Next
    End Sub
    Public Sub NDPMbyC(ByRef M1(,) As NDPolynomial, ByRef C As NDPolynomial, ByRef MM(,) As NDPolynomial)
        Dim N As Integer = Math.Sqrt(M1.Length) - 1
        If N < 0 Then Debug.Print(" dim(a) < 1 ") : Exit Sub
        For i As Integer = 0 To N
            For j As Integer = 0 To N
                ' Scales every entry by C.
                MM(i, j) = M1(i, j) * C
                MM(i, j).Simple()
            Next
        Next
    End Sub
    Public Sub NDPMminusM(ByRef M1(,) As NDPolynomial, ByRef M2(,) As NDPolynomial, ByRef MM(,) As NDPolynomial)
        Dim N As Integer = Math.Sqrt(M1.Length) - 1
        If N < 0 Then Debug.Print(" dim(a) < 1 ") : Exit Sub
        For i As Integer = 0 To N
            For j As Integer = 0 To N
                ' Computes the entrywise difference M1 - M2, with the size read from M1.
                MM(i, j) = M1(i, j) - M2(i, j)
                MM(i, j).Simple()
            Next
        Next
    End Sub
End Module
