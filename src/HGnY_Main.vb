' Reads an input and an output path from a fixed temp file, then for each line of the input file
' calls HGnY with model "2005-HW-SPP" to fill TABLE, ID and YTBH. For each input line it writes
' YTBH, then one fixed-width row for each TABLE row whose column 2 is positive.
Imports VB = Microsoft.VisualBasic
Module HGnY_Main
   Sub Main()
      Dim IN_FILE As String
      Dim OUT_FILE As String
      Dim PATH_IN As String
      Dim MFn As String
      Dim TABLE(25, 25) As Double
      Dim ID As Integer
      Dim YTBH As Double
      Dim LINE As String
      Dim i As Integer
      Dim J As Integer

      MFn = "2005-HW-SPP"
      PATH_IN = "_PATHINF.TMP"
      Dim StreamReader1 As System.IO.StreamReader
      StreamReader1 = System.IO.File.OpenText(PATH_IN)
      ' The first line of _PATHINF.TMP is the input path and the second is the output path.
      IN_FILE = StreamReader1.ReadLine
      OUT_FILE = StreamReader1.ReadLine
      StreamReader1.Close()

      StreamReader1 = System.IO.File.OpenText(IN_FILE)
      Dim StreamWriter1 As System.IO.StreamWriter
      StreamWriter1 = System.IO.File.CreateText(OUT_FILE)
      LINE = StreamReader1.ReadLine()
      ' In VB an empty string equals Nothing, so a blank input line ends the loop just as end of
      ' file does.
      Do While Not LINE = Nothing
         Call HGnY_Subroutines.HGnY(LINE, MFn, TABLE, ID, YTBH)
         StreamWriter1.WriteLine(Format(YTBH, "#0"))
         For i = 1 To 25
            If TABLE(i, 2) > 0 Then
               LINE = ""
               ' Right(..., 12) left-pads each field to 12 characters, and a longer value keeps
               ' only its last 12.
               LINE = LINE + Right("             " & Trim(Str(ID)), 12)
               LINE = LINE + " " + Right("             " & Format(TABLE(i, 1), "#0"), 12)
               For J = 2 To 25
                  ' Columns 8-10, 14-16 and 20-22 print as whole numbers, 17-19 and 23-25 with two
                  ' decimals (3.456 prints as 3.46), and the rest with one.
                  If J = 8 Or J = 9 Or J = 10 Or J = 14 Or J = 15 Or J = 16 Or J = 20 Or J = 21 Or J = 22 Then
                     LINE = LINE + " " + Right("             " & Format(TABLE(i, J), "#0"), 12)
                  ElseIf J = 17 Or J = 18 Or J = 19 Or J = 23 Or J = 24 Or J = 25 Then
                     LINE = LINE + " " + Right("             " & Format(TABLE(i, J), "#0.00"), 12)
                  Else
                     LINE = LINE + " " + Right("             " & Format(TABLE(i, J), "#0.0"), 12)
                  End If
               Next J
               StreamWriter1.WriteLine(LINE)
            End If
         Next i
         LINE = StreamReader1.ReadLine()
      Loop
      StreamReader1.Close()
      StreamWriter1.Close()
   End Sub
End Module
