Module Example
  ' Prints the ArcGIS version, the parts of the path of a comma-separated file, and the fields of
  ' each of its lines, read from a temporary copy that is deleted afterwards.
  Sub Main(ByVal args() As String)
    Dim sFile As String = args(0)
    Console.WriteLine("ArcGIS version: " & GetArcGISVersion())
    Dim sDir As String = Get_DirName(sFile)
    Console.WriteLine("Folder: " & sDir)
    Console.WriteLine("Name: " & Get_Name(sFile))
    Console.WriteLine("Extension: " & Get_Extension(sFile))

    Dim sCopy As String = GetTempFile(sDir, "tmp")
    Copy_File(sFile, sCopy)
    Try
      Dim sLines() As String = File.ReadAllLines(sCopy)
      For i As Integer = 0 To sLines.Length - 1
        Dim sLine As String = sLines(i)
        Dim sFields As New List(Of String)
        Do While sLine <> ""
          sFields.Add(RemoveQuotes(RemoveFirstString(sLine, ",", """"), """"))
        Loop
        Console.WriteLine(CalcPercent(i + 1, sLines.Length) & "% " & String.Join(" | ", sFields))
      Next
    Finally
      Delete_File(sCopy)
    End Try
  End Sub
End Module
