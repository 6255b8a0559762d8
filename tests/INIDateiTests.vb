''' <summary>
''' Tests for cls_INIDatei. Each test builds its instance in a fresh random folder under the temp
''' path, and Dispose deletes that folder afterwards. The tests check that the constructor creates
''' the file and any missing folders, and how values are written, read and deleted. They also check
''' the exact LF-separated file layout, backups, and behaviour after the file is removed.
''' </summary>
Public Class INIDateiTests
  Implements IDisposable
  Private ReadOnly Ordner As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

  Public Sub Dispose() Implements IDisposable.Dispose
    If Directory.Exists(Ordner) Then Directory.Delete(Ordner, True)
  End Sub

  Private Function Neu() As cls_INIDatei
    ' The "neu" subfolder does not exist yet, so the constructor has to create it.
    Return New cls_INIDatei(Path.Combine(Ordner, "neu", "test.ini"))
  End Function

  <Fact>
  Public Sub New_legt_Ordner_und_leere_Datei_an()
    Dim Datei As String = Neu().NameINIDatei
    Assert.True(File.Exists(Datei))
    Assert.Equal(0, New FileInfo(Datei).Length)
    ' Relative file names resolve against the current directory, so the file lands in Ordner.
    Directory.SetCurrentDirectory(Ordner)
    Assert.True(File.Exists(New cls_INIDatei("ohne_ordner.ini").NameINIDatei))
  End Sub

  <Fact>
  Public Sub Write_und_Read_Wert()
    Dim INI As cls_INIDatei = Neu()
    INI.Write_Wert("Pfade", "Server", "alt")
    INI.Write_Wert("Pfade", "Server", "neu")
    INI.Write_Wert("Text", "Gruss", "Grüße äöü")
    Assert.Equal("neu", INI.Read_Wert("Pfade", "Server"))
    ' Section and key lookups ignore case.
    Assert.Equal("Grüße äöü", INI.Read_Wert("text", "GRUSS"))
    Assert.Equal("fehlt", INI.Read_Wert("Pfade", "Fehlt", "fehlt"))
    ' A length of 3 returns only two characters of "neu".
    Assert.Equal("ne", INI.Read_Wert("Pfade", "Server", , 3))
    ' A negative length returns the "#Fehler#" marker instead of a value.
    Assert.Equal("#Fehler#", INI.Read_Wert("Pfade", "Server", , -1))
    Assert.Equal("[Pfade]" & vbLf & "Server=neu" & vbLf & "[Text]" & vbLf & "Gruss=Grüße äöü" & vbLf, File.ReadAllText(INI.NameINIDatei))
    INI.Kill_INIDatei()
    ' Once the file is gone, reads return "" rather than the given default.
    Assert.Equal("", INI.Read_Wert("Pfade", "Server", "fehlt"))
  End Sub

  <Fact>
  Public Sub Delete_Schluessel_und_Abschnitt()
    Dim INI As cls_INIDatei = Neu()
    INI.Write_Wert("A", "Eins", "1")
    INI.Write_Wert("A", "Zwei", "2")
    INI.Write_Wert("B", "Drei", "3")
    INI.Delete_Schluessel("A", "Eins")
    Assert.Equal("weg", INI.Read_Wert("A", "Eins", "weg"))
    Assert.Equal("2", INI.Read_Wert("A", "Zwei"))
    INI.Delete_Abschnitt("A")
    Assert.Equal("weg", INI.Read_Wert("A", "Zwei", "weg"))
    Assert.Equal("[B]" & vbLf & "Drei=3" & vbLf, File.ReadAllText(INI.NameINIDatei))
  End Sub

  <Fact>
  Public Sub Do_Backup_und_Kill_INIDatei()
    Dim INI As cls_INIDatei = Neu()
    INI.Write_Wert("A", "Eins", "1")
    Dim Kopie As String = Path.Combine(Ordner, "sicherung", "kopie.ini")
    ' The "sicherung" folder is missing, so Do_Backup must create it.
    INI.Do_Backup(Kopie)
    Assert.Equal(File.ReadAllText(INI.NameINIDatei), File.ReadAllText(Kopie))
    Directory.SetCurrentDirectory(Ordner)
    INI.Do_Backup("ohne_ordner.ini")
    Assert.True(File.Exists(Path.Combine(Ordner, "ohne_ordner.ini")))
    INI.Kill_INIDatei()
    Assert.False(File.Exists(INI.NameINIDatei))
  End Sub
End Class
