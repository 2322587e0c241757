''' <summary>
''' Projects a stand through time from one tab-separated input line and returns the results as a
''' 25-by-25 table of Doubles, one row per step. HGnY parses the line, fills in a default site
''' index, picks a starting ln_ITH on a 5-unit grid, then loops: it updates stand-level diameter,
''' stems and basal area, derives merchantable values (TOT2MERCH) and sawlog values (MERCH2SAW),
''' computes volumes (Volume) and stores a row. Up to two thinnings, triggered by ln_ITH or diameter
''' thresholds, go through ADJUST. A thinning adds a second row at the same ln_ITH, and STRVOL
''' carries pre-thinning volumes into the next row as cumulative removed volume. With metric flag
''' "N", inputs are converted by IMPIN and output rows are converted back at the end.
''' </summary>
Module HGnY_Subroutines
    ''' <summary>
    ''' Results come back only through the ByRef arguments: mTable receives the whole table, mPLOT
    ''' the first input field and mYTBH the fYTBH value. MFn selects the model variant and is passed
    ''' to every model function.
    ''' </summary>
    Public Sub HGnY(ByVal ls_LineInput As String, Optional ByVal MFn As String = "2005-HW-SPP", Optional ByRef mTable As Object = "NIL", Optional ByRef mPLOT As Integer = 1, Optional ByRef mYTBH As Double = 0)
        Dim ln_ST(25, 25) As Double
        ' The line needs at least 19 tab-separated fields (indices 0 to 18) or the indexing
        ' throws. Val turns blank or non-numeric fields into 0, and 0 means "not used" for the
        ' thinning inputs.
        Dim ls_Fields() As String = Split(ls_LineInput, vbTab)
        Dim mPLOT_temp As Integer = Val(ls_Fields(0))
        Dim ls_ip_METRIC As String = ls_Fields(1)
        Dim ls_ip_volumeFN As String = ls_Fields(2)
        Dim ls_ip_SPECIES As String = ls_Fields(3)
        Dim li_ip_CLASS As Integer = Val(ls_Fields(4))
        Dim ln_ip_SI As Double = Val(ls_Fields(5))
        Dim ln_TF As Double = Val(ls_Fields(6))
        Dim ln_ip_IX1 As Double = Val(ls_Fields(7))
        Dim ln_ip_IX2 As Double = Val(ls_Fields(8))
        Dim ln_ip_ITHE As Double = Val(ls_Fields(9))
        Dim ln_ip_RDBH As Double = Val(ls_Fields(10))
        Dim ln_ip_ITH1 As Double = Val(ls_Fields(11))
        Dim ln_ip_ITH2 As Double = Val(ls_Fields(12))
        Dim ln_ip_TDBH1 As Double = Val(ls_Fields(13))
        Dim ln_ip_TDBH2 As Double = Val(ls_Fields(14))
        Dim ln_IBA As Double = Val(ls_Fields(15))
        Dim ln_ip_IBA2 As Double = Val(ls_Fields(16))
        Dim ln_ip_ISD As Double = Val(ls_Fields(17))
        Dim ln_ip_STOCK As Double = Val(ls_Fields(18))

        Dim ln_AH As Double
        Dim ln_DH As Double
        Dim ln_TD As Double
        Dim ln_TBA As Double
        Dim ln_MH As Double
        Dim ln_MD As Double
        Dim ln_MF As Double
        Dim ln_MBA As Double
        Dim ln_BH As Double
        Dim ln_BD As Double
        Dim ln_BF As Double
        Dim ln_BBA As Double
        Dim ln_TV As Double
        Dim ln_MV As Double
        Dim ln_BV As Double
        Dim ln_IAVOL As Double
        Dim ln_T1 As Double
        Dim ln_ITH As Double
        Dim ln_dTD As Double
        Dim ln_SP As Double
        Dim ln_DITV As Double
        Dim ln_DIMV As Double
        Dim ln_DIBV As Double
        Dim ln_SFITV As Double
        Dim ln_SFIMV As Double
        Dim ln_SFIBV As Double
        Dim ll_vol_saved As Integer
        Dim li_ICK As Integer
        Dim li_k As Integer
        Dim LN As Integer, J As Integer

        Dim lr_bd_limit As Double
        ' The cut-off is used only in MERCH2SAW: a merchantable diameter at or below it zeroes all
        ' sawlog values for that step.
        If MFn = "1997-HW" Then 'LOG LENGTH ADJUSTMENT FACTOR
            lr_bd_limit = 11
        Else
            lr_bd_limit = 15
        End If
        Dim ls_pre_ct_sawlog As String, ls_pre_pct_merch As String
        ' The "T"/"F" flags are shared with TOT2MERCH and MERCH2SAW. "F" makes the next call keep
        ' the previous diameter, stems and basal area, and that call resets the flag to "T".
        ls_pre_pct_merch = "T" : ls_pre_ct_sawlog = "T"
        'variable initializations
        ln_TD = 0
        ln_MD = 0
        ln_BD = 0
        ln_AH = 0
        ln_MH = 0
        ln_BH = 0
        ln_TF = 0
        ln_MF = 0
        ln_BF = 0
        ln_TBA = 0
        ln_MBA = 0
        ln_BBA = 0
        ln_TV = 0
        ln_MV = 0
        ln_BV = 0
        ln_IAVOL = 0
        ln_T1 = 0
        ln_DH = 0
        ln_ITH = 0
        ln_dTD = 0
        ln_SP = 0
        ln_DITV = 0
        ln_DIMV = 0
        ln_DIBV = 0
        ll_vol_saved = 0
        li_ICK = 0
        ' Stocking is entered as a percent and used as a fraction: 80 becomes 0.8. It scales the
        ' basal area and stem columns stored in the table and every volume from Volume.
        ln_ip_STOCK = ln_ip_STOCK / 100

        ' A site index of 0 is replaced from the species/class table. An unlisted class exits at
        ' once and leaves mTable, mPLOT and mYTBH as they were. An unlisted species keeps a site
        ' index of 0 and carries on.
        If ln_ip_SI = 0 Then
            If ls_ip_SPECIES = "RO" Or ls_ip_SPECIES = "WA" Or ls_ip_SPECIES = "SM" Or ls_ip_SPECIES = "YB" Or ls_ip_SPECIES = "AB" Then
                If li_ip_CLASS = 1 Then
                    ln_ip_SI = 9.3
                ElseIf li_ip_CLASS = 2 Then
                    ln_ip_SI = 13.2
                ElseIf li_ip_CLASS = 3 Then
                    ln_ip_SI = 17.2
                ElseIf li_ip_CLASS = 4 Then
                    ln_ip_SI = 21.8
                ElseIf li_ip_CLASS = 5 Then
                    ln_ip_SI = 28.3
                Else
                    Exit Sub
                End If
            ElseIf ls_ip_SPECIES = "LA" Or ls_ip_SPECIES = "TA" Then
                If li_ip_CLASS = 1 Then
                    ln_ip_SI = 8.6
                ElseIf li_ip_CLASS = 2 Then
                    ln_ip_SI = 11.6
                ElseIf li_ip_CLASS = 3 Then
                    ln_ip_SI = 14.6
                ElseIf li_ip_CLASS = 4 Then
                    ln_ip_SI = 17.5
                ElseIf li_ip_CLASS = 5 Then
                    ln_ip_SI = 20.5
                ElseIf li_ip_CLASS = 6 Then
                    ln_ip_SI = 23.8
                Else
                    Exit Sub
                End If
            ElseIf ls_ip_SPECIES = "RM" Or ls_ip_SPECIES = "WB" Then
                If li_ip_CLASS = 1 Then
                    ln_ip_SI = 9.5
                ElseIf li_ip_CLASS = 2 Then
                    ln_ip_SI = 13.9
                ElseIf li_ip_CLASS = 3 Then
                    ln_ip_SI = 18.8
                ElseIf li_ip_CLASS = 4 Then
                    ln_ip_SI = 25.9
                Else
                    Exit Sub
                End If
            End If
        End If

        ' Rows and columns are used from index 1. Row 0 and column 0 stay 0, and unused rows stay
        ' all zero, which the metric back-conversion relies on.
        For LN = 1 To 25
            For J = 1 To 25
                ln_ST(LN, J) = 0
            Next
        Next LN

        ' With "N" the inputs are in imperial units and are converted before modelling. IMPIN does
        ' not take the second diameter threshold, so it is scaled from inches to cm here.
        If ls_ip_METRIC = "N" Then
            IMPIN(ln_TF, ln_ip_IX1, ln_ip_IX2, ln_TD, ln_ip_RDBH, ln_ip_TDBH1, ln_ip_ISD, li_ip_CLASS, ln_ip_SI)
            ln_ip_TDBH2 = ln_ip_TDBH2 * 2.54
        End If

        ' Counting down by 5 and adding 5 back gives a start in (0, 5] on the same 5-step grid as
        ' the end value. For example, 37 gives 2 and 40 gives 5, so the last step lands exactly on
        ' ln_ip_ITHE.
        If ln_ip_ITHE <> 0 Then
            ln_ITH = ln_ip_ITHE
            Do While ln_ITH > 0
                ln_ITH = ln_ITH - 5
            Loop
            ln_ITH = ln_ITH + 5
        Else
            ln_ITH = 5
        End If
        ' Covers a negative end value: -12 becomes -2 and then 3.
        Do While ln_ITH <= 0
            ln_ITH = ln_ITH + 5
        Loop

        ' ln_T1 offsets every fDH call and is also returned as mYTBH. The start is moved up in
        ' steps of 5 until ln_ITH - ln_T1 + 1 exceeds 2. For example, with ln_T1 = 8 a start of 2
        ' becomes 12.
        ln_T1 = fYTBH(ln_ip_SI, MFn)
        Do While ln_ITH - ln_T1 + 1 <= 2
            ln_ITH = ln_ITH + 5
        Loop

        ' Moves the start up in 5-unit steps until fAH gives at least 1.3, so the first row
        ' already has a height of at least 1.3.
        Do While ln_AH < 1.3
            ln_DH = fDH(ln_ip_SI, ln_ITH - ln_T1 + 1, MFn)
            ln_AH = fAH(ln_DH, li_ICK, MFn)
            If ln_AH < 1.3 Then
                ln_ITH = ln_ITH + 5
            End If
        Loop

        ' Each pass writes row li_k. li_ICK records thinning progress: 0 means none yet, 1 or 3
        ' means a thinning was just applied, and 2 or 4 means growth after the first or second
        ' thinning.
        For li_k = 1 To 25
            ln_DH = fDH(ln_ip_SI, ln_ITH - ln_T1 + 1, MFn)
            ln_AH = fAH(ln_DH, li_ICK, MFn)
            ' Just after the first thinning, ADJUST has already set TD/TF/TBA, so no growth step
            ' runs. These tests set a flag to "F" when the previous values were zero or would be
            ' worse than the post-thinning model values, with ISD > 0 for the merchantable flag
            ' and IBA > 0 for the sawlog flag.
            If li_ICK = 1 Then
                If ((ln_MF = 0 Or ln_MF < fMF(ln_TD, ln_TF, li_ICK, MFn))) And ln_ip_ISD > 0 Then
                    ls_pre_pct_merch = "F"
                End If
                If ((ln_MD = 0 Or ln_MD > ((fMBA(ln_TD, ln_TBA, li_ICK, MFn) / fMF(ln_TD, ln_TF, li_ICK, MFn) / 0.00007854) ^ 0.5))) And ln_ip_ISD > 0 Then
                    ls_pre_pct_merch = "F"
                End If
                If ((ln_BF = 0 Or ln_BF < fBF(((fMBA(ln_TD, ln_TBA, li_ICK, MFn) / fMF(ln_TD, ln_TF, li_ICK, MFn) / 0.00007854) ^ 0.5), fMF(ln_TD, ln_TF, li_ICK, MFn), li_ICK, MFn))) And ln_IBA > 0 Then
                    ls_pre_ct_sawlog = "F"
                End If
                If ((ln_BD = 0 Or ln_BD > fBD(((fMBA(ln_TD, ln_TBA, li_ICK, MFn) / fMF(ln_TD, ln_TF, li_ICK, MFn) / 0.00007854) ^ 0.5), li_ICK, MFn))) And ln_IBA > 0 Then
                    ls_pre_ct_sawlog = "F"
                End If
                If ((ln_BBA = 0 Or ln_BBA < 0.00007854 * (fBD(((fMBA(ln_TD, ln_TBA, li_ICK, MFn) / fMF(ln_TD, ln_TF, li_ICK, MFn) / 0.00007854) ^ 0.5), li_ICK, MFn) ^ 2) * fBF(((fMBA(ln_TD, ln_TBA, li_ICK, MFn) / fMF(ln_TD, ln_TF, li_ICK, MFn) / 0.00007854) ^ 0.5), fMF(ln_TD, ln_TF, li_ICK, MFn), li_ICK, MFn))) And ln_IBA > 0 Then
                    ls_pre_ct_sawlog = "F"
                End If
                li_ICK = 2
            ElseIf li_ICK = 3 Then
                If ((ln_BF = 0 Or ln_BF < fBF(((fMBA(ln_TD, ln_TBA, li_ICK, MFn) / fMF(ln_TD, ln_TF, li_ICK, MFn) / 0.00007854) ^ 0.5), fMF(ln_TD, ln_TF, li_ICK, MFn), li_ICK, MFn))) And ln_IBA > 0 Then
                    ls_pre_ct_sawlog = "F"
                End If
                If ((ln_BD = 0 Or ln_BD > fBD(((fMBA(ln_TD, ln_TBA, li_ICK, MFn) / fMF(ln_TD, ln_TF, li_ICK, MFn) / 0.00007854) ^ 0.5), li_ICK, MFn))) And ln_IBA > 0 Then
                    ls_pre_ct_sawlog = "F"
                End If
                If ((ln_BBA = 0 Or ln_BBA < 0.00007854 * (fBD(((fMBA(ln_TD, ln_TBA, li_ICK, MFn) / fMF(ln_TD, ln_TF, li_ICK, MFn) / 0.00007854) ^ 0.5), li_ICK, MFn) ^ 2) * fBF(((fMBA(ln_TD, ln_TBA, li_ICK, MFn) / fMF(ln_TD, ln_TF, li_ICK, MFn) / 0.00007854) ^ 0.5), fMF(ln_TD, ln_TF, li_ICK, MFn), li_ICK, MFn))) And ln_IBA > 0 Then
                    ls_pre_ct_sawlog = "F"
                End If
                li_ICK = 4
            Else
                ' After a thinning the stand grows by adding a diameter increment and updating
                ' stems, then basal area, in that order, because each uses the previous result.
                ' Unthinned stands are recomputed from height and site index instead.
                If li_ICK = 2 Or li_ICK = 4 Then
                    ln_dTD = fdTD(ln_ip_SI, ln_TBA, ls_ip_SPECIES, MFn)
                    ln_TD = ln_dTD + ln_TD
                    ln_TF = fTFt(ln_TF, ln_TD, ln_TBA, ls_ip_SPECIES, MFn)
                    ln_TBA = fTBA(ln_TD, ln_TF, MFn)
                Else
                    ln_TD = fTD(ln_AH, ln_ip_SI, MFn)
                    ln_TF = fTF(ln_TD, ls_ip_SPECIES, MFn)
                    ln_TBA = fTBA(ln_TD, ln_TF, MFn)
                End If
            End If
            ' The ICK value passed here is already the advanced one (2 or 4) on post-thinning
            ' rows. MH and BH never decrease while the stand stays above the thresholds.
            TOT2MERCH(ln_AH, ln_TD, ln_TF, ln_TBA, ln_MH, ln_MD, ln_MF, ln_MBA, ls_pre_pct_merch, li_ICK, MFn)
            MERCH2SAW(ln_MH, ln_MD, ln_MF, ln_MBA, ln_BH, ln_BD, ln_BF, ln_BBA, ls_pre_ct_sawlog, li_ICK, MFn, lr_bd_limit)
            'VOLUME........CALCULATES TREE, MERCH, SAWLOG VOLUMES
            Volume(ln_TD, ln_AH, ln_TF, ln_TV, ln_MD, ln_MH, ln_MF, ln_MV, ln_BD, ln_BH, ln_BF, ln_BV, ls_ip_SPECIES, ln_ip_STOCK, MFn)
            ' On the post-thinning row, the previous row has the same ln_ITH. If sawlog volume
            ' would rise across the thinning, the pre-thinning sawlog values are restored. Basal
            ' area and stems are divided by stocking because the table stores them already
            ' multiplied by it.
            If (li_k > 1) AndAlso (ln_ST(li_k - 1, 1) = ln_ITH) AndAlso (ln_ST(li_k - 1, 16) < ln_BV) Then
                ln_BD = ln_ST(li_k - 1, 4)
                ln_BBA = ln_ST(li_k - 1, 7) / ln_ip_STOCK
                ln_BF = ln_ST(li_k - 1, 10) / ln_ip_STOCK
                ln_BH = ln_ST(li_k - 1, 13)
                ln_BV = ln_ST(li_k - 1, 16)
            End If
            ' Set only by STRVOL on a thinning with IBA > 0. The drop from the saved pre-thinning
            ' volumes to this post-thinning row's volumes is added to the running removed totals,
            ' which feed columns 20 to 25.
            If ll_vol_saved <> 0 Then
                ln_DITV += ln_SFITV - ln_TV
                ln_DIMV += ln_SFIMV - ln_MV
                ln_DIBV += ln_SFIBV - ln_BV
                ll_vol_saved = 0
            End If
            ' Row layout: 1 is ln_ITH, 2-4 diameters, 5-7 basal areas, 8-10 stems, 11-13 heights
            ' and 14-16 volumes, each as total/merchantable/sawlog. 17-19 are volume divided by
            ' ln_ITH, 20-22 are volume plus removed volume, and 23-25 are those divided by ln_ITH.
            ' ln_ITH is always positive here.
            ln_IAVOL = ln_MV / ln_ITH
            ln_ST(li_k, 1) = ln_ITH
            ln_ST(li_k, 2) = ln_TD
            ln_ST(li_k, 3) = ln_MD
            ln_ST(li_k, 4) = ln_BD
            ln_ST(li_k, 5) = ln_TBA * ln_ip_STOCK
            ln_ST(li_k, 6) = ln_MBA * ln_ip_STOCK
            ln_ST(li_k, 7) = ln_BBA * ln_ip_STOCK
            ln_ST(li_k, 8) = ln_TF * ln_ip_STOCK
            ln_ST(li_k, 9) = ln_MF * ln_ip_STOCK
            ln_ST(li_k, 10) = ln_BF * ln_ip_STOCK
            ln_ST(li_k, 11) = ln_AH
            ln_ST(li_k, 12) = ln_MH
            ln_ST(li_k, 13) = ln_BH
            ln_ST(li_k, 14) = ln_TV
            ln_ST(li_k, 15) = ln_MV
            ln_ST(li_k, 16) = ln_BV
            ln_ST(li_k, 17) = ln_TV / ln_ITH
            ln_ST(li_k, 18) = ln_IAVOL
            ln_ST(li_k, 19) = ln_BV / ln_ITH
            ln_ST(li_k, 20) = ln_TV + ln_DITV
            ln_ST(li_k, 21) = ln_MV + ln_DIMV
            ln_ST(li_k, 22) = ln_BV + ln_DIBV
            ln_ST(li_k, 23) = (ln_TV + ln_DITV) / ln_ITH
            ln_ST(li_k, 24) = (ln_MV + ln_DIMV) / ln_ITH
            ln_ST(li_k, 25) = (ln_BV + ln_DIBV) / ln_ITH

            ' Stepping stops once ln_ITH reaches ln_ip_ITHE, or after 25 rows. With ln_ip_ITHE = 0
            ' only one row is written.
            If ln_ITH < ln_ip_ITHE Then
                If (li_ICK = 0) Then
                    ' The first thinning is triggered by reaching ln_ip_ITH1 when it is set,
                    ' otherwise by ln_TD reaching ln_ip_TDBH1. Pre-thinning volumes are saved only
                    ' for basal-area thinnings.
                    If (ln_ip_ITH1 > 0 And ln_ITH >= ln_ip_ITH1) Then
                        li_ICK = 1
                        ADJUST(ln_TD, ln_TBA, ln_TF, ln_AH, ln_IBA, ln_ip_ISD, ln_SP)
                        If (ln_IBA > 0) Then
                            STRVOL(ll_vol_saved, ln_TV, ln_MV, ln_BV, ln_SFITV, ln_SFIMV, ln_SFIBV)
                        End If
                    ElseIf (ln_ip_TDBH1 > 0 And ln_TD >= ln_ip_TDBH1) Then
                        li_ICK = 1
                        ADJUST(ln_TD, ln_TBA, ln_TF, ln_AH, ln_IBA, ln_ip_ISD, ln_SP)
                        If (ln_IBA > 0) Then
                            STRVOL(ll_vol_saved, ln_TV, ln_MV, ln_BV, ln_SFITV, ln_SFIMV, ln_SFIBV)
                        End If
                    End If
                ElseIf (li_ICK = 2) Then
                    ' A second thinning happens only when IBA2 > 0. Its trigger is ln_ip_ITH2 when
                    ' set, otherwise ln_ip_TDBH2, and it always uses ADJUST's basal-area branch.
                    If (ln_ip_IBA2 > 0) Then
                        If (ln_ip_ITH2 > 0 And ln_ITH >= ln_ip_ITH2) Then
                            ln_IBA = ln_ip_IBA2
                            ADJUST(ln_TD, ln_TBA, ln_TF, ln_AH, ln_IBA, ln_ip_ISD, ln_SP)
                            li_ICK = 3
                            If (ln_IBA > 0) Then
                                STRVOL(ll_vol_saved, ln_TV, ln_MV, ln_BV, ln_SFITV, ln_SFIMV, ln_SFIBV)
                            End If
                        ElseIf (ln_ip_TDBH2 > 0 And ln_TD >= ln_ip_TDBH2) Then
                            ln_IBA = ln_ip_IBA2
                            ADJUST(ln_TD, ln_TBA, ln_TF, ln_AH, ln_IBA, ln_ip_ISD, ln_SP)
                            li_ICK = 3
                            If (ln_IBA > 0) Then
                                STRVOL(ll_vol_saved, ln_TV, ln_MV, ln_BV, ln_SFITV, ln_SFIMV, ln_SFIBV)
                            End If
                        End If
                    End If
                End If
                ' ln_ITH is not advanced when a thinning was just applied, so the next row shows
                ' the post-thinning stand at the same ln_ITH.
                If (li_ICK <> 1) And (li_ICK <> 3) Then
                    ln_ITH = ln_ITH + 5
                End If
            Else
                Exit For
            End If
        Next li_k

        ' Only filled rows are converted back, and they are recognised by a non-zero column 1.
        ' Diameters use 2.54, basal area 0.229568, stems 2.47105, heights 0.3048 and
        ' total/merchantable volumes 0.069972.
        If ls_ip_METRIC = "N" Then
            For LN = 1 To 25
                If ln_ST(LN, 1) <> 0 Then
                    ln_ST(LN, 2) = ln_ST(LN, 2) / 2.54
                    ln_ST(LN, 3) = ln_ST(LN, 3) / 2.54
                    ln_ST(LN, 4) = ln_ST(LN, 4) / 2.54
                    ln_ST(LN, 5) = ln_ST(LN, 5) / 0.229568
                    ln_ST(LN, 6) = ln_ST(LN, 6) / 0.229568
                    ln_ST(LN, 7) = ln_ST(LN, 7) / 0.229568
                    ln_ST(LN, 8) = ln_ST(LN, 8) / 2.47105
                    ln_ST(LN, 9) = ln_ST(LN, 9) / 2.47105
                    ln_ST(LN, 10) = ln_ST(LN, 10) / 2.47105
                    ln_ST(LN, 11) = ln_ST(LN, 11) / 0.3048
                    ln_ST(LN, 12) = ln_ST(LN, 12) / 0.3048
                    ln_ST(LN, 13) = ln_ST(LN, 13) / 0.3048
                    ln_ST(LN, 14) = ln_ST(LN, 14) / 0.069972
                    ln_ST(LN, 15) = ln_ST(LN, 15) / 0.069972
                    ' The sawlog volume columns 16, 19, 22 and 25 use their own factor.
                    ln_ST(LN, 16) = ln_ST(LN, 16) / 0.0139607
                    ln_ST(LN, 17) = ln_ST(LN, 17) / 0.069972
                    ln_ST(LN, 18) = ln_ST(LN, 18) / 0.069972
                    ln_ST(LN, 19) = ln_ST(LN, 19) / 0.0139607
                    ln_ST(LN, 20) = ln_ST(LN, 20) / 0.069972
                    ln_ST(LN, 21) = ln_ST(LN, 21) / 0.069972
                    ln_ST(LN, 22) = ln_ST(LN, 22) / 0.0139607
                    ln_ST(LN, 23) = ln_ST(LN, 23) / 0.069972
                    ln_ST(LN, 24) = ln_ST(LN, 24) / 0.069972
                    ln_ST(LN, 25) = ln_ST(LN, 25) / 0.0139607
                End If
            Next LN
        End If
        ' mTable is declared as Object, so callers receive the Double(,) array boxed.
        mTable = ln_ST
        mPLOT = mPLOT_temp
        mYTBH = ln_T1
    End Sub


    ''' <summary>
    ''' Derives merchantable height, stems, basal area and diameter from the totals. MH is read as
    ''' well as written because it carries the previous step's value through the ByRef.
    ''' </summary>
    Public Sub TOT2MERCH(ByVal AH As Double, ByVal TD As Double, ByVal TF As Double, ByVal TBA As Double, ByRef MH As Double, ByRef MD As Double, ByRef MF As Double, ByRef MBA As Double, ByRef ls_pre_pct_merch As String, ByVal ICK As Integer, ByVal MFn As String)
        ' Stands with a total diameter of 7.5 or less have no merchantable part, and all four
        ' outputs are reset to 0.
        If TD <= 7.5 Then
            MH = 0 : MD = 0 : MF = 0 : MBA = 0
        Else
            ' With "F", only MH may grow, while MD/MF/MBA keep the previous step's values. The
            ' flag is then reset, so the hold lasts one step.
            If ls_pre_pct_merch = ("F") Then
                If MH < fMH(TD, AH, ICK, MFn) Then
                    MH = fMH(TD, AH, ICK, MFn)
                End If
                ls_pre_pct_merch = ("T")
            Else
                If MH < fMH(TD, AH, ICK, MFn) Then
                    MH = fMH(TD, AH, ICK, MFn)
                End If
                If ICK = 0 Then
                    MF = fMF(TD, TF, ICK, MFn)
                    MBA = fMBA(TD, TBA, ICK, MFn)
                    ' The quadratic mean diameter comes from basal area per stem. For example, MBA
                    ' 20 with MF 500 gives 0.04 per stem, which divided by 0.00007854 is 509.3, so
                    ' MD is about 22.6.
                    MD = (MBA / MF / 0.00007854) ^ 0.5
                Else
                    MF = fMF(TD, TF, ICK, MFn)
                    MBA = fMBA(TD, TBA, ICK, MFn)
                    MD = (MBA / MF / 0.00007854) ^ 0.5
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors TOT2MERCH one level down, giving sawlog values from merchantable ones, with
    ''' lr_bd_limit as the diameter cut-off and the "F" flag holding the previous sawlog values for
    ''' one step.
    ''' </summary>
    Public Sub MERCH2SAW(ByVal MH As Double, ByVal MD As Double, ByVal MF As Double, ByVal MBA As Double, ByRef BH As Double, ByRef BD As Double, ByRef BF As Double, ByRef BBA As Double, ByRef ls_pre_ct_sawlog As String, ByVal ICK As Integer, ByVal MFn As String, ByVal lr_bd_limit As Double)
        If MD <= lr_bd_limit Then
            BH = 0 : BD = 0 : BF = 0 : BBA = 0
        Else
            If ls_pre_ct_sawlog = ("F") Then
                If BH < fBH(MD, MH, ICK, MFn) Then
                    BH = fBH(MD, MH, ICK, MFn)
                End If
                ls_pre_ct_sawlog = ("T")
            Else
                If BH < fBH(MD, MH, ICK, MFn) Then
                    BH = fBH(MD, MH, ICK, MFn)
                End If
                If ICK = 0 Then
                    BD = fBD(MD, ICK, MFn)
                    BF = fBF(MD, MF, ICK, MFn)
                    ' Basal area is rebuilt from diameter and stems. For example, BD 30 gives
                    ' 0.00007854 × 900 = 0.0707 per stem, and with BF 200 this gives BBA of about
                    ' 14.1.
                    BBA = 0.00007854 * (BD ^ 2) * BF
                Else
                    BD = fBD(MD, ICK, MFn)
                    BF = fBF(MD, MF, ICK, MFn)
                    BBA = 0.00007854 * (BD ^ 2) * BF
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts imperial inputs in place: lengths from feet to metres, stems per acre to per
    ''' hectare, and diameters from inches to cm.
    ''' </summary>
    Public Sub IMPIN(ByRef TF As Double, ByRef IX1 As Double, ByRef IX2 As Double, ByRef TD As Double, ByRef RDBH As Double, ByRef TDBH As Double, ByRef ISD As Double, ByRef LCAP As Integer, ByRef SIB As Double)
        IX1 = IX1 / 3.28084
        IX2 = IX2 / 3.28084
        ISD = ISD / 3.28084
        TF = TF * 2.471
        TD = TD * 2.54
        RDBH = RDBH * 2.54
        TDBH = TDBH * 2.54
        ' The site index is converted only when the class is 0, so class-table defaults are left
        ' unscaled.
        If LCAP = 0 Then
            SIB = SIB / 3.28084
        End If
    End Sub

    ''' <summary>
    ''' Applies a thinning in place. A positive IBA removes that percent of basal area, and
    ''' otherwise the stand is respaced to ISD. SP receives the resulting spacing. AH is passed but
    ''' not changed.
    ''' </summary>
    Public Sub ADJUST(ByRef TD As Double, ByRef TBA As Double, ByRef TF As Double, ByRef AH As Double, ByRef IBA As Double, ByRef ISD As Double, ByRef SP As Double)
        Dim ln_TBA0 As Double, ln_TD0 As Double, ln_TF0 As Double
        ln_TBA0 = TBA : ln_TF0 = TF : ln_TD0 = TD
        If IBA > 0 Then
            ' For example, TBA 30 with IBA 25 leaves 22.5.
            TBA = TBA * ((100 - IBA) / 100)
            TD = AITDCT(TD, IBA)
            ' Stems are solved back from the remaining basal area and the new diameter. ^ binds
            ' before /, so this is TBA / (0.00007854 × TD²).
            TF = TBA / 0.00007854 / TD ^ 2
            ' The square spacing for TF stems on 10000 square units is sqrt(10000/TF), so 400
            ' stems give 5.
            SP = ((10000 / TF) ^ 0.5)
        Else
            ' Square spacing sets the stem count. For example, ISD 4 gives 625.
            TF = 10000 / (ISD * ISD)
            TD = AITDPC(TD, ISD)
            TBA = 0.00007854 * TD ^ 2 * TF
            ' While the diameter has not fallen below its pre-thinning value, the loop shrinks it
            ' by 1% until the percent of basal area removed is at least half the percent of stems
            ' removed. For example, with TBA0 30, TF0 1000 and TF 625, 37.5% of stems go, so TBA
            ' must drop to 24.375 or less.
            Do While TD >= ln_TD0 And (ln_TBA0 - TBA) / ln_TBA0 * 100 / ((ln_TF0 - TF) / ln_TF0 * 100) * 100 < 50
                TD = TD * 0.99
                TBA = 0.00007854 * TD ^ 2 * TF
            Loop
            SP = ISD
        End If
    End Sub

    ''' <summary>
    ''' Sets the flag and copies the current volumes, so HGnY's next step can take the difference as
    ''' removed volume.
    ''' </summary>
    Public Sub STRVOL(ByRef TR As Integer, ByRef TV As Double, ByRef MV As Double, ByRef BV As Double, ByRef TempTV As Double, ByRef TempMV As Double, ByRef TempBV As Double)
        TR = 1
        TempTV = TV
        TempMV = MV
        TempBV = BV
    End Sub

    ''' <summary>
    ''' Computes stand total, merchantable and sawlog volumes from diameter, height and stems, each
    ''' scaled by STOCK. Only TV, MV and BV are written, although every argument is ByRef.
    ''' </summary>
    Public Sub Volume(ByRef TD As Double, ByRef AH As Double, ByRef TF As Double, ByRef TV As Double, ByRef MD As Double, ByRef MH As Double, ByRef MF As Double, ByRef MV As Double, ByRef BD As Double, ByRef BH As Double, ByRef BF As Double, ByRef BV As Double, ByRef SP1 As String, ByRef STOCK As Double, ByRef MFn As String)
        Dim BFB1 As Double, BFB2 As Double, GT As Double, HI As Double, HP1 As Double, HP2 As Double, VC As Double, VC1 As Double, VP As Double
        Dim A2 As Double, A3 As Double, VP1 As Double, VP2 As Double, VC2 As Double
        Dim BVP1 As Double, BVP2 As Double, BVC2 As Double
        ' Coefficients exist only for the listed codes, and any other code leaves them at 0. RM,
        ' SM and WA share one set, and RO differs from them only in BFB1 and BFB2.
        If (SP1 = "RO") Then
            BFB1 = 1.512
            BFB2 = 336.509
            GT = 0.145
            VP = .9057
            VC = -.0708
            VC1 = -.8375
        ElseIf SP1 = "RM" Or SP1 = "SM" Then
            BFB1 = 1.046
            BFB2 = 383.972
            GT = .145
            VP = .9057
            VC = -.0708
            VC1 = -.8375
        ElseIf SP1 = "YB" Then
            BFB1 = 1.449
            BFB2 = 344.754
            GT = 0.181
            VP = .8778
            VC = -.2417
            VC1 = -.5247
        ElseIf SP1 = "WB" Then
            BFB1 = 2.222
            BFB2 = 300.373
            GT = .176
            VP = .9087
            VC = -.3049
            VC1 = -.5107
        ElseIf (SP1 = "TA") Or (SP1 = "LA") Then
            BFB1 = -.312
            BFB2 = 436.638
            GT = .127
            VP = .9354
            VC = .0957
            VC1 = -1.1613
        ElseIf SP1 = "WA" Then
            BFB1 = 1.046
            BFB2 = 383.972
            GT = .145
            VP = .9057
            VC = -.0708
            VC1 = -.8375
        ElseIf SP1 = "AB" Then
            BFB1 = .959
            BFB2 = 334.829
            GT = .145
            VP = .9057
            VC = -.0708
            VC1 = -.8375
        End If

        ' HI is a per-tree total volume, so stand volume is HI × stems × stocking. The
        ' merchantable and sawlog parts reuse the same form with their own diameter and height.
        HI = 0.0043891 * TD ^ 2 * (1 - .04365 * GT) ^ 2 / (BFB1 + .3048 * BFB2 / AH)
        TV = TF * HI * STOCK
        If MH > 0 And MD > 0 Then
            HP1 = .0043891 * MD ^ 2 * (1 - .04365 * GT) ^ 2 / (BFB1 + .3048 * BFB2 / MH)
            A2 = .15
            A3 = 7
            ' VP1 grows as the top-diameter constant A3 gets larger relative to the stand
            ' diameter, and VP2 turns it into a fraction of that per-tree volume. For example,
            ' with MD 20, MH 15 and RO, VP1 is about 0.125 and VP2 about 0.884.
            VP1 = (A3 ^ 2) / ((MD ^ 2) * (1 - .04365 * GT) ^ 2) * (1 + A2 / MH)
            VP2 = VP + VC * VP1 + VC1 * VP1 ^ 2
            VC2 = HP1 * VP2
            MV = VC2 * MF * STOCK
        Else
            MV = 0
        End If
        If (BH > 0) And (BD > 0) Then
            HP2 = .0043891 * BD ^ 2 * (1 - .04365 * GT) ^ 2 / (BFB1 + .3048 * BFB2 / BH)
            A2 = .15
            If MFn = "1997-HW" Then
                A3 = 10
            Else
                ' For sawlogs, A3 is 10 in the "1997-HW" variant and 8 × 2.54 = 20.32 otherwise. A
                ' larger A3 lowers BVP2 and therefore the sawlog volume.
                A3 = 8 * 2.54
            End If
            BVP1 = (A3 ^ 2) / ((BD ^ 2) * (1 - .04365 * GT) ^ 2) * (1 + A2 / BH)
            BVP2 = VP + VC * BVP1 + VC1 * BVP1 ^ 2
            BVC2 = HP2 * BVP2
            BV = BVC2 * BF * STOCK
        Else
            BV = 0
        End If
    End Sub

End Module
