' Keeps a list of connection entries in an encrypted file in the application's base directory, and
' rewrites that file after edits. Load and Save both pass through a plaintext temporary file in
' the same folder. Save writes tab-separated lines to it and encrypts them into the list file;
' Load decrypts into it and parses the lines; both delete it in a Finally block. EncryptFile and
' DecryptFile derive the same key and IV from one password through GenerateKeyFromPassword, so a
' file written by one is read back by the other. The constructor loads the list at once.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography


''' <summary>
''' Owns the in-memory entries; the indexes passed to Up, Down, DeleteItem and Items are zero-based
''' positions in _List.
''' </summary>
Public Class TMyConnectList

  Private _List As List(Of TMyConnectInfo)
  Private _ListFile As String
  '
  Const LIST_FILE_NAME As String = "connectlist.txt"
  Const DECRIPTED_FILE_NAME As String = "connectlist.dec.txt"

  ''' <summary>
  ''' Save and Load pass this fixed password to EncryptFile and DecryptFile. Changing it makes Load
  ''' derive a different key, so an existing list file could no longer be read back.
  ''' </summary>
  Private ReadOnly Property Password() As String
    Get
      Return "<connect-list-password>"
    End Get
  End Property

  Public ReadOnly Property DecriptedListFile() As String
    Get
      Return IncludeTrailingPathDelimiter(AppDomain.CurrentDomain.BaseDirectory) & DECRIPTED_FILE_NAME
    End Get
  End Property

  Public ReadOnly Property ListFile() As String
    Get
      Return IncludeTrailingPathDelimiter(AppDomain.CurrentDomain.BaseDirectory) & LIST_FILE_NAME
    End Get
  End Property

  ''' <summary>
  ''' Appends a backslash unless the path already ends in one, so "bin" becomes "bin\" and "bin\" is
  ''' returned unchanged; the file names can then be concatenated directly.
  ''' </summary>
  Private Function IncludeTrailingPathDelimiter(ByVal APath As String) As String
    If Right(APath, 1) <> "\" Then Return APath & "\"
    Return APath
  End Function

  ''' <summary>
  ''' Moves the entry at AIndex one place up and persists the result. Example on [A,B,C] with AIndex
  ''' 2: Insert(1, C) gives [A,C,B,C], then RemoveAt(3) drops the old copy, leaving [A,C,B]. Index 0
  ''' is ignored; an index past the end throws from the list before Save runs.
  ''' </summary>
  Public Sub Up(ByVal AIndex As Integer)
    If AIndex <= 0 Then Exit Sub
    _List.Insert(AIndex - 1, _List(AIndex))
    _List.RemoveAt(AIndex + 1)
    Save()
  End Sub

  ''' <summary>
  ''' Moves the entry one place down. On [A,B,C] with AIndex 0: Insert(2, A) gives [A,B,A,C], then
  ''' RemoveAt(0) leaves [B,A,C]. The last index is ignored, because inserting at AIndex + 2 would
  ''' then be past Count and throw.
  ''' </summary>
  Public Sub Down(ByVal AIndex As Integer)
    If AIndex >= _List.Count() - 1 Then Exit Sub
    _List.Insert(AIndex + 2, _List(AIndex))
    _List.RemoveAt(AIndex)
    Save()
  End Sub

  Public Sub DeleteItem(ByVal AIndex As Integer)
    ' Removal is by position and the file is rewritten at once; an out-of-range index throws
    ' before Save runs.
    _List.RemoveAt(AIndex)
    Save()
  End Sub

  '************************************************************
  Public Sub New()
    MyBase.New()
    _List = New List(Of TMyConnectInfo)()
    ' Reading from disk on construction means a new instance reflects the file at that moment; if
    ' there is no file, the list stays empty.
    Load()
  End Sub

  '************************************************************
  ' Sub -> AddItem
  '************************************************************
  Public Sub AddItem(ByVal AUserName As String, _
                     ByVal APassword As String, _
                     ByVal ADatabaseName As String, _
                     ByVal AHostName As String)
    ' The new entry keeps the default port 3306. Nothing is written to disk here, so the caller
    ' must call Save to keep the entry.
    Dim MyItem = New TMyConnectInfo()
    MyItem.UserName = AUserName
    MyItem.Password = APassword
    MyItem.DatabaseName = ADatabaseName
    MyItem.HostName = AHostName
    '
    Dim Flag As Boolean = True
    Dim Index As Integer = 0
    ' An entry that equals an existing one in all four fields is not added. The scan runs over
    ' every entry instead of stopping at the first match.
    For Index = 0 To _List.Count() - 1
      If _List(Index).UserName() = AUserName AndAlso _
         _List(Index).Password() = APassword AndAlso _
         _List(Index).DatabaseName() = ADatabaseName AndAlso _
         _List(Index).HostName() = AHostName Then
        Flag = False
      End If
    Next
    If Flag = True Then
      _List.Add(MyItem)
    End If
  End Sub

  '************************************************************
  ' Sub -> Save
  '************************************************************
  Public Sub Save()
    ' The plaintext file is overwritten in UTF-8 with one line per entry, tab-separated in the
    ' order user, password, database, host; Load reads the fields in the same order. PortNo is not
    ' written, so reloaded entries carry 3306.
    Dim MyStream As StreamWriter = New StreamWriter(Me.DecriptedListFile(), False, Encoding.UTF8)
    Try
      Try
        Dim Index As Integer = 0
        For Index = 0 To _List.Count() - 1
          MyStream.WriteLine(_List(Index).UserName() & vbTab & _
                             _List(Index).Password() & vbTab & _
                             _List(Index).DatabaseName() & vbTab & _
                             _List(Index).HostName())
        Next
      Finally
        ' The writer has to be closed before EncryptFile opens the same file for reading.
        MyStream.Flush()
        MyStream.Close()
      End Try
      ' Jetzt verschlüsseln
      EncryptFile(DecriptedListFile(), ListFile(), Password)
    Finally
      ' This runs even when writing or encrypting throws, so the plaintext copy does not stay on
      ' disk. If writing fails, EncryptFile never runs and the list file is left as it was.
      File.Delete(DecriptedListFile())
    End Try
  End Sub

  '************************************************************
  ' Sub -> Load
  '************************************************************
  Public Sub Load()
    ' Clearing first means a missing file leaves the list empty, and a failed read leaves only the
    ' entries parsed before the error.
    _List.Clear()
    Dim MyStream As StreamReader
    '
    If Not File.Exists(ListFile()) Then Exit Sub
    Try
      DecryptFile(ListFile(), DecriptedListFile(), Password)
      MyStream = New StreamReader(DecriptedListFile(), Encoding.UTF8)
      Try
        ' Peek returns -1 at end of file, so every remaining line is read. A line with fewer than
        ' four tab-separated fields makes the array index throw, and the outer Finally still
        ' deletes the plaintext.
        While MyStream.Peek > -1
          Dim Info As TMyConnectInfo = New TMyConnectInfo()
          Dim SplitArray() As String = Split(MyStream.ReadLine(), vbTab)
          Info.UserName = SplitArray(0)
          Info.Password = SplitArray(1)
          Info.DatabaseName = SplitArray(2)
          Info.HostName = SplitArray(3)
          _List.Add(Info)
        End While
      Finally
        MyStream.Close()
      End Try
      ' The decrypted text is encrypted again over the list file before the temporary copy is
      ' deleted.
      EncryptFile(DecriptedListFile(), ListFile(), Password)
    Finally
      File.Delete(DecriptedListFile())
    End Try
  End Sub

  '************************************************************
  Public ReadOnly Property Count() As Integer
    Get
      Return _List.Count()
    End Get
  End Property
  Default Public ReadOnly Property Items(Index As Integer) As TMyConnectInfo
    Get
      Return _List(Index)
    End Get
  End Property

  '************************************************************
  ' Key und IV aus passwort generieren
  '************************************************************
  Private Shared Sub GenerateKeyFromPassword(ByVal password As String, _
                                             ByVal keySize As Integer, _
                                             ByRef key As Byte(), _
                                             ByVal blockSize As Integer, _
                                             ByRef iv As Byte())
    ' The salt is fixed and the iteration count is 1000, so the same password always yields the
    ' same key and IV; EncryptFile and DecryptFile rely on that to match.
    Dim saltValueBytes As Byte() = Encoding.UTF8.GetBytes("<connect-list-salt>")
    Dim DeriveBytes As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(password, saltValueBytes)
    '
    DeriveBytes.IterationCount = 1000
    ' Both slices come from one derivation stream. With RijndaelManaged's default 256-bit key and
    ' 128-bit block, the first 32 bytes become the key and the next 16 bytes the IV.
    key = DeriveBytes.GetBytes(keySize \ 8)
    iv = DeriveBytes.GetBytes(blockSize \ 8)
  End Sub

  '************************************************************
  ' Datei Verschlüsseln
  '************************************************************
  Public Shared Sub EncryptFile(ByVal sourceFile As String, ByVal destFile As String, ByVal password As String)
    ' Generate a RijndaelManaged key object from the password.
    Dim rijn As RijndaelManaged = New RijndaelManaged()
    Dim key As Byte() = Nothing, iv As Byte() = Nothing
    GenerateKeyFromPassword(password, rijn.KeySize, key, rijn.BlockSize, iv)
    rijn.Key = key
    rijn.IV = iv
    ' Create the output file stream.
    Dim fout As New FileStream(destFile, FileMode.Create, FileAccess.Write)
    ' Create an ICryptoTransform that can encrypt data.
    Dim encryptor As ICryptoTransform = rijn.CreateEncryptor()
    '
    Dim encStream As New CryptoStream(fout, encryptor, CryptoStreamMode.Write)
    ' Create the input file stream.
    Dim fin As New FileStream(sourceFile, FileMode.Open, FileAccess.Read)
    ' Read all bytes from the input file and pass them to the
    ' encryption stream.
    Dim b As Byte() = New Byte(1024 - 1) {}
    Dim numBytesRead As Integer = 0
    ' Copies in 1024-byte chunks until Read returns 0; a short final read writes only numBytesRead
    ' bytes.
    Do
      numBytesRead = fin.Read(b, 0, b.Length)
      If numBytesRead = 0 Then Exit Do
      encStream.Write(b, 0, numBytesRead)
    Loop

    ' Close all streams.
    fin.Close()
    ' Closing the CryptoStream flushes the final padded block into fout, so it has to close before
    ' fout does.
    encStream.Close()
    encryptor.Dispose()
    fout.Close()
  End Sub

  '************************************************************
  ' Datei Entschlüsseln
  '************************************************************
  Public Shared Sub DecryptFile(ByVal sourceFile As String, ByVal destFile As String, ByVal password As String)
    ' Generate a RijndaelManaged key object from the password.
    Dim rijn As RijndaelManaged = New RijndaelManaged()
    Dim key As Byte() = Nothing, iv As Byte() = Nothing
    GenerateKeyFromPassword(password, rijn.KeySize, key, rijn.BlockSize, iv)
    rijn.Key = key
    rijn.IV = iv
    ' Create the streams used for decryption.
    Dim fin As New FileStream(sourceFile, FileMode.Open, FileAccess.Read)
    Dim decryptor As ICryptoTransform = rijn.CreateDecryptor()
    Dim decStream As New CryptoStream(fin, decryptor, CryptoStreamMode.Read)
    Dim fout As New FileStream(destFile, FileMode.Create, FileAccess.Write)
    Dim b As Byte() = New Byte((1024) - 1) {}
    Dim numBytesRead As Integer = 0
    Try
      Do
        ' The decrypting stream removes the padding on its last read. A wrong key or a damaged
        ' file can surface here as a CryptographicException, and the Finally then releases both
        ' files.
        numBytesRead = decStream.Read(b, 0, b.Length)
        If numBytesRead = 0 Then Exit Do
        fout.Write(b, 0, numBytesRead)
      Loop
    Finally
      ' Both files are released even when Read throws.
      fout.Close()
      fin.Close()
    End Try
    decStream.Close()
    decryptor.Dispose()
  End Sub

End Class
