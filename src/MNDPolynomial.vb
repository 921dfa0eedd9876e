' Parses a Laplace-domain source string into up to six NDPolynomial terms, each carrying a time
' shift in expNas, and evaluates their inverse transform. LaplaceSourceMU splits the string,
' converts each piece through SuLaplace.LaplaceSourceMM, merges terms that share a shift with
' Adder, and orders them with Sort. It then builds one InverseLaplace per term and joins the
' s-domain and time-domain text. ValueAt sums those inverse transforms and relies on
' LaplaceSourceMU having filled IL first. itemNo is the index of the last used slot, and -1 means
' there are no terms.
Option Strict Off
Option Explicit On
Imports MathNet.Numerics

Public Class MNDPolynomial
    ''' <summary>
    ''' Only indices 0 to itemNo hold live terms; the constructor seeds every slot with a
    ''' placeholder.
    ''' </summary>
    Public NPD(5) As NDPolynomial
    Public Smode(5) As String
    Dim IL(5) As InverseLaplace
    Dim TdomainString As String = ""
    Dim SdomainString As String = ""

    Public itemNo As Integer = -1
    Sub New()
        Dim i As Integer

        For i = 0 To 5


            NPD(i) = New NDPolynomial(0, "1", "1")
        Next
    End Sub
    

    Public Sub LaplaceSourceMU(ByVal s As String)
        'u(s) = 1/(As+B)(Cs+D)....(Ms+N)
        Dim SST() As String
        Dim tempstr As String
        Dim I As Integer, Ii As Integer
        Dim tempSingle As Single
        Dim temptdomain As String = ""
        SdomainString = ""
        TdomainString = ""
        itemNo = -1 'initial NPD(0)

        '----- mu ----------------------
        tempstr = ","
        ' A comma is the preferred separator, and a pipe is used only when the input has no comma.
        If Not s.Contains(",") Then tempstr = "|"
        SST = Split(s, tempstr)
        For I = 0 To SST.Length - 1
            Adder(SuLaplace.LaplaceSourceMM(SST(I)))
        Next
        ' If nothing was parsed, both domain strings are left empty and IL is not built.
        If itemNo = -1 Then Exit Sub
        Sort()
        '---- find ILT
        For Ii = 0 To itemNo
            tempSingle = NPD(Ii).expNas
            Smode(Ii) = NPD(Ii).Coefficients2String
            ' A negative term already supplies its own sign, so only a non-negative term needs a
            ' "+" joiner.
            If Mid(Smode(Ii), 1, 1) <> "-" Then
                If SdomainString <> "" Then
                    SdomainString &= "+" & Smode(Ii)
                Else
                    SdomainString = Smode(Ii)
                End If
            Else
                SdomainString &= Smode(Ii)
            End If

            ' The shift is cleared briefly so Smode records the unshifted expression, then
            ' restored before InverseLaplace reads the term.
            NPD(Ii).expNas = 0
            Smode(Ii) = NPD(Ii).Coefficients2String
            Debug.Print("Smode== " & Smode(Ii))

            NPD(Ii).expNas = tempSingle
            IL(Ii) = New InverseLaplace(NPD(Ii))


            IL(Ii).TimeDomainPrint()
            temptdomain = IL(Ii).TimeDomainString.Trim


            If Mid(temptdomain, 1, 1) <> "-" Then
                If TdomainString <> "" Then
                    TdomainString &= "+" & temptdomain
                Else
                    TdomainString = (temptdomain)
                End If
            Else
                TdomainString &= (temptdomain)
            End If
        Next
        Debug.Print("TdomainString==  " & TdomainString)
        Debug.Print("SdomainString==  " & SdomainString)
    End Sub

    Public Sub testValueAt()
        Dim t As Double
        Dim tempDbl As Double
        Dim I As Integer
        ' This samples t from 0 to 3 in steps of 0.01, giving 301 points.
        For I = 0 To 300
            t = I * 0.01
            tempDbl = ValueAt(t)


            Debug.Print("time=== " & t & "   value== " & tempDbl)
        Next
    End Sub
    Public Sub ValueAt(ByVal Bt As Double, ByVal Et As Double, ByVal point As Integer)
        ' For example, Bt=0, Et=1 and point=11 give dt=0.1, so both endpoints are sampled.
        Dim dt As Double = (Et - Bt) / (point - 1)
        Dim tempT As Double = Bt
        Dim value As Double

        For i As Integer = 1 To point

            value = ValueAt(tempT)
            Debug.Print("time=== " & tempT & "   value== " & value)
            tempT += dt
        Next
    End Sub

    Public Function ValueAt(ByVal t As Double) As Double
        Dim TT As Double
        Dim tempDD As Double
        Dim I As Integer
        ValueAt = 0
        If itemNo = -1 Then Exit Function
        For I = 0 To itemNo
            ' With expNas=-0.5 and t=0.3, TT is -0.2 and the term adds 0; it switches on at t=0.5.
            TT = t + NPD(I).expNas


            If TT >= 0 Then


                tempDD = IL(I).TimeDomainValue(TT)
                ' At the switching instant, half the value is taken, which gives the midpoint of
                ' the step.
                If TT = 0 Then
                    tempDD /= 2
                End If
            Else

                tempDD = 0
            End If

            ValueAt += tempDD
        Next


    End Function

    


    ''' <summary>
    ''' This bubble sort orders the terms by expNas, largest first.
    ''' </summary>
    Public Sub Sort()
        Dim tempNDP As NDPolynomial
        Dim i, j As Integer

        If itemNo < 1 Then Exit Sub
        For i = 0 To itemNo - 1
            For j = 0 To itemNo - 1 - i
                If NPD(j).expNas < NPD(j + 1).expNas Then
                    tempNDP = NPD(j)
                    NPD(j) = NPD(j + 1)
                    NPD(j + 1) = tempNDP
                End If
            Next
        Next
    End Sub

    Public Sub Adder(ByVal tempNDP As NDPolynomial)
        Dim I As Integer

        If itemNo = -1 Then
            itemNo += 1
            NPD(itemNo) = tempNDP
        Else

            For I = 0 To itemNo
                ' Terms with an equal shift are added and simplified, and the shift is reassigned
                ' so the merged slot keeps it.
                If NPD(I).expNas = tempNDP.expNas Then
                    NPD(I) += tempNDP
                    NPD(I).Simple()
                    NPD(I).expNas = tempNDP.expNas
                    Exit Sub
                End If
            Next
            itemNo += 1
            NPD(itemNo) = tempNDP

        End If
    End Sub

    Public Function Print(ByVal ss As String) As String
        ss &= Coefficients2String()
        Debug.Print(ss)
        Return ss
    End Function

    Public Function Coefficients2String() As String
        Dim ss As String = ""
        Dim ii As Integer
        If itemNo = -1 Then Return ss
        For ii = 0 To itemNo
            If ii = 0 Then
                ss &= NPD(ii).Coefficients2String()
            ElseIf NPD(ii).C > 0 Then
                ss &= "+" & NPD(ii).Coefficients2String()
            Else
                ss &= NPD(ii).Coefficients2String()
            End If
        Next
        Return ss
    End Function


End Class
