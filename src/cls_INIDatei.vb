''' <summary>
''' Wraps the Windows profile-string API so a program can read, write and delete the keys and
''' sections of one INI file, whose path is held in _NameINIDatei. Setting that path, including
''' through the constructor, creates the file and its folder when they are missing. Each later
''' operation first checks that the file exists and quietly does nothing when it does not. Errors
''' are caught locally: reads return "#Fehler#", writes and deletions show a message box, and backup
''' and file deletion show one only on request.
''' </summary>
Public Class cls_INIDatei

#Region "Variablen"
  Private _NameINIDatei As String = ""
#End Region

#Region "APIs definieren"
  Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpSchluesselName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
  Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
  ''' <summary>
  ''' This declares the same entry point with integer parameters. Passing 0 for both key and value
  ''' sends null pointers, and a null key makes Windows remove the whole section.
  ''' </summary>
  Private Declare Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal Section As String, ByVal NoKey As Integer, ByVal NoSetting As Integer, ByVal FileName As String) As Integer
  ''' <summary>
  ''' The same call once more: passing 0 for the value sends a null pointer, which makes Windows remove the key.
  ''' </summary>
  Private Declare Function DeletePrivateProfileKey Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal Section As String, ByVal Key As String, ByVal NoSetting As Integer, ByVal FileName As String) As Integer
#End Region

  ' "Konstruktor"-Methode
  Public Sub New(ByVal INIDateiName As String)
    ' This goes through the property rather than the field, so a missing file is created right
    ' away.
    NameINIDatei = INIDateiName
  End Sub

  ' Den Namen der INI-Datei festlegen
  Public Property NameINIDatei() As String
    Get
      Return _NameINIDatei
    End Get

    Set(ByVal value As String)
      _NameINIDatei = value
      Try
        If System.IO.File.Exists(_NameINIDatei) = False Then Call Create_INIDatei()
      Catch ex As Exception
        MsgBox(ex.Message)
      End Try
    End Set
  End Property

  ' Lesen von Werten
  Public Function Read_Wert(ByVal Abschnitt As String,
                            ByVal Schluessel As String,
                            Optional ByVal Standardwert As String = "",
                            Optional ByVal BufferSize As Integer = 1024) _
                            As String

    Try
      If System.IO.File.Exists(_NameINIDatei) Then
        ' The buffer is filled with BufferSize spaces for the API to write into. The API returns
        ' the number of characters copied: for a stored value "abc" it returns 3, and Left cuts
        ' off the unused padding. Longer values come back cut short to fit the buffer.
        Dim WertBuffer As String = Space(BufferSize)
        ' When the section or key is absent, Windows copies Standardwert instead. A missing file,
        ' however, yields "" whatever Standardwert is.
        Dim WertGesamt As Integer = GetPrivateProfileString(Abschnitt, Schluessel, Standardwert, WertBuffer, BufferSize, _NameINIDatei)
        Return Left(WertBuffer, WertGesamt)
      Else
        Return ""
      End If
    Catch ex As Exception
      Return "#Fehler#"
    End Try
  End Function

  ' Schreiben von Werten
  Public Sub Write_Wert(ByVal Abschnitt As String,
                        ByVal Schluessel As String,
                        ByVal Wert As String)

    Try
      If System.IO.File.Exists(_NameINIDatei) Then
        Dim Result As Integer = WritePrivateProfileString(Abschnitt, Schluessel, Wert, _NameINIDatei)
        ' A return of 0 means the write failed. The new Win32Exception takes the last system
        ' error, so the handler below shows that error's message.
        If Result = 0 Then Throw New System.ComponentModel.Win32Exception()
      End If
    Catch ex As Exception
      MsgBox(ex.Message)
    End Try
  End Sub

  ' Löschen eines Wertes
  Public Sub Delete_Schluessel(ByVal Abschnitt As String,
                               ByVal Schluessel As String)

    Try
      If System.IO.File.Exists(_NameINIDatei) Then
        ' 0 sends a null value, which makes Windows remove the key from the section.
        DeletePrivateProfileKey(Abschnitt, Schluessel, 0, _NameINIDatei)
      End If
    Catch ex As Exception
      MsgBox(ex.Message)
    End Try
  End Sub

  ' Löschen eines Abschnitts
  Public Sub Delete_Abschnitt(ByVal Abschnitt As String)

    Try
      If System.IO.File.Exists(_NameINIDatei) Then
        DeletePrivateProfileSection(Abschnitt, 0, 0, _NameINIDatei)
      End If
    Catch ex As Exception
      MsgBox(ex.Message)
    End Try
  End Sub

  ' Anlegen einer Sicherheitskopie
  Public Sub Do_Backup(ByVal ZielDatei As String,
                       Optional FehlermeldungAnzeigen As Boolean = False)

    Try
      If System.IO.File.Exists(_NameINIDatei) Then
        ' The path is made absolute first, so a bare file name still yields a folder, which is
        ' created before copying.
        Dim NamePfadZieldatei As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(ZielDatei))
        If System.IO.Directory.Exists(NamePfadZieldatei) = False Then System.IO.Directory.CreateDirectory(NamePfadZieldatei)
        ' Copy does not overwrite: an existing ZielDatei throws, shown only with FehlermeldungAnzeigen.
        System.IO.File.Copy(_NameINIDatei, ZielDatei)
      End If

    Catch ex As Exception
      If FehlermeldungAnzeigen Then MsgBox(ex.Message)
    End Try
  End Sub

  ' Löschen der INI-Datei
  Public Sub Kill_INIDatei(Optional FehlermeldungAnzeigen As Boolean = False)

    Try
      If System.IO.File.Exists(_NameINIDatei) Then System.IO.File.Delete(_NameINIDatei)

    Catch ex As Exception
      If FehlermeldungAnzeigen Then MsgBox(ex.Message)
    End Try
  End Sub

  ' Anlegen einer INI-Datei
  Private Sub Create_INIDatei()

    Try
      ' It returns without creating anything while no name is set.
      If _NameINIDatei = Nothing Then Exit Sub
      If System.IO.File.Exists(_NameINIDatei) Then Exit Sub

      Dim NamePfadIniDatei As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(_NameINIDatei))
      If System.IO.Directory.Exists(NamePfadIniDatei) = False Then _
        System.IO.Directory.CreateDirectory(NamePfadIniDatei)
      ' CreateText makes an empty file, and closing the writer at once releases it before the
      ' profile API opens it later.
      Dim _INIDatei As IO.StreamWriter = IO.File.CreateText(_NameINIDatei)
      _INIDatei.Close()
      _INIDatei.Dispose()

    Catch ex As Exception
      MsgBox(ex.Message)
    End Try
  End Sub

  ' Anlegen einer INI-Datei mit angegebenem Namen
  Private Sub Create_INIDatei(ByVal NameInIDatei As String)

    Try
      If System.IO.File.Exists(NameInIDatei) Then Exit Sub
      Dim NamePfadIniDatei As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(NameInIDatei))
      If System.IO.Directory.Exists(NamePfadIniDatei) = False Then System.IO.Directory.CreateDirectory(NamePfadIniDatei)
      ' The file is created only if its folder now exists; an existing file was already left alone
      ' above.
      If System.IO.Directory.Exists(NamePfadIniDatei) = True Then System.IO.File.Create(NameInIDatei)

    Catch ex As Exception
      MsgBox(ex.Message)
    End Try
  End Sub

End Class
