' Formats numbers for display and builds and rewrites two-port networks for Form1's circuit code.
' TwoPortsCircuit returns a sample netlist as ':'-ended segments of node, node, element and value,
' and sets the shared FlagMode and, in most cases, RefGround. TwoPortParameterConversion rewrites
' the shared zy.x matrix in place from one parameter set to another. comTflag uses it to get Z
' parameters. Like comGflag, it then replaces a flag branch in the ele array with impedances and
' controlled sources on extra nodes before handing off to another routine. NModify and Modifypp
' together shorten a Double to at most three fraction digits, with an E-k suffix for scaled values
' below one.
Option Strict Off
Option Explicit On
Imports MathNet.Numerics
Imports Microsoft.VisualBasic
Partial Public Class Form1
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Example 0.25: Str gives " .25" (length 4), so the loop runs once, a becomes 2.5 with k=1,
	''' and Modifypp builds 2.5 followed by E-1. Zero returns early, and a is ByVal, so scaling
	''' never touches the caller's value.
	''' </summary>
	Private Function NModify(ByVal a As Double) As String
		Dim Sign As Boolean
		
		Sign = False
		Dim k As Integer
		If a = 0 Then
			NModify = Trim(Str(a))
			Exit Function
		End If
		' Only the magnitude is processed; Sign restores the minus in whichever branch builds the
		' final string.
		If a < 0 Then
			a = -a
			Sign = True
		End If
		
		If (a < 1) Then
			' Str puts a leading space before positive numbers, so a length under 4 means at most
			' two fraction digits. For example, 0.5 gives " .5" and the result "0.5" with no
			' scaling.
			If Len(Str(a)) < 4 Then
				If Sign Then
					NModify = "-0" & Trim(Str(a))
				Else
					NModify = "0" & Trim(Str(a))
				End If
				Exit Function
			Else
				' k counts the multiplications and becomes the exponent; when the loop exits
				' early, a lies in [1,10).
				For k = 1 To 100
					a = a * 10
					If (a >= 1) Then Exit For
				Next 
				
			End If
		End If
		
		Dim Temp0 As String
		Dim Temp1() As String
		Dim Temp2() As String
		Dim j As Integer
		Temp0 = Str(a)
		Temp1 = Split(Temp0, ".")
		j = 3
		' No decimal point in Str(a) means a whole number, so a value scaled to exactly 5 with k=2
		' gives 5E-2.
		If UBound(Temp1) = 0 Then
			NModify = Trim(Str(a))
			If k <> 0 Then NModify = NModify & "E-" & Trim(k)
			If Sign Then NModify = "-" & NModify
			Exit Function
		End If
		NModify = 1
		' Rounds half up at the third fraction digit. If the fourth digit is 5 or more, 0.001 is
		' added and the string is re-split: 2.3456 becomes 2.3466 and Modifypp keeps 346, where
		' truncation alone would keep 345.
		If Len(Temp1(1)) > 3 Then
			If Val(Mid(Temp1(1), 4, 1)) > 4 Then
				a = a + 0.001
				Temp0 = Str(a)
				
				Temp2 = Split(Temp0, ".")
				If Mid(Temp2(1), 1, 3) = "0" Then
					j = 2
					If Mid(Temp2(1), 1, 2) = "0" Then
						j = 1
					End If
				End If
				NModify = Modifypp(Temp2, Sign, k)
				Exit Function
			End If
		End If
		' Fractions of three digits or fewer, or with a fourth digit under 5, are simply truncated
		' by Modifypp.
		NModify = Modifypp(Temp1, Sign, k)
	End Function
	
	'Extract substrings and convert name back to 0.2 or 2E-4
	Private Function Modifypp(ByRef p() As String, ByVal flag As Boolean, ByVal j As Integer) As String
		' p is Str(a) split at ".": p(0) is the integer part with Str's leading space, p(1) the
		' fraction. i is how many fraction digits to keep, at most 3. flag prefixes "-" and a
		' non-zero j appends "E-j".
		Dim i As Integer
		Dim temp0 As String
		
		i = 3
		Modifypp = 1
		If Mid(p(1), 1, 3) = "0" Then
			i = 2
			If Mid(p(1), 1, 2) = "0" Then
				i = 1
			End If
		End If
		
		' An integer part that is only the space Str emits for values such as " .5" gets an
		' explicit leading 0.
		If (p(0).Length() = 1 And Mid(p(0), 1, 1) = " ") Then
			If flag Then
				temp0 = "-0." & Mid(p(1), 1, i)
			Else
				temp0 = "0." & Mid(p(1), 1, i)
			End If
		Else
			If flag Then
				temp0 = "-" & Trim(p(0)) & "." & Mid(p(1), 1, i)
			Else
				temp0 = p(0) + "." + Mid(p(1), 1, i)
			End If
		End If
		' j is the exponent counted in NModify; zero means no scaling took place.
		If j = 0 Then
			Modifypp = temp0
		Else
			Modifypp = temp0 & "E-" & Trim(j)
		End If
	End Function
	
	'Build input netlist for two port circuit
	'str0=node1  node2 element number segment
	Private Function TwoPortsCircuit(ByVal Flag As Integer) As String
		' Z1/Z2, Y1/Y2, H1/H2 and T1/T2 entries each sit between a port node and node 0. The flag
		' cases (101, 102, 108, 109, 220, 221) instead insert the two-port as a single Zflag,
		' Hflag or Tflag element, whose numbers follow a leading 0. An unlisted Flag returns ""
		' and leaves FlagMode and RefGround unchanged.
		TwoPortsCircuit = ""
		
		Select Case Flag
			Case 1
				'Sample  figure 6c.3
				FlagMode = Mode.Zparameter
				TwoPortsCircuit = TwoPortsCircuit & ("1  0  Z1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("3 0  Z2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 20 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 R 40 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  3 R 30 :")
				
				RefGround = 0
			Case 2
				'Sample  figure 6c.2
				FlagMode = Mode.Zparameter
				TwoPortsCircuit = TwoPortsCircuit & ("1  0  Z1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("2 0  Z2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 4 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 R 3 :")
				
				RefGround = 0
				
			Case 101
				'Zflag
				FlagMode = Mode.Zflag
				TwoPortsCircuit = TwoPortsCircuit & ("1  0  acV 100cos(1w) : ")
				TwoPortsCircuit = TwoPortsCircuit & ("3 0  R 10 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  3  Zflag 0 40  j20  j30  50 :")
			Case 102
				'Zflag
				FlagMode = Mode.Zflag
				TwoPortsCircuit = TwoPortsCircuit & ("1  0  acV 2cos(1w+30) : ")
				TwoPortsCircuit = TwoPortsCircuit & ("1 2  R 2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0  Zflag 0 6  -j4  -j4  8 :")
				
				
			Case 3
				'Sample  figure 6c.7
				FlagMode = Mode.Yparameter
				TwoPortsCircuit = TwoPortsCircuit & ("0 1 Y1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("0 2  Y2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  0  R 4 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 R 8 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 2 :")
				
				RefGround = 0
				
			Case 4
				
				'Remember to export Y-parameter
				'Sample  figure 6c.5
				FlagMode = Mode.Yparameter
				TwoPortsCircuit = TwoPortsCircuit & ("0 1  Y1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("0 3  Y2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 2 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 R 4 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  3 R 6 :")
				
				RefGround = 0
			' Case 5, like 101, 102, 108 and 109, does not set RefGround, so it keeps whatever
			' value it held before.
			Case 5
				FlagMode = Mode.Yparameter
				TwoPortsCircuit = TwoPortsCircuit & ("0 1  Y1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("0 3  Y2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 8 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 R 2 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  3 R 4 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  3 Cccs 2 1 2 R 8 :")
				
			Case 6
				FlagMode = Mode.Yparameter
				TwoPortsCircuit = TwoPortsCircuit & ("0 1  Y1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("0 3  Y2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 6 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  0 R 3 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  3 R 2 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 Cccs 2 1 0 R 3 :")
				
				RefGround = 0
				
			Case 7
				'Sample  figure 6c.6
				FlagMode = Mode.Hparameter
				TwoPortsCircuit = TwoPortsCircuit & ("0 1  H1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("3 0  H2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 2 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 R 6 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  3 R 3 :")
				
				RefGround = 0
			Case 8
				'Remember to export H-parameter
				'Sample  figure 6c.1
				FlagMode = Mode.Hparameter
				TwoPortsCircuit = TwoPortsCircuit & ("0 1  H1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("2 0  H2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 3 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  0 R 2 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 R 5 :")
				
				RefGround = 0
				
			Case 108
				'Hflag
				FlagMode = Mode.Hflag
				TwoPortsCircuit = TwoPortsCircuit & ("1  0  acV 60cos(1w) : ")
				TwoPortsCircuit = TwoPortsCircuit & ("1 2  R 40 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("3 0  Thevenin : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  3  Hflag 0 1000 -2 10  0.0002 :")
			Case 109
				'Hflag Example 3_17
				FlagMode = Mode.Hflag
				TwoPortsCircuit = TwoPortsCircuit & ("2 0  R 50000 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("1 0  Thevenin : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1 2  Hflag 0 2000 0.0001 100  0.00001 :")
				
				
			Case 9
				FlagMode = Mode.Tparameter
				TwoPortsCircuit = TwoPortsCircuit & (" 2 3 Ccvs 3  1 2 R 10 :")
				TwoPortsCircuit = TwoPortsCircuit & ("1 0  T1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("3 0  T2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 10 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 R 20 :")
				
				RefGround = 0
			Case 10
				FlagMode = Mode.Tparameter
				TwoPortsCircuit = TwoPortsCircuit & ("1 0  T1 : ")
				TwoPortsCircuit = TwoPortsCircuit & ("3 0  T2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 1  2  R 2 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  0 R 4 :")
				TwoPortsCircuit = TwoPortsCircuit & (" 2  3 R 6 :")
				
				RefGround = 0
			Case 220
				'Tflag
				FlagMode = Mode.Tflag
				TwoPortsCircuit = TwoPortsCircuit & (" 1 0  acV 50cos(1w) :")
				TwoPortsCircuit = TwoPortsCircuit & ("1 2  R 10 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 2 3  Tflag 0 4 20 0.1 2 :")
				TwoPortsCircuit = TwoPortsCircuit & ("3 0 Thevenin : ")
				
				RefGround = 0
			Case 221
				'Tflag example
				FlagMode = Mode.Tflag
				TwoPortsCircuit = TwoPortsCircuit & (" 1 0  acV 14cos(1w) :")
				TwoPortsCircuit = TwoPortsCircuit & ("1 2  R 2 : ")
				TwoPortsCircuit = TwoPortsCircuit & (" 2 3  Tflag 0 5 10  .4 1 :")
				TwoPortsCircuit = TwoPortsCircuit & ("3 0  R 10 : ")
				
				RefGround = 0
		End Select
		
	End Function
	Private Sub Button26_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		
	End Sub
	'str0=node1  node2 element number segment
	Public Sub TwoPortParameterConversion(ByVal Cflag As String)
		' x is copied into w first because every case reads w while overwriting x; d is the
		' determinant of w. Each case writes a numerator matrix into x and a divisor into temp.
		' Example Z2Y with z11=5, z12=z21=2, z22=3: d=11, and x becomes 3, -2, -2, 5, each over
		' 11, the matrix inverse.
		zy.w11 = zy.x11
		zy.w12 = zy.x12
		zy.w21 = zy.x21
		zy.w22 = zy.x22
		
		zy.d = zy.w11 * zy.w22 - zy.w12 * zy.w21
		
		' Conversions listed together share one formula; Z2Y and Y2Z, for instance, are both plain
		' inversion. If Cflag matches no case, x keeps the copied values and is divided by
		' whatever temp already held.
		Select Case Cflag
			Case "Z2Y", "Y2Z", "H2G", "G2H", "T2I", "I2T"
				'z---> y
				'h----> g
				'g ----> H
				'T-----> I
				'i------>T
				
				zy.temp = zy.d
				zy.x11 = zy.w22
				zy.x12 = -zy.w12
				zy.x21 = -zy.w21
				zy.x22 = zy.w11
			Case "Z2H", "Y2G", "H2Z", "G2Y"
				'z------>h, y------>g
				'h ---> z, g ----> y
				zy.temp = zy.w22
				zy.x11 = zy.d
				zy.x12 = zy.w12
				zy.x21 = -zy.w21
				zy.x22 = 1
			Case "Z2G", "Y2H", "H2Y", "G2Z"
				'z,y ----> g,h
				'g-----> z,  h ----> y
				zy.temp = zy.w11
				zy.x11 = 1
				zy.x12 = -zy.w12
				zy.x21 = zy.w21
				zy.x22 = zy.d
			Case "Z2T", "T2Z"
				zy.temp = zy.w21
				zy.x11 = zy.w11
				zy.x12 = zy.d
				zy.x21 = 1
				zy.x22 = zy.w22
			Case "Z2I", "T2Y"
				zy.temp = zy.w12
				zy.x11 = zy.w22
				zy.x12 = -zy.d
				zy.x21 = -1
				zy.x22 = zy.w11
			Case "Y2T", "I2Z"
				zy.temp = zy.w21
				zy.x11 = -zy.w22
				zy.x12 = -1
				zy.x21 = -zy.d
				zy.x22 = -zy.w11
			Case "Y2I", "I2Y"
				zy.temp = zy.w12
				zy.x11 = -zy.w11
				zy.x12 = 1
				zy.x21 = zy.d
				zy.x22 = -zy.w22
				
			Case "H2T"
				zy.temp = zy.w21
				zy.x11 = -zy.d
				zy.x12 = -zy.w11
				zy.x21 = -zy.w22
				zy.x22 = -1
			Case "H2I"
				zy.temp = zy.w12
				zy.x11 = 1
				zy.x12 = -zy.w11
				zy.x21 = -zy.w22
				zy.x22 = zy.d
			Case "G2T"
				zy.temp = zy.w21
				zy.x11 = 1
				zy.x12 = zy.w22
				zy.x21 = zy.w11
				zy.x22 = zy.d
			Case "G2I"
				zy.temp = zy.w12
				zy.x11 = -zy.d
				zy.x12 = zy.w22
				zy.x21 = zy.w11
				zy.x22 = -1
			Case "T2H"
				zy.temp = zy.w22
				zy.x11 = zy.w12
				zy.x12 = zy.d
				zy.x21 = -1
				zy.x22 = zy.w21
			Case "I2H"
				zy.temp = zy.w11
				zy.x11 = -zy.w12
				zy.x12 = 1
				zy.x21 = -zy.d
				zy.x22 = -zy.w21
			Case "I2G"
				zy.temp = zy.w22
				zy.x11 = -zy.w21
				zy.x12 = -1
				zy.x21 = -zy.d
				zy.x22 = -zy.w12
		End Select
		' All four entries share the one divisor chosen above, so a zero divisor leaves no finite
		' result.
		zy.x11 = zy.x11 / zy.temp
		zy.x12 = zy.x12 / zy.temp
		zy.x21 = zy.x21 / zy.temp
		zy.x22 = zy.x22 / zy.temp
	End Sub
	' These subrutine can be put to subform as a function
	'Replace branch Tflag by its Z-parameter equivalent
	Public Sub comTflag()
		'Assume V1=signalI1+const V1 is new voltage source in branch Tflag
		'Z11=1/I1
		'Z22=V1/I1--->VPS
		'Z12=V2/I1--->CCVS1 controlled CCVS
		'Z21=V1----->CCVS2
		Debug.Print(" ======= begin   Tflag  ====== ")
		
		' n=4011 and j=4022 are the extra internal nodes the equivalent circuit hangs on.
		Dim j, k, n, L1, L2, L3 As Integer
		
		n = 4011
		Dim str1 As String
		Dim i, NoBack As Integer
		
		j = 4022
		' Keeps every element's original Name and Value before the Tflag slot is overwritten.
		For i = 0 To NoElement
			ele(i).NameBack = ele(i).Name
			ele(i).ValueBack = ele(i).Value
		Next 
		' The search does not stop at a match, so the last Tflag wins; with none, k stays 0 and
		' element 0 is used.
		For i = 0 To NoElement
			If ele(i).Name = "Tflag" Then
				k = i
			End If
		Next 
		
		L1 = ele(k).L1
		L2 = ele(k).L2
		L3 = ele(k).L3
		
		
		' Whatever zy.x holds is treated as T parameters and converted to Z parameters in place.
		TwoPortParameterConversion("T2Z")
		
		' New elements go into slots NoElement+1 to NoElement+3, so ele needs room for three more
		' entries.
		NoBack = NoElement
		
		' Z11 sits between port node L1 and internal node n, and Z22 between L2 and j.
		str1 = Str(L1) & "  " & Str(n) & "  Z " & com2String(zy.x11)
		
		Debug.Print(" Z11= " + str1)
		
		aParseEleString(str1, ele(NoBack + 1))
		
		'Get Z22
		str1 = Str(L2) & "  " & Str(j) & "  Z " & com2String(zy.x22)
		
		Debug.Print(" Z22= " + str1)
		
		aParseEleString(str1, ele(NoBack + 2))
		
		
		'Get Z12
		str1 = Str(n) & "  " & Str(L3) & "  Ccvs  " & com2String(zy.x12)
		
		' Ccvs1 runs from n to L3 with factor Z12, and its trailing fields repeat the Z22 branch
		' (L2 to j) whose current controls it. Ccvs2 mirrors this with Z21, controlled by the Z11
		' branch, so each port sees its own impedance plus a source driven by the other port's
		' current.
		str1 = str1 & Str(L2) & "  " & Str(j) & " Z " & com2String(zy.x22)
		Debug.Print(" Ccvs1= " + str1)
		
		aParseEleString(str1, ele(NoBack + 3))
		
		'Get Z21
		str1 = Str(j) & "  " & Str(L3) & "  Ccvs  " & com2String(zy.x21)
		str1 = str1 & Str(L1) & "  " & Str(n) & " Z " & com2String(zy.x11)
		Debug.Print(" Ccvs2= " + str1)
		' The Tflag element itself becomes Ccvs2, so only three slots are added.
		aParseEleString(str1, ele(k))
		
		
		NoElement = NoElement + 3
		' NoElement is raised to include the three new elements before
		' comNodeAnalysisSuperpositionSource runs.
		comNodeAnalysisSuperpositionSource()
	End Sub
	
	' These subrutine can be put to subform as a function
	'Replace branch Gflag by its equivalent elements
	Public Sub comGflag()
		'V1=C11*I1+C12*V2
		'I2-C22V2+c21I1 'Suposed C22=0
		'h11=1/c11
		'H22=1/c22
		'H12=-c12/c22------> c22=1
		'H21=c21/c11--------> c12=0
		'
		'Z11=I11-->VCS1
		'Z22=V2
		'Z12=0
		'Z21=V1---->Vcvs1-->VCS1
		
		Debug.Print(" ======= begin   Gflag  ====== ")
		Dim j, k, L1, L2, L3 As Integer
		
		Dim str1 As String
		Dim i, NoBack As Integer
		
		' Uses the same backup and last-match search as comTflag. No conversion is called here, so
		' zy.x must already hold the values used below.
		For i = 0 To NoElement
			ele(i).NameBack = ele(i).Name
			ele(i).ValueBack = ele(i).Value
		Next 
		For i = 0 To NoElement
			If ele(i).Name = "Gflag" Then
				k = i
			End If
		Next 
		L1 = ele(k).L1
		L2 = ele(k).L2
		L3 = ele(k).L3
		
		
		
		'2  0  Gflag 4311 1022 I =1 V 1vd10     G22 0_5 V 2vb20
		
		'Get H11
		zy.x11 = 1 / zy.x11
		
		
		' zy.x11 has just been inverted in place, so calling this again without reloading zy would
		' invert it back.
		NoBack = NoElement
		
		' j=4311 is the internal node between the L2-side impedance and the Vcvs.
		j = 4311
		
		' The first impedance bridges L1 and L3 with the inverted x11.
		str1 = Str(L1) & "  " & Str(L3) & "  Z " & com2String(zy.x11)
		
		Debug.Print(" H11= " + str1)
		
		aParseEleString(str1, ele(NoBack + 1))
		
		'Get Z22
		str1 = Str(L2) & "  " & Str(j) & "  Z " & com2String(zy.x22)
		
		Debug.Print(" H22= " + str1)
		aParseEleString(str1, ele(NoBack + 2))
		
		
		'Z12=0
		'Get VCS
		str1 = Str(j) & "  " & Str(L3) & "  Vcvs  " & com2String(zy.x21)
		
		' The Vcvs runs from j to L3 with factor x21, controlled by the voltage across L1 and L3.
		str1 = str1 & Str(L1) & "  " & Str(L3)
		Debug.Print(" Vcvs1= " + str1)
		aParseEleString(str1, ele(NoBack + 3))
		'Modify Cccs
		str1 = Str(L1) & "  " & Str(L3) & "  Cccs  " & com2String(zy.x12)
		
		' The Gflag slot becomes a Cccs between L1 and L3 with factor x12, controlled by the
		' current in the L2-to-j impedance.
		str1 = str1 & Str(L2) & "  " & Str(j) & " Z " & com2String(zy.x22)
		Debug.Print(" Cccs1= " + str1)
		aParseEleString(str1, ele(k))
		
		
		NoElement = NoElement + 3
		' comThevenin runs next here, where comTflag calls comNodeAnalysisSuperpositionSource.
		comThevenin()
	End Sub
End Class
