Imports System.IO
Imports Xunit

' All tests run Main in a temporary working directory, so they stay in one class and never run
' in parallel with each other.
Public Class HGnYTests
   ''' <summary>
   ''' The first field picks the units and is followed by a second field, x; the imperial test puts
   ''' N in place of M.
   ''' </summary>
   Private Const Metric As String = "M" & vbTab & "x" & vbTab

   ' Writes the input and _PATHINF.TMP, runs the program, and returns the output lines.
   Private Shared Function RunMain(ByVal ParamArray lines() As String) As String()
      ' A random directory name gives each run its own copy of _PATHINF.TMP, plots.txt and
      ' plots.out.
      Dim ls_dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
      Dim ls_old As String = Directory.GetCurrentDirectory()
      Directory.CreateDirectory(ls_dir)
      ' Main takes the input file name from the first line of _PATHINF.TMP and the output file
      ' name from the second.
      File.WriteAllText(Path.Combine(ls_dir, "_PATHINF.TMP"), "plots.txt" & vbLf & "plots.out" & vbLf)
      File.WriteAllText(Path.Combine(ls_dir, "plots.txt"), String.Join(vbLf, lines) & vbLf)
      ' The file names are relative, so Main must run with the temporary directory as the current
      ' directory; the Finally restores the previous one even when Main throws.
      Directory.SetCurrentDirectory(ls_dir)
      Try
         HGnY_Main.Main()
      Finally
         Directory.SetCurrentDirectory(ls_old)
      End Try
      RunMain = File.ReadAllLines(Path.Combine(ls_dir, "plots.out"))
      Directory.Delete(ls_dir, True)
   End Function

   ' Element 0 is the plot id and element J is column J of the table.
   Private Shared Function Cols(ByVal ls_row As String) As Double()
      ' Invariant culture makes "." parse as the decimal point whatever the machine's locale.
      Cols = Array.ConvertAll(ls_row.Split(" "c, StringSplitOptions.RemoveEmptyEntries), Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture))
   End Function

   ' The rows of one plot; the years to breast height line is left out.
   Private Shared Function Rows(ByVal ls_out() As String, ByVal li_id As Integer) As Double()()
      ' Lines of 12 characters or fewer, such as "2" or "0", are dropped; the rest are kept only
      ' when column 0 equals the plot id.
      Rows = ls_out.Where(Function(l) l.Length > 12).Select(Function(l) Cols(l)).Where(Function(r) r(0) = li_id).ToArray()
   End Function

   Private Shared Function Plot(ByVal li_id As Integer, ByVal ls_rest As String) As String
      ' Only spaces are replaced, so tabs already in Metric stay as they are.
      Plot = li_id & vbTab & ls_rest.Replace(" ", vbTab)
   End Function

   <Fact>
   Public Sub MetricPlotStepsToEndAgeAndScalesByStocking()
      ' The two plots differ only in the last field, stocking 100 against 50.
      Dim ls_out() As String = RunMain(Plot(1, Metric & "RO 0 20 0 0 0 80 0 0 0 0 0 0 0 0 100"), Plot(2, Metric & "RO 0 20 0 0 0 80 0 0 0 0 0 0 0 0 50"))
      Assert.Equal("2", ls_out(0))
      Dim ln_full()() As Double = Rows(ls_out, 1), ln_half()() As Double = Rows(ls_out, 2)
      ' The end age of 80 in 5-year steps gives 80 / 5 = 16 rows, with column 1 running 5, 10, …
      ' 80.
      Assert.Equal(16, ln_full.Length)
      For li_k As Integer = 0 To 15
         ' The rows of plot 1 directly follow the first output line, with the plot id
         ' right-aligned in 12 characters.
         Assert.Equal("           1", ls_out(li_k + 1).Substring(0, 12))
         Assert.Equal(5 * (li_k + 1), ln_full(li_k)(1))
         ' Halving the stocking halves columns 8 and 14 to within one unit.
         Assert.InRange(ln_half(li_k)(8) - ln_full(li_k)(8) / 2, -1, 1)
         Assert.InRange(ln_half(li_k)(14) - ln_full(li_k)(14) / 2, -1, 1)
      Next
      Assert.True(ln_full(15)(14) > 100)
   End Sub

   <Fact>
   Public Sub SiteIndexLookedUpFromSpeciesAndClass()
      ' Both plots have id 1, so the first half of the output should match the second half line
      ' for line.
      Dim ls_out() As String = RunMain(Plot(1, Metric & "RM 3 0 0 0 0 60 0 0 0 0 0 0 0 0 100"), Plot(1, Metric & "RM 0 18.8 0 0 0 60 0 0 0 0 0 0 0 0 100"))
      Dim li_half As Integer = ls_out.Length \ 2
      ' Requires more than ten lines per half, so two empty halves cannot pass the comparison.
      Assert.True(li_half > 10)
      Assert.Equal(ls_out.Take(li_half), ls_out.Skip(li_half))
   End Sub

   <Fact>
   Public Sub ThinningsByBasalAreaPercentAndBySpacing()
      Dim ls_out() As String = RunMain(Plot(1, Metric & "SM 3 0 0 0 0 80 0 40 60 0 0 30 25 0 100"), Plot(2, Metric & "RM 0 18 0 0 0 80 0 45 0 0 0 0 0 4 80"))
      Dim ln_ba()() As Double = Rows(ls_out, 1)
      ' The first row at age 40 is taken before the thinning, and the next row, at the same age,
      ' is taken after it.
      Dim li_k As Integer = Array.FindIndex(ln_ba, Function(r) r(1) = 40)
      Assert.Equal(40, ln_ba(li_k + 1)(1))
      ' Column 5 falls to 70% of its value, matching the 30 in the input.
      Assert.InRange(ln_ba(li_k + 1)(5) - ln_ba(li_k)(5) * 0.7, -0.1, 0.1)
      For J As Integer = 20 To 22
         Assert.Equal(ln_ba(li_k)(J), ln_ba(li_k + 1)(J))
      Next
      Assert.Equal(2, ln_ba.Count(Function(r) r(1) = 60))

      Dim ln_sp()() As Double = Rows(ls_out, 2)
      li_k = Array.FindIndex(ln_sp, Function(r) r(1) = 45)
      Assert.Equal(45, ln_sp(li_k + 1)(1))
      ' Spacing 4 and stocking 80 give 10000 / 4² × 0.8 = 625 × 0.8 = 500 in column 8.
      Assert.Equal(10000 / 4 ^ 2 * 0.8, ln_sp(li_k + 1)(8))
   End Sub

   <Fact>
   Public Sub ImperialInputGivesTheMetricTableConverted()
      ' The imperial values are the metric ones converted: 20 / 0.3048 = 65.6168, and 15 and 20
      ' divided by 2.54.
      Dim ls_out() As String = RunMain(Plot(3, Metric & "RO 0 20 0 0 0 80 0 0 0 15 20 30 25 0 100"), Plot(4, "N x RO 0 65.6168 0 0 0 80 0 0 0 5.90551 7.87402 30 25 0 100"))
      Dim ln_m()() As Double = Rows(ls_out, 3), ln_i()() As Double = Rows(ls_out, 4)
      Assert.Equal(ln_m.Select(Function(r) r(1)), ln_i.Select(Function(r) r(1)))
      Assert.Equal(2, ln_i.Count(Function(r) r(1) = 60))
      For li_k As Integer = 0 To ln_m.Length - 1
         For J As Integer = 2 To 4
            ' Columns 2 to 4 use a factor of 2.54 and columns 11 to 13 a factor of 0.3048; the
            ' tolerances allow for rounding in the printed values.
            Assert.InRange(ln_i(li_k)(J) - ln_m(li_k)(J) / 2.54, -0.1, 0.1)
         Next
         For J As Integer = 11 To 13
            Assert.InRange(ln_i(li_k)(J) - ln_m(li_k)(J) / 0.3048, -0.25, 0.25)
         Next
      Next
   End Sub

   <Fact>
   Public Sub UnknownClassAndBlankLineEndInput()
      ' With class 9, plot 1 prints only "0". The blank line stops the reading, so plot 3 never
      ' runs.
      Dim ls_out() As String = RunMain(Plot(1, Metric & "RO 9 0 0 0 0 80 0 0 0 0 0 0 0 0 100"), Plot(2, Metric & "RO 0 20 0 0 0 20 0 0 0 0 0 0 0 0 100"), "", Plot(3, Metric & "RO 0 20 0 0 0 20 0 0 0 0 0 0 0 0 100"))
      Assert.Equal("0", ls_out(0))
      Assert.Equal("2", ls_out(1))
      Assert.Equal(4, Rows(ls_out, 2).Length)
      ' Six lines: "0", "2" and the four rows of plot 2 at ages 5 to 20.
      Assert.Equal(6, ls_out.Length)
   End Sub

   <Fact>
   Public Sub InverseFunctionsGiveBackTheArgument()
      Const MFn As String = "2005-HW-SPP"
      ' Each forward function's result goes into its x counterpart together with the same second
      ' argument, and must give back the first argument to six decimal places.
      Assert.Equal(12.0, HGnY_Functions.fMHx(15, HGnY_Functions.fMH(12, 15, 1, MFn)), 6)
      Assert.Equal(12.0, HGnY_Functions.fMDx(12, HGnY_Functions.fMD(12, 1, MFn)), 6)
      Assert.Equal(12.0, HGnY_Functions.fMFx(900, HGnY_Functions.fMF(12, 900, 1, MFn)), 6)
      Assert.Equal(12.0, HGnY_Functions.fMBAx(25, HGnY_Functions.fMBA(12, 25, 1, MFn)), 6)
      Assert.Equal(20.0, HGnY_Functions.fBHx(15, HGnY_Functions.fBH(20, 15, 1, MFn)), 6)
      Assert.Equal(20.0, HGnY_Functions.fBDx(20, HGnY_Functions.fBD(20, 1, MFn)), 6)
      Assert.Equal(20.0, HGnY_Functions.fBBAx(25, HGnY_Functions.fBBA(20, 25, 1, MFn)), 6)
      Assert.Equal(20.0, HGnY_Functions.fBFx(900, HGnY_Functions.fBF(20, 900, 1, MFn)), 6)
   End Sub
End Class
