Imports System.Math
Module HGnY_Functions
   ''' <summary>
   ''' MFn is not used here; with SIB = 30 the result is about 2.4.
   ''' </summary>
   Function fYTBH(ByVal SIB As Double, ByVal MFn As String) As Double
      'at B.H. for spp with SII between 26 and 39
      fYTBH = 10.5513 + (-1 * 0.7565) * SIB + 0.0339 * (SIB ^ 1.7826)
   End Function
   Function fDH(ByVal SIB As Double, ByVal BHAge As Double, ByVal MFn As String) As Double
      If BHAge > 2 Then
         ' The fYTBH expression is repeated inline, so changing fYTBH does not change this. The
         ' first factor uses the same expression plus 50, so at BHAge = 50 the two factors cancel
         ' and DH equals SIB.
         fDH = SIB * ((1.0 - Exp(-0.0192 * (60.5513 + (-1 * 0.7565) * SIB + 0.0339 * (SIB ^ 1.7826) + 1.0))) ^ (-1.076)) * ((1.0 - Exp(-0.0192 * (BHAge + (10.5513 + (-1 * 0.7565) * SIB + 0.0339 * (SIB ^ 1.7826) + 1.0)))) ^ 1.076)
      Else
         fDH = 0
      End If
   End Function
   Function fAH(ByVal DH As Double, ByVal ICK As Integer, ByVal MFn As String) As Double
      ' Assigning Nothing to a Double gives 0, which is returned for any unrecognised MFn.
      fAH = Nothing
      If MFn = "1997-HW" Then
         fAH = (-1 * 0.465739) + (DH * 0.94505)
      ElseIf MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then
         If ICK > 0 Then
            fAH = (-1 * 0.397905) + (DH * 0.962011)
         Else
            fAH = (-1 * 0.751988) + (DH * 0.965373)
         End If
      End If
   End Function
   Function fTD(ByVal AH As Double, ByVal SIB As Double, ByVal MFn As String) As Double
      Dim A1 As Double
      Dim A2 As Double
      Dim A3 As Double
      Dim B3 As Double
      fTD = Nothing
      If MFn = "1997-HW" Then 'Found on page 18 of HWT3
         fTD = 0.357182 * (AH ^ 1.338085)
      ElseIf MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then 'Found on page 26 of HWT3
         A1 = 0.306813
         A2 = 0.000443
         A3 = 1.671265
         B3 = -0.017015
         ' Both the multiplier and the exponent depend on SIB; at SIB = 30 this is about 0.320 *
         ' AH ^ 1.161.
         fTD = (A1 + SIB * A2) * AH ^ (A3 + SIB * B3)
      End If
   End Function
   Function fTF(ByVal TD As Double, ByVal SP1 As String, ByVal MFn As String) As Double
      'Estimates TF as a function of TD.
      Dim A1 As Double
      Dim A2 As Double
      Dim A3 As Double
      Dim A4 As Double
      Dim SCK As Double
      Dim SBT As Double
      Dim Predict As Double
      fTF = Nothing

      If MFn = "1997-HW" Then 'Found on page 19 of HWT3
         fTF = 10 ^ (5.126578 - 1.611001 * Log10(TD))
      ElseIf MFn = "2005-HW" Then
         fTF = 10 ^ (5.20480 - 1.68800 * Log10(TD))
      ElseIf MFn = "2005-HW-SPP" Then 'Found on page 26 of HWT3
         ' A species code not listed below leaves SCK and SBT at 0, the same as RM and WB.
         If SP1 = "RO" Or SP1 = "WA" Or SP1 = "SM" Or SP1 = "YB" Or SP1 = "AB" Then
            SCK = 1     'check if species mixture does NOT include other
            SBT = 0     'hardwood species (other than RO, WA, SM, WB, YB)
         ElseIf SP1 = "LA" Or SP1 = "TA" Then 'Less
            SCK = 0
            SBT = 1
         ElseIf SP1 = "RM" Or SP1 = "WB" Then
            SCK = 0
            SBT = 0
         End If
         A1 = 5.155702
         A2 = -1.68804
         A3 = 0.048983
         A4 = 0.116856
         ' TD must be positive: Log10(0) makes the result infinite, and a negative TD gives NaN.
         Predict = A1 + A2 * (Log10(TD)) + A3 * SCK + A4 * SBT
         fTF = 10 ^ Predict
      End If
   End Function
   Function fTFt(ByVal TF As Double, ByVal TD As Double, ByVal TBA As Double, ByVal SP1 As String, ByVal MFn As String) As Double
      Dim TFx As Double
      If TF = 0 Then
         ' Inverse of fTBA, used when no TF is given; TD = 20 and TBA = 25 give TF of about 795.8.
         TF = TBA / ((TD ^ 2.0) * 0.00007854)
      End If
      TFx = fTF(TD, SP1, MFn)
      ' The result never exceeds the fTF value for this TD.
      If TF > TFx Then
         fTFt = TFx
      Else
         fTFt = TF
      End If
   End Function

   Function fTBA(ByVal TD As Double, ByVal TF As Double, ByVal MFn As String) As Double
      'Estimates in-place TBA/acres as function of TD and TF.
      fTBA = 0.00007854 * TD ^ 2.0 * TF
   End Function
   Function fMH(ByVal TD As Double, ByVal AH As Double, ByVal ICK As Integer, ByVal MFn As String) As Double
      ' Purpose: The purpose of this subroutine is to compute estimates
      '         of average height of removed trees as a function of average
      '          height of trees in the stand based on the mortality stand
      '          table.
      '
      ' Subprogram
      '
      '     Called by: MODEL/EM
      '     Calls:     none
      '
      ' Common Variable Initialization:
      '
      '        AH: I                  I            IR
      '        MH:            I          O
      fMH = Nothing
      If MFn = "1997-HW" Then   'Updated 24APRIL06.
         ' The factor (1 + e^-kTD)^p is above 1, so MH always exceeds AH when AH and TD are
         ' positive.
         fMH = AH * ((1.0 + Exp((0.197080469 * (-1 * TD)))) ^ 0.489554121)
      ElseIf MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then 'Updated 13JUNE08. 23JULY08.
         If ICK > 0 Then
            fMH = AH * ((1.0 + Exp((0.203454 * (-1 * TD)))) ^ 0.51093)
         Else
            fMH = AH * ((1.0 + Exp((0.298815 * (-1 * TD)))) ^ 0.840933)
         End If
      End If
   End Function
   Function fMHx(ByVal AH As Double, ByVal MH As Double) As Double
      ' Inverts only the 2005 ICK > 0 branch of fMH (1.957... = 1 / 0.51093) and returns the TD
      ' implied by MH / AH; MH must exceed AH or the logarithm fails.
      fMHx = Math.Log((MH / AH) ^ 1.9572152741079991 - 1.0) / -0.203454
   End Function
   Function fMD(ByVal TD As Double, ByVal ICK As Integer, ByVal MFn As String) As Double
      ' Purpose: The purpose of this subroutine is to compute estimates
      '         of average DBH of removal trees as a function of average
      '          DBH in the stand, as well as the absolute estimate of
      '          number of trees 4.5 inches and greater per acre in the
      '          removals.
      '
      ' Subprogram
      '
      '     Called by: MODEL/EM
      '     Calls:     none
      '
      ' Common Variable Initialization:
      '
      '        MD:            I          O            I
      '        TD: I          O            O            I
      '       MDZ:                                  OR
      '      MDZ1:                           I          I
      fMD = Nothing
      If MFn = "1997-HW" Then   'Updated 24APRIL06.
         fMD = 5.9041 + (TD * 0.76293)
      ElseIf MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then 'Updated 13JUNE08. 23JULY08.
         Dim MDZ1 As Double
         If ICK > 0 Then
            MDZ1 = (1.0 + Exp((0.300412 * (-1 * TD)))) ^ 3.328653
         Else
            MDZ1 = (1.0 + Exp((0.209496 * (-1 * TD)))) ^ 2.516098
         End If
         ' MDZ1 is above 1, so MD exceeds TD for positive TD.
         fMD = TD * MDZ1
      End If
   End Function
   Function fMDx(ByVal TD As Double, ByVal MD As Double) As Double
      ' Inverts the 2005 ICK > 0 branch of fMD (0.30042... = 1 / 3.328653) and returns the TD
      ' implied by MD / TD.
      fMDx = Math.Log((MD / TD) ^ 0.3004218222806643 - 1.0) / -0.300412
   End Function
   Function fMF(ByVal TD As Double, ByVal TF As Double, ByVal ICK As Integer, ByVal MFn As String) As Double
      ' Purpose: The purpose of this subroutine is to compute estimates
      '         of percent crown of removed trees.
      '
      ' Subprogram
      '
      '     Called by: MODEL/EM
      '     Calls:     none
      '
      ' Common Variable Initialization:
      '
      '        MF: I             O      I          O
      '        TD:          I                     I
      '        TF:
      fMF = Nothing
      If MFn = "1997-HW" Then 'Updated 24APRIL06.
      ElseIf MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then ''Updated 13JUNE08. 23JULY08.
         Dim MFZ1 As Double
         If ICK > 0 Then
            MFZ1 = (1.0 - Exp((0.352694 * (-1 * TD)))) ^ 20.322701
         Else
            MFZ1 = (1.0 - Exp((0.201679 * (-1 * TD)))) ^ 5.836399
         End If
         ' For positive TD, MFZ1 lies between 0 and 1, so MF stays below TF.
         fMF = TF * MFZ1
      End If
   End Function
   Function fMFx(ByVal TF As Double, ByVal MF As Double) As Double
      ' ^ binds tighter than unary minus, so this is 1 - (MF / TF) ^ (1 / 20.322701); inverts the
      ' 2005 ICK > 0 branch of fMF.
      fMFx = Math.Log((-(MF / TF) ^ 0.049206057797140254) + 1) / -0.352694
   End Function
   Function fMBA(ByVal TD As Double, ByVal TBA As Double, ByVal ICK As Integer, ByVal MFn As String) As Double
      'Estimates MBA and computes estimate number of large trees per ac removed.
      ' Purpose: The purpose of this subroutine is to compute estimates
      '         of basal area per acre of removed trees and removed trees
      '          per acre.
      '
      ' Subprogram
      '
      '     Called by: MODEL/EM
      '     Calls:     none
      '
      ' Common Variable Initialization:
      '
      '       MBA:            I         O      I          O
      '        TD: I          O         O       I          I
      '       TBA: I                              I
      '      MTPA:           I          O                O
      '       MDZ:           I          O
      fMBA = Nothing
      If MFn = "1997-HW" Then   'Updated 24APRIL06.
         fMBA = (1 - EXP((-0.374584768 * TD))) ^ 10.855823566
      ElseIf MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then 'Updated 13JUNE08. 23JULY08.
         If ICK > 0 Then
            fMBA = (1 - EXP((-0.532097 * TD))) ^ 57.391984
         Else
            fMBA = (1 - EXP((-0.338262 * TD))) ^ 7.442224
         End If
      End If
      ' Also applied for an unrecognised MFn, where the factor is 0 and so is the result.
      fMBA = TBA * fMBA
   End Function
   Function fMBAx(ByVal TBA As Double, ByVal MBA As Double) As Double
      ' Inverts the 2005 ICK > 0 branch (0.017424... = 1 / 57.391984) and returns the TD implied
      ' by MBA / TBA.
      fMBAx = Math.Log((-(MBA / TBA) ^ 0.017424036081415132) + 1) / -0.532097
   End Function
   Function fBH(ByVal MD As Double, ByVal MH As Double, ByVal ICK As Integer, ByVal MFn As String) As Double
      ' Purpose: The purpose of this subroutine is to compute estimates
      '         of average height of live trees as a function of average
      '          height of trees in the stand based on the mortality stand
      '          table.
      '
      ' Subprogram
      '
      '     Called by: MODEL/EM
      '     Calls:     none
      '
      ' Common Variable Initialization:
      '
      '        BH: I                         I            O
      '        MH:            I          O
      '      BHX1:                           I
      fBH = Nothing
      If MFn = "1997-HW" Then   'Updated 24APRIL06.
         fBH = MH * ((1 + Exp(-0.143387893 * MD)) ^ 0.377415145)
      ElseIf MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then 'Updated 13JUNE08. 23JULY08.
         If ICK > 0 Then
            ' Uses MD, not TD, so fBHx returns an MD value.
            fBH = MH * ((1 + Exp(-0.116309 * MD)) ^ 0.759465)
         Else
            fBH = MH * ((1 + Exp(-0.088345 * MD)) ^ 0.556279)
         End If
      End If
   End Function
   Function fBHx(ByVal MH As Double, ByVal BH As Double) As Double
      ' 1.31671... = 1 / 0.759465; BH must exceed MH for a real result.
      fBHx = Math.Log(((BH / MH) ^ 1.3167163727097366) - 1) / -0.116309
   End Function
   Function fBD(ByVal MD As Double, ByVal ICK As Integer, ByVal MFn As String) As Double
      ' Purpose: The purpose of this subroutine is to compute estimates
      '         of average DBH of live trees as a function of average
      '          DBH in the stand, as well as the absolute estimate of
      '          number of trees 4.5 inches and greater per acre remaining.
      '
      ' Subprogram
      '
      '     Called by: MODEL/EM
      '     Calls:     none
      '
      ' Common Variable Initialization:
      '
      '        BD: I          O           O            I
      '        MD: I          O            I
      '          :
      '      BD1:
      '      BD2:
      '      BDZ:                                  OR
      '      BDZ1:                           O          O
      fBD = Nothing
      If MFn = "1997-HW" Then   'updated 24APRIL06.
         fBD = (MD * 0.832332) + 5.214265
      End If
      ' A separate If rather than ElseIf; this behaves the same because MFn cannot match both
      ' tests.
      If MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then  'upDATeD 06APRIL06. 13JUNE08. 23JULY08
         Dim BDZ1 As Double
         If ICK > 0 Then
            BDZ1 = (1 + Exp(-0.110443 * MD)) ^ 3.517808
         Else
            BDZ1 = (1 + Exp(-0.068190 * MD)) ^ 1.824495
         End If
         fBD = MD * BDZ1
      End If
   End Function
   Function fBDx(ByVal MD As Double, ByVal BD As Double) As Double
      ' Inverts the 2005 ICK > 0 branch (0.28426... = 1 / 3.517808) and returns the implied MD.
      fBDx = Math.Log(((BD / MD) ^ 0.2842679304839832) - 1) / -0.110443
   End Function
   Function fBBA(ByVal MD As Double, ByVal MBA As Double, ByVal ICK As Integer, ByVal MFn As String) As Double
      ' Purpose: The purpose of this subroutine is to compute estimates
      '         of basal area per acre of live trees and live trees per acre.
      '
      ' Subprogram
      '
      '     Called by: MODEL/EM
      '     Calls:     none
      '
      ' Common Variable Initialization:
      '
      '       BBA: I                         I            O
      '        MD: I          O            I
      '       MBA: I                         I
      '      BBA1:
      '      BBA2:
      '      BDZ:                                                       OR
      '      BDZ1:                                           I          I
      '     BTPA: I                                                     O
      fBBA = Nothing
      'Check to see if calculations correspond to TD estimate.
      If MFn = "1997-HW" Then   'Updated 24APRIL06.
         fBBA = (1 - EXP((-0.3994689 * MD))) ^ 143.75231029
      ElseIf MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then 'Updated 13JUNE08. 23JULY08.
         If ICK > 0 Then
            fBBA = (1 - EXP((-0.176860 * MD))) ^ 44.453166
         Else
            fBBA = (1 - EXP((-0.146275 * MD))) ^ 21.398758
         End If
      End If
      ' The factor lies between 0 and 1 for positive MD, so BBA stays below MBA.
      fBBA = MBA * fBBA
   End Function
   Function fBBAx(ByVal MBA As Double, ByVal BBA As Double) As Double
      ' Inverts the 2005 ICK > 0 branch (0.02249... = 1 / 44.453166) and returns the implied MD.
      fBBAx = Math.Log((-(BBA / MBA) ^ 0.02249558557876395) + 1) / -0.17686
   End Function
   Function fBF(ByVal MD As Double, ByVal MF As Double, ByVal ICK As Integer, ByVal MFn As String) As Double
      ' Purpose: The purpose of this subroutine is to compute estimates
      '         of average live crown ratio as a function of the number
      '          of trees per acre removed.
      '
      ' Subprogram
      '
      '     Called by: MODEL/EM
      '     Calls:     none
      '
      ' Common Variable Initialization:
      '
      '        BF: I             O      I          O
      '        MD: I          O                     I
      '        MF:                         I
      '      BFX1:                         I
      fBF = Nothing
      If MFn = "1997-HW" Then   'Updated 24APRIL06.
      ElseIf MFn = "2005-HW" Or MFn = "2005-HW-SPP" Then 'Updated 13JUNE08. 23JULY08.
         Dim BFZ1 As Double
         If ICK > 0 Then
            BFZ1 = (1 - EXP((-0.155644 * MD))) ^ 45.877877
         Else
            BFZ1 = (1 - EXP((-0.112841 * MD))) ^ 18.010694
         End If
         fBF = MF * BFZ1
      End If
   End Function
   Function fBFx(ByVal MF As Double, ByVal BF As Double) As Double
      ' Inverts the 2005 ICK > 0 branch (0.02179... = 1 / 45.877877) and returns the implied MD.
      fBFx = Math.Log((-(BF / MF) ^ 0.021796998147930867) + 1) / -0.155644
   End Function
   Function fdTD(ByVal SIB As Double, ByVal TBA As Double, ByVal SP1 As String, ByVal MFn As String) As Double
      'fDTD is called only when SP1 is a hardwood species.
      Dim A1 As Double
      Dim A2 As Double
      Dim A3 As Double
      Dim A4 As Double
      Dim A5 As Double
      Dim A6 As Double
      Dim SCK As Double
      Dim SBT As Double
      fdTD = Nothing
      If MFn = "1997-HW" Then
         A1 = -0.717880
         A2 = 0.183536
         A3 = -0.006150
         A4 = -0.001410
         fdTD = (A1 + SIB * A2) * Exp((A3 + SIB * A4) * TBA)
      ElseIf MFn = "2005-HW" Then
         A1 = -0.557823
         A2 = 0.172822
         A3 = -0.030346
         A4 = -0.000595
         fdTD = (A1 + SIB * A2) * Exp((A3 + SIB * A4) * TBA)
      ElseIf MFn = "2005-HW-SPP" Then 'Get SCK and SBT if SP1 NEQ soft to start.
         'Note: If SP1 IS soft, skip to a1.
         'See subroutine HW2 for FORTRAN-like if statements.
         'Changed 08SEPT08.
         If SP1 = "RO" Or SP1 = "WA" Or SP1 = "SM" Or SP1 = "YB" Or SP1 = "AB" Then
            SCK = 1     'check if species mix does NOT include other
            SBT = 0     'hardwood species (other than RO, WA, SM, WB, YB)
         ElseIf SP1 = "LA" Or SP1 = "TA" Then 'Less
            SCK = 0
            SBT = 1
         ElseIf SP1 = "RM" Or SP1 = "WB" Then
            SCK = 0
            SBT = 0
         End If
         A1 = 0.663631
         A2 = 0.097132
         A3 = -0.062518
         A4 = 0.000496
         A5 = 0.306196
         A6 = 0.515384
         ' The species offsets are added outside the exponential term, so they do not shrink as
         ' TBA grows.
         fdTD = (A1 + SIB * A2) * Exp((A3 + SIB * A4) * TBA) _
                         + A5 * SCK + A6 * SBT
      End If
   End Function
   Function AITDPC(ByVal TD As Double, ByVal ISD As Double) As Double
      ' Returns the new TD, not only the increment; TD = 10 and ISD = 5 give 14.222.
      AITDPC = TD + (0.261 * TD + 0.456 * ISD - 0.668)
   End Function
   Function AITDCT(ByVal TD As Double, ByVal IBA As Double) As Double
      ' TD = 10 and IBA = 20 give 13.224.
      AITDCT = 2.204 + 1.066 * TD + 0.01802 * IBA
   End Function
   Function fRemRatPCT(ByVal TD As Double, ByVal ISD As Double) As Double
      ' Natural logarithm, so TD must be positive; TD = 10 and ISD = 20 give about 56.96. The
      ' result is not limited to any range.
      fRemRatPCT = 114.82644 + -1.0858771 * ISD + -15.698853 * Math.Log(TD)
   End Function
   Function fRemRatCT(ByVal TD As Double, ByVal IBA As Double) As Double
      ' Natural logarithm, so TD must be positive; TD = 10 and IBA = 20 give about 50.29.
      fRemRatCT = -14.714223 + 0.667001 * IBA + 22.438357 * Math.Log(TD)
   End Function
End Module
