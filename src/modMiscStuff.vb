' Collects shared helpers for a desktop tool: reading the installed ArcGIS version from the
' registry, pausing while keeping the window responsive, splitting delimited text one field at a
' time, and wrapping file and folder operations. The path helpers turn framework exceptions into
' empty results, while the copy, rename and delete routines rethrow any failure as a plain
' Exception with a prefixed message. RemoveFirstPhrase and RemoveFirstString shorten their ByRef
' input, so a caller peels off fields by calling them repeatedly until the string is empty.
' GetTempFile and GetTempFolder draw names from RandomString and retry until no existing entry
' matches.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Reflection

Public Module modMiscStuff
  Public Function GetArcGISVersion() As String
    Dim pRK As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\ArcGIS")
    Dim sVersion As String = CStr(pRK.GetValue("RealVersion", ""))
    ' Drops the last dot-separated part, so a RealVersion of "10.8.1" is returned as "10.8".
    sVersion = sVersion.Substring(0, sVersion.LastIndexOf("."))
    Return sVersion
  End Function

  Public Sub Delay(ByVal dblSecs As Double)
    Dim TheTime As DateTime
    Dim EndTime As DateTime
    TheTime = Now
    TheTime = TheTime.AddSeconds(0.0000115740740740741#)
    EndTime = TheTime.AddSeconds(dblSecs)
    ' Busy-waits rather than sleeping, pumping the message loop on every pass so the form keeps
    ' repainting and handling input during the pause.
    Do While Now <= EndTime
      Do_Events()
    Loop
  End Sub

  Public Function CalcPercent(ByVal Numerator As Double, ByVal Denominator As Double) As Double
    ' A zero denominator yields 0 instead of Infinity or NaN; 3 of 12 gives 25.
    If Denominator <> 0 Then
      Return Numerator / Denominator * 100
    Else
      Return 0
    End If
  End Function

  Public Function IsLower(ByVal sStr As String) As Boolean
    ' True when lowering changes nothing, so strings of digits or punctuation count as both lower
    ' and upper case.
    Return (StrComp(sStr, sStr.ToLower, CompareMethod.Binary) = 0)
  End Function

  Public Function IsUpper(ByVal sStr As String) As Boolean
    Return (StrComp(sStr, sStr.ToUpper, CompareMethod.Binary) = 0)
  End Function

  Public Function Change_Extension(ByVal sFile As String, ByVal sExt As String) As String
    Return System.IO.Path.ChangeExtension(sFile, sExt)
  End Function

  Public Function Get_DirName(ByVal sFile As String) As String
    ' Get the path without the file name.
    Dim sDir As String

    ' Special check to see if the parent is a FGDB
    If sFile.ToUpper.EndsWith(".GDB") Then
      ' A path ending in .gdb is a file geodatabase folder, so it is returned as the directory
      ' itself with a trailing backslash.
      sDir = sFile & "\"
    Else
      Try
        sDir = System.IO.Path.GetDirectoryName(sFile)
        sDir = AddBackslash(sDir)
      Catch ex As Exception
        ' An empty string is returned when the path cannot be parsed.
        sDir = ""
      End Try
    End If

    ' Special check to see if this file is inside a FGDB
    If sDir.ToUpper.Contains(".GDB") And Not sDir.ToUpper.EndsWith(".GDB\") Then
      ' Walks up out of the geodatabase: for C:\a.gdb\ds\fc the first pass gives C:\a.gdb\ds\,
      ' which contains .GDB but does not end with it, so the call repeats on C:\a.gdb\ds and
      ' returns C:\a.gdb\.
      sDir = Get_DirName(sDir.Substring(0, sDir.Length - 1))
    End If

    Return sDir
  End Function

  Public Sub Do_Events()
    Application.DoEvents()
  End Sub

  Public Function Get_Extension(ByVal sFile As String) As String
    Dim sExt As String
    Try
      sExt = System.IO.Path.GetExtension(sFile)
    Catch ex As Exception
      sExt = ""
    End Try
    Return sExt
  End Function

  Public Function Get_FileName(ByVal sFile As String) As String
    Dim sFileName As String
    Try
      sFileName = System.IO.Path.GetFileName(sFile)
    Catch ex As Exception
      sFileName = ""
    End Try
    Return sFileName
  End Function

  Public Function Get_Name(ByVal sFile As String) As String
    Dim sName As String
    Try
      sName = System.IO.Path.GetFileNameWithoutExtension(sFile)
    Catch ex As Exception
      sName = ""
    End Try
    Return sName
  End Function

  Public Function AddBackslash(ByVal str As String) As String
    ' Appends a backslash only when one is missing, so applying it twice is harmless.
    If str.EndsWith("\") Then
      Return str
    Else
      Return str & "\"
    End If
  End Function

  Public Sub Copy_File(ByVal sSource As String, ByVal sDest As String)
    Try
      ' The True argument overwrites an existing destination file.
      My.Computer.FileSystem.CopyFile(sSource, sDest, True)
    Catch ex As System.Exception
      Throw New Exception("Copy_File Failed: " & ex.Message)
    End Try
  End Sub

  Public Sub Rename_File(ByVal sSource As String, ByVal sDest As String)
    Dim localDest As String = sDest
    ' RenameFile accepts only a new name, not a path, so any folder part is stripped and the file
    ' stays in its source folder.
    If localDest.Contains("\") Then
      localDest = Get_FileName(localDest)
    End If

    Try
      My.Computer.FileSystem.RenameFile(sSource, localDest)
    Catch ex As System.Exception
      Throw New Exception("Rename_File Failed: " & ex.Message)
    End Try
  End Sub

  Public Function File_Exists(ByVal FName As String) As Boolean
    Try
      Return My.Computer.FileSystem.FileExists(FName)
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Function Directory_Exists(ByVal FName As String) As Boolean
    Try
      Return My.Computer.FileSystem.DirectoryExists(FName)
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Sub Delete_File(ByVal FName As String)
    ' A missing file is skipped silently; only a failed delete of an existing file raises.
    If File_Exists(FName) = True Then
      Try
        My.Computer.FileSystem.DeleteFile(FName)
      Catch ex As System.Exception
        Throw New Exception("Delete_File failed: " & ex.Message)
      End Try
    End If
  End Sub

  Public Sub Delete_Directory(ByVal FName As String, ByVal DDO As DeleteDirectoryOption)
    ' As with Delete_File, a missing folder is not an error.
    If Directory_Exists(FName) = True Then
      Try
        My.Computer.FileSystem.DeleteDirectory(FName, DDO)
      Catch ex As System.Exception
        Throw New Exception("Delete_Directory failed: " & ex.Message)
      End Try
    End If
  End Sub


  Public Function IsAlphaNumeric(ByVal sChr As String) As Boolean
    ' True when every character is an ASCII letter, digit or underscore; an empty string also
    ' gives True.
    Return (Not Regex.IsMatch(sChr, "[^0-9A-Za-z_]"))
  End Function

  Public Function RemoveFirstPhrase(ByRef sString As String, Optional ByVal sSep As String = ",") As String
    ' Remove a portion of the string up until the first appearance of sSep

    Dim sStr As String
    Dim sTemp As String
    Dim lLoc As Integer
    sTemp = sString

    ' For "a,b,c" this returns "a" and leaves "b,c" in sString; with no separator the whole text
    ' is returned and sString becomes empty.
    lLoc = InStr(sTemp, sSep)
    If lLoc = 0 Then 'No Separator
      sStr = sTemp
      sTemp = ""
    ElseIf lLoc = 1 Then ' A Separator character is in the fist position
      sStr = ""
      sTemp = Mid(sTemp, lLoc + 1, Len(sTemp) - lLoc)
    Else
      sStr = Mid(sTemp, 1, lLoc - 1)
      sTemp = Mid(sTemp, lLoc + 1, Len(sTemp) - lLoc)
    End If

    sString = sTemp
    Return sStr
  End Function

  Public Function RemoveFirstString(ByRef sString As String, ByVal sSep As String, ByVal sDel As String) As String
    ' Remove a portion of the string up until the first appearance of sSep
    'But don't break CurveArrays of csv. This assumes that leading and trailing characters are actually intended string qualifiers.

    Dim sStr As String
    Dim sTemp As String
    Dim lLoc As Integer
    Dim sRest As String
    sTemp = sString

    lLoc = InStr(sTemp, sSep)
    If lLoc <= 0 Then 'No Separator
      sStr = sTemp
      sTemp = ""
    ElseIf lLoc = 1 Then ' A Separator character is in the fist position
      sStr = ""
      sTemp = Mid(sTemp, lLoc + 1, Len(sTemp) - lLoc)
    Else
      sStr = Mid(sTemp, 1, lLoc - 1)
      sTemp = Mid(sTemp, lLoc + 1, Len(sTemp) - lLoc)
      ' A field that opens with the qualifier but does not close with it was cut at a separator
      ' inside quotes. For "'a,b',c" with sSep "," and sDel "'", sStr is "'a" and sTemp is "b',c".
      ' The text up to the next qualifier, "b'", is appended, giving "'a,b'". The separator after
      ' it is dropped, which leaves "c".
      If (Mid(sStr, 1, 1) = sDel And Mid(sStr, lLoc - 1, 1) <> sDel) Or
         (Mid(sStr, 1, 1) = sDel And lLoc = 2) Then
        'I got the comma inside the parentheses in csvs. Fun, fun...
        lLoc = InStr(sTemp, sDel)
        If (lLoc > 0) Then
          sRest = Mid(sTemp, 1, lLoc)
          sTemp = Mid(sTemp, lLoc + 1, sTemp.Length - lLoc)
          If (sTemp.Length > 0 And Mid(sTemp, 1, 1) = sSep) Then sTemp = Mid(sTemp, 2)
          sStr = sStr & "," & sRest
        End If
      End If
    End If

    sString = sTemp
    Return sStr
  End Function

  Public Function RemoveQuotes(ByRef sString As String, ByRef sQuote As String) As String
    Dim sStr As String
    sStr = sString
    If sStr.Length = 0 Then
      Return sStr
    End If

    ' Removes at most one character from each end, so sQuote is expected to be a single character;
    ' a lone quote becomes empty after the first strip and is returned at once.
    If sStr.StartsWith(sQuote) Then sStr = sStr.Substring(1)
    If sStr.Length = 0 Then
      Return sStr
    End If
    If sStr.EndsWith(sQuote) Then sStr = sStr.Substring(0, sStr.Length - 1)
    Return sStr
  End Function

  Public Function MakeValidFileName(ByVal sStr As String) As String
    Dim i As Integer
    Dim x As Integer
    Dim checkString As String
    ' Periods are removed as well, so "a.b:c" becomes "abc"; the inner loop runs backwards so
    ' removals do not shift the positions still to be checked.
    checkString = "\/:*?""<>|."
    For x = 0 To checkString.Length - 1
      If InStr(sStr, checkString.Substring(x, 1)) > 0 Then
        For i = sStr.Length - 1 To 0 Step -1
          If sStr.Substring(i, 1) = checkString.Substring(x, 1) Then
            sStr = sStr.Remove(i, 1)
          End If
        Next i
      End If
    Next
    Return sStr
  End Function

  Public Function GetTempFile(ByVal sPath As String, ByVal sExt As String) As String
    Dim sFile As String
    Do
      ' The existence check repeats until the eight-character name is unused in sPath; the
      ' extension is given without its dot.
      sFile = AddBackslash(sPath) & RandomString(8) & "." & sExt
    Loop While File_Exists(sFile)
    Return sFile
  End Function

  Public Function GetTempFolder(ByVal sPath As String) As String
    Dim sNewFolder As String
    Do
      sNewFolder = AddBackslash(sPath) & RandomString(8)
    Loop While Directory_Exists(sNewFolder)
    Return sNewFolder
  End Function

  Public Function RandomString(ByVal iNum As Integer) As String
    Dim AllowableChars() As Char = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789_".ToCharArray
    ' Static keeps a single Random for all calls, so quick successive calls do not restart the
    ' same sequence.
    Static Rand As New Random
    Dim s As String = ""
    For i As Integer = 1 To iNum
      If 1 = i Then
        ' The upper bound of Next is exclusive, so the first character is always one of the 26
        ' uppercase letters and a name never begins with a digit or underscore.
        s = s & AllowableChars(Rand.Next(0, 26))
      Else
        s = s & AllowableChars(Rand.Next(0, AllowableChars.Length))
      End If
    Next
    Return s
  End Function

  Public Function OccurancesOfString(ByVal sSource As String, ByVal sSearchString As String) As Integer
    Dim iOccurances As Integer
    iOccurances = 0
    ' Counts non-overlapping matches, e.g. "aa" occurs once in "aaa"; an empty search text gives 0.
    If sSource.Contains(sSearchString) AndAlso sSearchString <> "" Then
      Dim psource As String = sSource
      Do While psource.Contains(sSearchString)
        iOccurances += 1
        Dim loc As Integer = psource.IndexOf(sSearchString) + sSearchString.Length
        ' Cutting just past the end of each match keeps matches from overlapping; "abab" searched
        ' for "ab" counts one match, leaves "ab", counts again and stops at 2.
        psource = psource.Substring(loc)
      Loop
    End If
    Return iOccurances
  End Function

End Module
