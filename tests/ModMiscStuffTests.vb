''' <summary>
''' Tests the shared helpers of a miscellaneous module with xUnit facts that compare each result
''' against fixed expected values. Facts that use the disk get a fresh folder under the system temp
''' path from NewFolder and remove it at the end, so runs do not collide. The field parsers take the
''' line ByRef: each call returns the first field and shortens the variable, so asserting the
''' variable afterwards checks what remains.
''' </summary>
Public Class ModMiscStuffTests

  ''' <summary>
  ''' A GUID in N format, 32 hex digits with no dashes, gives a unique empty folder for each call,
  ''' and the caller must delete it.
  ''' </summary>
  Private Shared Function NewFolder() As String
    Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(sDir)
    Return sDir
  End Function

  <Fact>
  Public Sub ArcGISVersionDropsTheLastPartOfTheStandInsRealVersion()
    Assert.Equal("10.8", GetArcGISVersion())
  End Sub

  <Fact>
  Public Sub DelayWaitsWhilePumpingWindowsFormsMessages()
    Dim iTicks As Integer = 0
    ' Tick fires only when messages are pumped on this thread, so a tick count above zero shows
    ' that Delay pumps messages and does not just sleep.
    Using tmr As New Timer With {.Interval = 20}
      AddHandler tmr.Tick, Sub() iTicks += 1
      tmr.Start()
      Dim sw As Stopwatch = Stopwatch.StartNew()
      Delay(0.3)
      Assert.True(sw.Elapsed.TotalSeconds >= 0.3)
    End Using
    Assert.True(iTicks > 0)
  End Sub

  <Fact>
  Public Sub CalcPercentGivesAShareOrZero()
    Assert.Equal(25.0, CalcPercent(1, 4))
    ' A total of zero gives 0 instead of a division result.
    Assert.Equal(0.0, CalcPercent(1, 0))
  End Sub

  <Fact>
  Public Sub TextChecks()
    Assert.True(IsLower("abc"))
    Assert.False(IsLower("aBc"))
    Assert.True(IsUpper("ABC"))
    Assert.False(IsUpper("aBc"))
    ' Strings without letters count as both lower and upper case.
    Assert.True(IsLower("123") And IsUpper("123"))
    Assert.True(IsAlphaNumeric("a_Z9"))
    ' The empty string passes, and underscore is allowed while hyphen and space are not.
    Assert.True(IsAlphaNumeric(""))
    Assert.False(IsAlphaNumeric("a-b"))
    Assert.False(IsAlphaNumeric("a b"))
    ' Overlapping matches are not counted, so "aa" in "aaa" gives 1.
    Assert.Equal(1, OccurancesOfString("aaa", "aa"))
    Assert.Equal(0, OccurancesOfString("abc", "x"))
  End Sub

  <Fact>
  Public Sub PathPartsKnowFileGeodatabases()
    Assert.Equal("data\", Get_DirName("data\roads.shp"))
    ' A name ending in .gdb is treated as a folder, and a path inside one resolves to the
    ' geodatabase itself.
    Assert.Equal("city.gdb\", Get_DirName("city.gdb"))
    Assert.Equal("city.gdb\", Get_DirName("city.gdb\fds\roads"))
    Assert.Equal("", Get_DirName(""))
    Assert.Equal("roads.shp", Get_FileName("data\roads.shp"))
    Assert.Equal("roads", Get_Name("data\roads.shp"))
    Assert.Equal(".shp", Get_Extension("data\roads.shp"))
    Assert.Equal("roads.dbf", Change_Extension("roads.shp", "dbf"))
    Assert.Equal("data\", AddBackslash("data"))
    Assert.Equal("data\", AddBackslash("data\"))
  End Sub

  <Fact>
  Public Sub FilesAndFolders()
    Dim sDir As String = NewFolder()
    Dim sA As String = Path.Combine(sDir, "a.txt")
    Dim sB As String = Path.Combine(sDir, "b.txt")
    File.WriteAllText(sA, "new")
    File.WriteAllText(sB, "old")
    Copy_File(sA, sB)
    Assert.Equal("new", File.ReadAllText(sB))

    ' Only the file name of the second argument is used, so the file stays in sDir and no folder
    ' is created.
    Rename_File(sB, "elsewhere\c.txt")
    Assert.True(File_Exists(Path.Combine(sDir, "c.txt")))
    Assert.False(File_Exists(sB))
    Assert.True(Directory_Exists(sDir))
    Assert.False(Directory_Exists(Path.Combine(sDir, "elsewhere")))

    ' Deleting a missing file raises nothing, but copying one raises an Exception with a prefixed
    ' message.
    Delete_File(Path.Combine(sDir, "missing.txt"))
    Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Copy_File(Path.Combine(sDir, "missing.txt"), sB))
    Assert.StartsWith("Copy_File Failed: ", ex.Message)

    Delete_Directory(sDir, DeleteDirectoryOption.DeleteAllContents)
    Assert.False(Directory.Exists(sDir))
  End Sub

  <Fact>
  Public Sub DelimitedFieldsWithQualifiers()
    Dim sLine As String = "a,b,c"
    Assert.Equal("a", RemoveFirstPhrase(sLine))
    Assert.Equal("b,c", sLine)
    sLine = ",b"
    Assert.Equal("", RemoveFirstPhrase(sLine))
    Assert.Equal("b", sLine)
    sLine = "abc"
    Assert.Equal("abc", RemoveFirstPhrase(sLine))
    Assert.Equal("", sLine)

    ' A comma inside the quotes does not split the field, and the quotes stay until RemoveQuotes
    ' strips them.
    sLine = """a,b"",c"
    Assert.Equal("""a,b""", RemoveFirstString(sLine, ",", """"))
    Assert.Equal("c", sLine)
    Assert.Equal("c", RemoveFirstString(sLine, ",", """"))
    Assert.Equal("", sLine)

    Assert.Equal("a,b", RemoveQuotes("""a,b""", """"))
    Assert.Equal("", RemoveQuotes("""", """"))
  End Sub

  <Fact>
  Public Sub MakeValidFileNameDropsForbiddenCharacters()
    ' Forbidden characters, including the dot here, are dropped and not replaced.
    Assert.Equal("abc", MakeValidFileName("a.b:c"))
  End Sub

  <Fact>
  Public Sub TempNamesAreUnusedAndNotCreated()
    Dim sDir As String = NewFolder()
    Try
      Dim sFile As String = GetTempFile(sDir, "txt")
      ' The name is sDir plus a backslash, a capital letter and seven letters, digits or
      ' underscores, then the extension.
      Assert.Matches("^" & Regex.Escape(sDir & "\") & "[A-Z][A-Za-z0-9_]{7}\.txt$", sFile)
      Assert.False(File.Exists(sFile))
      Dim sFolder As String = GetTempFolder(sDir)
      Assert.False(Directory.Exists(sFolder))
      ' Neither call creates anything; both only return names that are not in use yet.
      Assert.Empty(Directory.GetFileSystemEntries(sDir))
    Finally
      Directory.Delete(sDir, True)
    End Try
  End Sub

End Class
