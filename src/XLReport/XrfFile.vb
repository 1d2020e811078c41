Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Data
Imports System.Data.Common
Imports DocumentFormat.OpenXml.Packaging
Imports XLReportGen.XLReport

Namespace XLReport
Friend Class XrfFile
  ''' <summary>
  ''' Cap on the numbered NameN/UserN/PasswordN/ConnectionStringN/DataProviderN keys that ReadHead
  ''' accepts; a data source whose number is larger than this is ignored.
  ''' </summary>
  Public Const MaxDataSourcesCount As Short = 10
  Public Const MaxParametersCount As Short = 10
  ''' <summary>
  ''' First word that ReadFlag requires on the opening line; WriteAll writes it followed by
  ''' "Version" and the version.
  ''' </summary>
  Private Const XrfFlag As String = "ExcelReport"
  Private Const CurrentVersion As String = "5.0"
  Friend Version As String
  Friend XrfFileName As String
  Friend TemplateFileName As String
  Friend ReportFileName As String
  Friend ReportFileType As String
  Friend ProtectedReport As Boolean
  Friend ReportPassword As String
  Friend LogFileName As String
  Friend ActualTemplateName As String
  Friend ActualReportFileName As String
  Friend ActualLogFileName As String
  ''' <summary>
  ''' One data source from the [Data Source] section: either a DSN name with user and password, or a
  ''' full connection string. WriteAll chooses between these forms by whether ConString is empty.
  ''' </summary>
  Public Structure DataSourceStruct
    Dim Name As String
    Dim User As String
    Dim Password As String
    Dim ConString As String
    ''' <summary>
    ''' Provider code 1 is OleDb, 2 is SqlClient and 3 is OracleClient; any other value, including
    ''' the default 0, makes ConnectDataSource use the Odbc provider.
    ''' </summary>
    Dim Provider As Short
  End Structure
  ''' <summary>
  ''' After ReadHead it holds exactly the highest NameN index seen, so gaps keep blank entries.
  ''' Connection, DataReader and DSConnected are resized to the same length and share its indexes.
  ''' </summary>
  Friend DataSources() As DataSourceStruct
  Friend EncryptedPassword As Boolean
  ''' <summary>
  ''' One report parameter. Name is the literal text that ReplaceParameters searches for, and
  ''' DefaultValue is what replaces it.
  ''' </summary>
  Public Structure ParameterStruct
    Dim Name As String
    Dim Title As String
    Dim DefaultValue As String
  End Structure
  Friend Parameters() As ParameterStruct
  ''' <summary>
  ''' Cleared after a successful ReadHead or WriteAll; nothing in this class sets it to True.
  ''' </summary>
  Friend XrfHeadChanged As Boolean
  Friend XrfTextChanged As Boolean
  ''' <summary>
  ''' LineBuffer, LineCounter and ReadFinished are reset by ProcessText before each run; the loop
  ''' there ends only when ReadFinished or IsCanceled becomes True.
  ''' </summary>
  Friend LineBuffer As String
  Friend LineCounter As Integer
  Friend ReadFinished As Boolean
  ''' <summary>
  ''' Opened for editing by CreateReportFile. CloseReportFile closes it on success, and Run's catch
  ''' disposes it on failure.
  ''' </summary>
  Friend Document As SpreadsheetDocument = Nothing
  ''' <summary>
  ''' These three arrays are indexed like DataSources. DSConnected records which indexes Run
  ''' connected, so that only those are closed again.
  ''' </summary>
  Friend Connection() As DbConnection
  Friend DataReader() As DbDataReader
  Friend DSConnected() As Boolean
  Friend LogWriter As StreamWriter = Nothing
  ''' <summary>
  ''' Per-run counters, zeroed by ReadyToRun. ErrorsCount is incremented by WriteErrLog and shown on
  ''' the form in window mode.
  ''' </summary>
  Friend SQLsCount As Short = 0
  Friend ErrorsCount As Short = 0
  Friend IsCanceled As Boolean
  Public Sub New()
    XrfFileName = ""
    Call Initialize()
  End Sub
  ''' <summary>
  ''' Resets the header settings to an empty configuration with the current version. ReadHead calls
  ''' it first, so fields absent from a file never keep values from an earlier load.
  ''' </summary>
  Friend Sub Initialize()
    Version = CurrentVersion
    TemplateFileName = ""
    ReportFileName = ""
    ReportFileType = ""
    ProtectedReport = False
    ReportPassword = ""
    LogFileName = ""
    ActualTemplateName = ""
    ActualReportFileName = ""
    ActualLogFileName = ""
    ' ReDim to -1 gives zero-length arrays, so Count is 0 and every loop over them runs no times.
    ReDim DataSources(-1)
    EncryptedPassword = False
    ReDim Parameters(-1)
    XrfHeadChanged = False
    XrfTextChanged = False
  End Sub
  ''' <summary>
  ''' Call before Run so that counters and the cancel flag from an earlier run do not carry over.
  ''' </summary>
  Friend Sub ReadyToRun()
    SQLsCount = 0
    ErrorsCount = 0
    IsCanceled = False
  End Sub
  ''' <summary>
  ''' Transforms bytArray in place with a keystream made from bytKey. Because the keystream depends
  ''' only on the key and is combined by XOR, applying the same key twice gives back the input.
  ''' </summary>
  Friend Sub EncryptRC4(ByRef bytArray() As Byte, ByRef bytKey() As Byte)
    Dim byteSBox(255) As Byte
    Dim byteTempSBox(255) As Byte
    Dim temp As Byte
    Dim iTempCount As Integer
    Dim intIdx As Integer = 0
    Dim intSwap As Integer = 0
    Dim intSw As Integer = 0
    Dim lngKeyLength As Long

    ' UBound of an empty key array is -1, so the length is 0 and the key table below keeps its
    ' zero bytes.
    lngKeyLength = UBound(bytKey) + 1
    If lngKeyLength > 0 Then
      ' Repeats the key cyclically over 256 slots; for example, a 3-byte key fills the slots with
      ' k0 k1 k2 k0 k1 k2 and so on.
      For iTempCount = 0 To 255
        If intIdx >= lngKeyLength Then intIdx = 0
        byteTempSBox(iTempCount) = bytKey(intIdx)
        intIdx = intIdx + 1
      Next
    End If

    ' Starts the S-box as the identity permutation 0..255. The assignment narrows the Integer
    ' counter to Byte, which Option Strict Off allows.
    For iTempCount = 0 To 255
      byteSBox(iTempCount) = iTempCount
    Next
    intIdx = intIdx + 1

    ' Key scheduling: each slot is swapped with one chosen by a running index built from the S-box
    ' and key table, so the final permutation depends on the key.
    For iTempCount = 0 To 255
      intIdx = (intIdx + byteSBox(iTempCount) + byteTempSBox(iTempCount)) Mod 256
      temp = byteSBox(iTempCount)
      byteSBox(iTempCount) = byteSBox(intIdx)
      byteSBox(intIdx) = temp
    Next
    intIdx = 0
    intSwap = 0
    intSw = 0
    ' Generation: each data byte advances two indexes, swaps two S-box entries and is XORed with
    ' one more S-box entry. The S-box keeps changing, so the output for a byte depends on its
    ' position.
    For intSw = 0 To UBound(bytArray)
      intIdx = (intIdx + 1) Mod 256
      intSwap = (intSwap + byteSBox(intIdx)) Mod 256
      temp = byteSBox(intIdx)
      byteSBox(intIdx) = byteSBox(intSwap)
      byteSBox(intSwap) = temp
      bytArray(intSw) = bytArray(intSw) Xor byteSBox((byteSBox(intIdx) + byteSBox(intSwap) Mod 256) Mod 256)
    Next intSw
  End Sub
  ''' <summary>
  ''' Decryption is the same operation, because XOR with the same keystream reverses itself.
  ''' </summary>
  Friend Sub DecryptRC4(ByRef bytArray() As Byte, ByRef bytKey() As Byte)
    Call EncryptRC4(bytArray, bytKey)
  End Sub
  ''' <summary>
  ''' String form used for stored passwords. Text becomes bytes in the system default encoding, is
  ''' transformed, and is returned as Base64 so that the result can be written on one text line of
  ''' the file.
  ''' </summary>
  Private Function EncryptRC4(ByVal strInput As String, ByVal strKey As String) As String
    Dim bytKey() As Byte
    Dim bytMessage() As Byte

    bytKey = System.Text.Encoding.Default.GetBytes(strKey)
    bytMessage = System.Text.Encoding.Default.GetBytes(strInput)
    Call EncryptRC4(bytMessage, bytKey)
    Return Convert.ToBase64String(bytMessage)
  End Function
  ''' <summary>
  ''' Reverses the string EncryptRC4: Base64 decoding, then the byte transform, then decoding with
  ''' the same default encoding. Input that is not valid Base64 throws, and callers catch it.
  ''' </summary>
  Private Function DecryptRC4(ByVal strInput As String, ByVal strKey As String) As String
    Dim bytKey() As Byte
    Dim bytMessage() As Byte

    bytMessage = Convert.FromBase64String(strInput)
    bytKey = System.Text.Encoding.Default.GetBytes(strKey)
    Call DecryptRC4(bytMessage, bytKey)
    Return System.Text.Encoding.Default.GetString(bytMessage)
  End Function
  ''' <summary>
  ''' Replaces only the password value inside a connection string with its encrypted Base64 form.
  ''' The user id from the same string is the key, so DecryptPasswordInConnection can rebuild the
  ''' same key from the stored string.
  ''' </summary>
  Private Function EncryptPasswordInConnection(ByVal strConnectionString As String) As String
    Dim strPasswordKey As String
    Dim strPasswordValue As String
    Dim strUIDValue As String
    Dim strConnStrResult As String

    strUIDValue = ""
    strPasswordKey = ""
    strPasswordValue = ""
    strConnStrResult = strConnectionString
    Try
      Dim connStrBuilder As New System.Data.Common.DbConnectionStringBuilder()
      connStrBuilder.ConnectionString = strConnectionString
      ' Keys are compared without case, so "PWD" and "Password" both match. If a key appears twice
      ' in the loop, the later one wins.
      For Each akey As String In connStrBuilder.Keys
        Select Case akey.ToLower
          Case "password", "pwd"
            strPasswordKey = akey
            strPasswordValue = connStrBuilder.Item(akey)
          Case "user id", "uid"
            strUIDValue = connStrBuilder.Item(akey)
          Case Else
        End Select
      Next
      ' Nothing is changed when there is no password. Any parsing or encryption exception is
      ' swallowed, and the original string is returned unchanged.
      If strPasswordValue <> "" And strPasswordKey <> "" Then connStrBuilder.Item(strPasswordKey) = EncryptRC4(strPasswordValue, strUIDValue)
      strConnStrResult = connStrBuilder.ConnectionString
    Catch ex As Exception
    End Try
    Return strConnStrResult
  End Function
  ''' <summary>
  ''' Mirror of EncryptPasswordInConnection. It decrypts the password value using the user id found
  ''' in the same string, and returns the input unchanged if parsing or decoding throws.
  ''' </summary>
  Private Function DecryptPasswordInConnection(ByVal strConnectionString As String) As String
    Dim strPasswordKey As String
    Dim strPasswordValue As String
    Dim strUIDValue As String
    Dim strConnStrResult As String

    strUIDValue = ""
    strPasswordKey = ""
    strPasswordValue = ""
    strConnStrResult = strConnectionString
    Try
      Dim connStrBuilder As New System.Data.Common.DbConnectionStringBuilder()
      connStrBuilder.ConnectionString = strConnectionString
      For Each akey As String In connStrBuilder.Keys
        Select Case akey.ToLower
          Case "password", "pwd"
            strPasswordKey = akey
            strPasswordValue = connStrBuilder.Item(akey)
          Case "user id", "uid"
            strUIDValue = connStrBuilder.Item(akey)
          Case Else
        End Select
      Next
      If strPasswordValue <> "" And strPasswordKey <> "" Then connStrBuilder.Item(strPasswordKey) = DecryptRC4(strPasswordValue, strUIDValue)
      strConnStrResult = connStrBuilder.ConnectionString
    Catch ex As Exception
    End Try
    Return strConnStrResult
  End Function
  ''' <summary>
  ''' Scans the text one character at a time. At each position it tries the parameters in list order
  ''' and copies the first one whose whole Name appears there as its DefaultValue; otherwise it
  ''' copies the character. Names are matched literally and are case-sensitive.
  ''' </summary>
  Friend Function ReplaceParameters(ByVal strSentence As String, ByVal paramList() As ParameterStruct) As String
    Dim strPrefixChar As String
    Dim intPtr As Integer
    Dim shtIdx As Short
    Dim strResult As String

    strPrefixChar = ""
    intPtr = 0
    strResult = ""
    Do While intPtr < strSentence.Length
      strPrefixChar = strSentence.Substring(intPtr, 1)
      ' List order decides overlaps. If "@n" comes before "@nn", the text "@nn" matches "@n" and
      ' the second "n" is kept as plain text.
      For shtIdx = 0 To paramList.Count - 1
        If paramList(shtIdx).Name <> "" Then
          If strPrefixChar = paramList(shtIdx).Name.Substring(0, 1) Then
            ' The length check stops Substring from running past the end when a name is longer
            ' than the text that is left.
            If intPtr + paramList(shtIdx).Name.Length <= strSentence.Length Then
              If paramList(shtIdx).Name = strSentence.Substring(intPtr, paramList(shtIdx).Name.Length) Then
                strResult = strResult & paramList(shtIdx).DefaultValue
                intPtr = intPtr + paramList(shtIdx).Name.Length
                ' After a substitution the scan continues right after the matched name. A
                ' replacement value is never scanned again, so a default that contains another
                ' name is not expanded.
                Continue Do
              End If
            End If
          End If
        End If
      Next
      strResult = strResult & strPrefixChar
      intPtr = intPtr + 1
    Loop
    ReplaceParameters = strResult.TrimEnd(" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr)
  End Function
  ''' <summary>
  ''' Prefixes the file line with a yyyyMMdd HH:mm:ss stamp unless blnTime is False. In window mode
  ''' it also appends the unstamped line to the run form. Because both writes are in one Try, a
  ''' failure on the file side also skips the form update.
  ''' </summary>
  Public Sub WriteLog(ByRef targetWriter As StreamWriter, ByRef strLine As String, Optional ByVal blnTime As Boolean = True)
    Try
      If blnTime Then
        targetWriter.WriteLine("[" & Today.ToString("yyyyMMdd") & " " & TimeOfDay.ToString("HH:mm:ss") & "]    " & strLine)
      Else
        targetWriter.WriteLine(strLine)
      End If
      If StartUp.isInWinMode Then StartUp.frmRun.txtLog.AppendText(strLine & vbCrLf)
    Catch ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' Writes the message, and the description only if it is not empty, then counts the error. The
  ''' count goes up even when the writes fail, because WriteLog swallows its own exceptions.
  ''' </summary>
  Public Sub WriteErrLog(ByRef targetWriter As StreamWriter, ByRef strErr As String, Optional ByRef strErrDescription As String = "")
    Try
      Call WriteLog(targetWriter, "Error: " & strErr)
      If strErrDescription <> "" Then Call WriteLog(targetWriter, "Error Info: " & strErrDescription)
      ErrorsCount = ErrorsCount + 1
      If StartUp.isInWinMode Then StartUp.frmRun.lblErrorsCount.Text = ErrorsCount.ToString("#,##0")
    Catch ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' Checks only the first line. It returns True when the first word equals XrfFlag, and takes the
  ''' version from the word after a "Version" word.
  ''' </summary>
  Friend Function ReadFlag(ByRef sr As StreamReader) As Boolean
    Dim strLine As String
    Dim intPos As Integer

    Try
      ReadFlag = False
      ' A flag line without a version word leaves Version at "2.0"; this default is set before
      ' anything is read.
      Version = "2.0"
      If sr.EndOfStream = False Then
        strLine = sr.ReadLine
        intPos = 1
        If XrfFlag = StringPro.strGetWordBySymbol(strLine, intPos, False) Then
          ReadFlag = True
          If StringPro.strGetWordBySymbol(strLine, intPos, False).ToUpper = "VERSION" Then Version = StringPro.strGetWordBySymbol(strLine, intPos, False)
        End If
      End If
    Catch ex As Exception
    End Try
  End Function
  ''' <summary>
  ''' Parses key=value lines under [Data Source], [File] and [Parameter] until the [SQL] header,
  ''' leaving the reader at the first line of SQL text for ReadText. Returns False if an exception
  ''' stops it, though the Finally still trims the arrays.
  ''' </summary>
  Friend Function ReadHead(ByRef sr As StreamReader) As Boolean
    Dim intIdx As Short
    Dim intIdxDS As Short
    Dim intIdxParam As Short
    Dim strLine As String
    Dim intEqual As Integer
    Dim strKey As String
    Dim strValue As String
    Dim intSection As Short
    Dim shtDataSourcesCount As Short
    Dim shtParameterCount As Short

    intSection = 0
    shtDataSourcesCount = 0
    shtParameterCount = 0
    ReadHead = False
    Try
      Call Initialize()
      ' Arrays start at full capacity so that numbered keys can arrive in any order; the Finally
      ' block shrinks them.
      ReDim DataSources(MaxDataSourcesCount - 1)
      ReDim Parameters(MaxParametersCount - 1)
      For intIdx = 0 To MaxDataSourcesCount - 1
        DataSources(intIdx).Name = ""
        DataSources(intIdx).User = ""
        DataSources(intIdx).Password = ""
        DataSources(intIdx).ConString = ""
        DataSources(intIdx).Provider = 0
      Next
      For intIdx = 0 To MaxParametersCount - 1
        Parameters(intIdx).Name = ""
        Parameters(intIdx).Title = ""
        Parameters(intIdx).DefaultValue = ""
      Next
      ' Sections may appear in any order and may repeat. An unknown header sets section 0, and its
      ' keys are skipped until the next known header.
      Do While sr.EndOfStream = False
        strLine = sr.ReadLine
        strLine = strLine.Trim
        ' Blank lines are skipped here, which is why the Substring(0, 1) check on the next branch
        ' never sees an empty string.
        If strLine = "" Then
        ElseIf strLine.Substring(0, 1) = "[" Then
          Select Case strLine.ToUpper
            Case "[DATA SOURCE]"
              intSection = 1
            Case "[FILE]"
              intSection = 2
            Case "[PARAMETER]"
              intSection = 3
            Case "[SQL]"
              intSection = 4
              ' Stops at [SQL] without reading further, so the rest of the stream is left for
              ' ReadText.
              Exit Do
            Case Else
              intSection = 0
          End Select
        Else
          ' Lines with no "=", or with "=" as the first character, have no key and are ignored.
          intEqual = strLine.IndexOf("="c)
          If intEqual > 0 Then
            strKey = strLine.Substring(0, intEqual).Trim.ToUpper
            strValue = strLine.Substring(intEqual + 1).Trim
            Select Case intSection
              Case 1
                If strKey = "ENCRYPTPASSWORD" Then
                  If strValue.ToUpper = "Y" Then EncryptedPassword = True
                ElseIf strKey.Length >= 4 AndAlso strKey.Substring(0, 4) = "NAME" Then
                  ' The suffix must be one or two digits. "NAME3" gives index 3 and slot 2,
                  ' "NAME12" passes the pattern but is rejected by the range check, and "NAMEX" is
                  ' ignored.
                  If System.Text.RegularExpressions.Regex.IsMatch(strKey.Substring(4), "^\d{1,2}$") Then
                    intIdxDS = CType(strKey.Substring(4), Integer)
                    ' Only NameN raises the data source count. A UserN or ConnectionStringN whose
                    ' number is higher than every NameN is stored, but the final resize cuts it
                    ' off.
                    If intIdxDS >= 1 And intIdxDS <= MaxDataSourcesCount Then
                      DataSources(intIdxDS - 1).Name = strValue
                      If intIdxDS > shtDataSourcesCount Then shtDataSourcesCount = intIdxDS
                    End If
                  End If
                ElseIf strKey.Length >= 16 AndAlso strKey.Substring(0, 16) = "CONNECTIONSTRING" Then
                  If System.Text.RegularExpressions.Regex.IsMatch(strKey.Substring(16), "^\d{1,2}$") Then
                    intIdxDS = CType(strKey.Substring(16), Integer)
                    ' The value always goes through DecryptPasswordInConnection, which returns the
                    ' string unchanged if parsing or decoding throws.
                    If intIdxDS >= 1 And intIdxDS <= MaxDataSourcesCount Then DataSources(intIdxDS - 1).ConString = DecryptPasswordInConnection(strValue)
                  End If
                ElseIf strKey.Length >= 12 AndAlso strKey.Substring(0, 12) = "DATAPROVIDER" Then
                  If System.Text.RegularExpressions.Regex.IsMatch(strKey.Substring(12), "^\d{1,2}$") Then
                    intIdxDS = CType(strKey.Substring(12), Integer)
                    If intIdxDS >= 1 And intIdxDS <= MaxDataSourcesCount Then
                      ' The value is compared without case. Unknown names store 0, which
                      ' ConnectDataSource treats as Odbc.
                      Select Case strValue.ToUpper
                        Case "OLEDB"
                          DataSources(intIdxDS - 1).Provider = 1
                        Case "SQLCLIENT"
                          DataSources(intIdxDS - 1).Provider = 2
                        Case "ORACLECLIENT"
                          DataSources(intIdxDS - 1).Provider = 3
                        Case Else
                          DataSources(intIdxDS - 1).Provider = 0
                      End Select
                    End If
                  End If
                ElseIf strKey.Length >= 4 AndAlso strKey.Substring(0, 4) = "USER" Then
                  If System.Text.RegularExpressions.Regex.IsMatch(strKey.Substring(4), "^\d{1,2}$") Then
                    intIdxDS = CType(strKey.Substring(4), Integer)
                    If intIdxDS >= 1 And intIdxDS <= MaxDataSourcesCount Then DataSources(intIdxDS - 1).User = strValue
                  End If
                ElseIf strKey.Length >= 8 AndAlso strKey.Substring(0, 8) = "PASSWORD" Then
                  If System.Text.RegularExpressions.Regex.IsMatch(strKey.Substring(8), "^\d{1,2}$") Then
                    intIdxDS = CType(strKey.Substring(8), Integer)
                    If intIdxDS >= 1 And intIdxDS <= MaxDataSourcesCount Then DataSources(intIdxDS - 1).Password = strValue
                  End If
                End If
              Case 2
                Select Case strKey
                  Case "REPORTTEMPLATEFILENAME"
                    TemplateFileName = strValue
                  Case "REPORTFILENAME"
                    ReportFileName = strValue
                  Case "REPORTFILETYPE"
                    ReportFileType = strValue
                  Case "PROTECTREPORT"
                    If strValue.ToUpper = "Y" Then ProtectedReport = True
                  Case "PROTECTIONPASSWORD"
                    ' WriteAll writes this value inside double quotes. Trimming single and double
                    ' quotes here makes the saved and loaded passwords equal.
                    ReportPassword = strValue.Trim("'"c, """"c)
                  Case "LOGFILENAME"
                    LogFileName = strValue
                  Case Else
                End Select
              Case 3
                If strKey.Length >= 4 AndAlso strKey.Substring(0, 4) = "NAME" Then
                  If System.Text.RegularExpressions.Regex.IsMatch(strKey.Substring(4), "^\d{1,2}$") Then
                    intIdxParam = CType(strKey.Substring(4), Integer)
                    If intIdxParam >= 1 And intIdxParam <= MaxParametersCount Then
                      Parameters(intIdxParam - 1).Name = strValue
                      If intIdxParam > shtParameterCount Then shtParameterCount = intIdxParam
                    End If
                  End If
                ElseIf strKey.Length >= 5 AndAlso strKey.Substring(0, 5) = "TITLE" Then
                  If System.Text.RegularExpressions.Regex.IsMatch(strKey.Substring(5), "^\d{1,2}$") Then
                    intIdxParam = CType(strKey.Substring(5), Integer)
                    If intIdxParam >= 1 And intIdxParam <= MaxParametersCount Then Parameters(intIdxParam - 1).Title = strValue
                  End If
                ElseIf strKey.Length >= 7 AndAlso strKey.Substring(0, 7) = "DEFAULT" Then
                  If System.Text.RegularExpressions.Regex.IsMatch(strKey.Substring(7), "^\d{1,2}$") Then
                    intIdxParam = CType(strKey.Substring(7), Integer)
                    If intIdxParam >= 1 And intIdxParam <= MaxParametersCount Then Parameters(intIdxParam - 1).DefaultValue = strValue
                  End If
                End If
              Case Else
            End Select
          End If
        End If
      Loop
      ' Password entries are decrypted only after the whole header is read. The key is the User of
      ' the same index, so the order of the User and Password lines in the file does not matter.
      If EncryptedPassword Then
        For intIdx = 0 To shtDataSourcesCount - 1
          DataSources(intIdx).Password = DecryptRC4(DataSources(intIdx).Password, DataSources(intIdx).User)
        Next
      End If
      XrfHeadChanged = False
      ReadHead = True
    Catch ex As Exception
    Finally
      ' Runs on success and on failure. With no NameN key the count is 0 and ReDim to -1 gives
      ' empty arrays. Connection, DataReader and DSConnected get the same length as DataSources.
      ReDim Preserve DataSources(shtDataSourcesCount - 1)
      ReDim Preserve Connection(shtDataSourcesCount - 1)
      ReDim Preserve DataReader(shtDataSourcesCount - 1)
      ReDim Preserve DSConnected(shtDataSourcesCount - 1)
      ReDim Preserve Parameters(shtParameterCount - 1)
    End Try
  End Function
  ''' <summary>
  ''' Loads everything after [SQL] into the editor with CRLF changed to LF, and clears undo so that
  ''' the loaded text is not an undoable edit.
  ''' </summary>
  Friend Function ReadText(ByRef sr As StreamReader, ByRef txtText As System.Windows.Forms.RichTextBox) As Boolean
    Try
      ReadText = False
      txtText.Text = ""
      If Not (sr.EndOfStream) Then txtText.Text = sr.ReadToEnd.Replace(vbCrLf, vbLf)
      txtText.ClearUndo()
      XrfTextChanged = False
      ReadText = True
    Catch ex As Exception
    End Try
  End Function
  ''' <summary>
  ''' Writes the whole file in the layout that ReadFlag, ReadHead and ReadText expect: flag line,
  ''' [Data Source], [File], optional [Parameter], then [SQL] with the editor text. Returns False if
  ''' any write throws.
  ''' </summary>
  Friend Function WriteAll(ByRef swriter As StreamWriter, ByRef txtText As System.Windows.Forms.RichTextBox) As Boolean
    Dim intIdx As Short
    Dim strPassword As String

    WriteAll = False
    Try
      swriter.WriteLine("ExcelReport Version " & Version)
      swriter.WriteLine("[Data Source]")
      If EncryptedPassword Then swriter.WriteLine("EncryptPassword=Y")
      ' Entries are renumbered 1..Count from array position, so blank entries left by gaps are
      ' written as empty NameN lines.
      For intIdx = 1 To DataSources.Count
        swriter.WriteLine("Name" & intIdx.ToString & "=" & DataSources(intIdx - 1).Name)
        ' A source without a connection string is saved as User/Password and no DataProvider line,
        ' and so reads back as provider 0 (Odbc). A source with a connection string writes
        ' DataProvider only for codes 1 to 3.
        If DataSources(intIdx - 1).ConString = "" Then
          swriter.WriteLine("User" & intIdx.ToString & "=" & DataSources(intIdx - 1).User)
          If EncryptedPassword Then
            strPassword = EncryptRC4(DataSources(intIdx - 1).Password, DataSources(intIdx - 1).User)
          Else
            strPassword = DataSources(intIdx - 1).Password
          End If
          swriter.WriteLine("Password" & intIdx.ToString & "=" & strPassword)
        Else
          If EncryptedPassword Then
            swriter.WriteLine("ConnectionString" & intIdx.ToString & "=" & EncryptPasswordInConnection(DataSources(intIdx - 1).ConString))
          Else
            swriter.WriteLine("ConnectionString" & intIdx.ToString & "=" & DataSources(intIdx - 1).ConString)
          End If
          Select Case DataSources(intIdx - 1).Provider
            Case 1
              swriter.WriteLine("DataProvider" & intIdx.ToString & "=OLEDB")
            Case 2
              swriter.WriteLine("DataProvider" & intIdx.ToString & "=SqlClient")
            Case 3
              swriter.WriteLine("DataProvider" & intIdx.ToString & "=OracleClient")
          End Select

        End If
      Next
      swriter.WriteLine(vbCrLf & "[File]")
      If TemplateFileName <> "" Then swriter.WriteLine("ReportTemplateFileName=" & TemplateFileName)
      If ReportFileName <> "" Then swriter.WriteLine("ReportFileName=" & ReportFileName)
      If ReportFileType <> "" Then swriter.WriteLine("ReportFileType=" & ReportFileType)
      If ProtectedReport Then
        swriter.WriteLine("ProtectReport=Y")
        swriter.WriteLine("ProtectionPassword=""" & ReportPassword & """")
      End If
      If LogFileName <> "" Then swriter.WriteLine("LogFileName=" & LogFileName)
      ' The [Parameter] header is written only when there are parameters, but [File] is always
      ' written, even if it is empty.
      If Parameters.Count > 0 Then swriter.WriteLine(vbCrLf & "[Parameter]")
      For intIdx = 1 To Parameters.Count
        swriter.WriteLine("Name" & intIdx.ToString & "=" & Parameters(intIdx - 1).Name)
        swriter.WriteLine("Title" & intIdx.ToString & "=" & Parameters(intIdx - 1).Title)
        swriter.WriteLine("Default" & intIdx.ToString & "=" & Parameters(intIdx - 1).DefaultValue)
      Next
      XrfHeadChanged = False
      swriter.WriteLine(vbCrLf & "[SQL]")
      ' Turns the editor's LF line ends back into CRLF, reversing the conversion in ReadText.
      If txtText.TextLength > 0 Then swriter.Write(txtText.Text.Replace(vbLf, vbCrLf))
      XrfTextChanged = False
      WriteAll = True
    Catch ex As Exception
    End Try
  End Function
  ''' <summary>
  ''' Opens one data source through DbProviderFactories using the provider from its Provider code.
  ''' It logs success or failure, but never the password, and returns True only if Open succeeded.
  ''' </summary>
  Private Function ConnectDataSource(ByVal intIndex As Short) As Boolean
    Dim providerName As String
    Dim objConFactory As DbProviderFactory

    providerName = "System.Data.Odbc"
    ConnectDataSource = False
    ' This single-pass Do loop works as a block that Exit Do can leave early. An out-of-range
    ' index returns False without writing a log line.
    Do
      If intIndex < 0 Or intIndex >= DataSources.Count Then Exit Do
      Select Case DataSources(intIndex).Provider
        Case 1
          providerName = "System.Data.OleDb"
        Case 2
          providerName = "System.Data.SqlClient"
        Case 3
          providerName = "System.Data.OracleClient"
        Case Else
          providerName = "System.Data.Odbc"
      End Select
      Try
        objConFactory = System.Data.Common.DbProviderFactories.GetFactory(providerName)
        Connection(intIndex) = objConFactory.CreateConnection()
        If DataSources(intIndex).ConString = "" Then
          ' Without a connection string, Name is used as an ODBC DSN, with User and Password as
          ' UID and PWD.
          Connection(intIndex).ConnectionString = "UID=" & DataSources(intIndex).User & ";PWD=" & DataSources(intIndex).Password & ";DSN=" & DataSources(intIndex).Name
        Else
          Connection(intIndex).ConnectionString = DataSources(intIndex).ConString
        End If
        Connection(intIndex).Open()
        If DataSources(intIndex).ConString = "" Then
          Call WriteLog(LogWriter, "Connect to database successfully. DSN=" & DataSources(intIndex).Name & ";UID=" & DataSources(intIndex).User, True)
        Else
          Call WriteLog(LogWriter, "Connect to database successfully. DSN=" & DataSources(intIndex).Name & ";Using a connection string.", True)
        End If
        ConnectDataSource = True
      Catch ex As Exception
        If DataSources(intIndex).ConString = "" Then
          Call WriteErrLog(LogWriter, "Failed to connect to database. DSN=" & DataSources(intIndex).Name & ";UID=" & DataSources(intIndex).User, ex.Message)
        Else
          Call WriteErrLog(LogWriter, "Failed to connect to database. DSN=" & DataSources(intIndex).Name & ";Using a connection string.", ex.Message)
        End If
      End Try
      Exit Do
    Loop
  End Function
  ''' <summary>
  ''' Closes a connection if one exists and clears the slot. Returns False and logs an error if
  ''' closing throws.
  ''' </summary>
  Private Function CloseDataSource(ByVal intIndex As Short) As Boolean
    CloseDataSource = False
    Try
      If Not (Connection(intIndex) Is Nothing) Then
        ' With Option Strict Off the ConnectionState value is used as a Boolean. Closed is 0, so
        ' only a connection in a nonzero state is closed.
        If Connection(intIndex).State Then Connection(intIndex).Close()
        Connection(intIndex) = Nothing
      End If
      CloseDataSource = True
    Catch ex As Exception
      Call WriteErrLog(LogWriter, "Failed to disconnect from database. DSN=" & DataSources(intIndex).Name, ex.Message)
    End Try
  End Function
  ''' <summary>
  ''' Copies the template over any existing report file, then opens the copy for editing. Either
  ''' failure is rethrown with the file name, so Run's handler logs it and aborts the run.
  ''' </summary>
  Private Sub CreateReportFile()
    Try
      System.IO.File.Copy(ActualTemplateName, ActualReportFileName, True)
      Call WriteLog(LogWriter, "Create the report file """ & ActualReportFileName & """.", True)
    Catch ex As Exception
      Throw New Exception("Failed to create the report file """ & ActualReportFileName & """. " & ex.Message)
    End Try
    Try
      Document = SpreadsheetDocument.Open(ActualReportFileName, True)
      Call WriteLog(LogWriter, "Open the report file """ & ActualReportFileName & """.", True)
    Catch ex As Exception
      Throw New Exception("Failed to open the report file """ & ActualReportFileName & """. " & ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' Marks the workbook for full recalculation when opened, applies protection and saves when not
  ''' expired, then closes the document. Returns True unless something outside the inner save and
  ''' close handlers throws.
  ''' </summary>
  Private Function CloseReportFile() As Boolean
    CloseReportFile = False
    Try
      ' Only workbooks that already contain calculation properties get these flags; none are
      ' created here.
      If Document.WorkbookPart.Workbook.CalculationProperties IsNot Nothing Then
        Document.WorkbookPart.Workbook.CalculationProperties.ForceFullCalculation = True
        Document.WorkbookPart.Workbook.CalculationProperties.FullCalculationOnLoad = True
      End If
      ' When expired, protection and Workbook.Save are skipped, but the document is still closed
      ' below.
      If Not StartUp.isExpired Then
        If ProtectedReport Then
          Call XMLExcel.XLProtectAllWorksheets(Document, ReportPassword)
          Call WriteLog(LogWriter, "Protect the report file " & IIf(ReportPassword = "", "without a password.", "with a password."), True)
        End If
        Try
          Document.WorkbookPart.Workbook.Save()
        Catch ex As Exception
          Call WriteErrLog(LogWriter, "Failed to save the report file.", ex.Message)
        End Try
      End If
      Call WriteLog(LogWriter, "Save the report file """ & ActualReportFileName & """.", True)
      If StartUp.isExpired Then Call WriteLog(LogWriter, "The evaluation version of " & My.Application.Info.ProductName & " has expired. To continue using the software, you must purchase " & My.Application.Info.ProductName & ".", True)
      Try
        Document.Close()
        Call WriteLog(LogWriter, "Close the report file.", True)
      Catch ex As Exception
        Call WriteErrLog(LogWriter, "Failed to close the report file.", ex.Message)
      End Try
      CloseReportFile = True
    Catch ex As Exception
      Call WriteErrLog(LogWriter, "Failed to close the report file.", ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Reports progress and checks for cancellation. In window mode it updates the counter label and
  ''' pumps UI events so that a cancel can be handled. Otherwise it logs every intRecordInterval-th
  ''' record and the last record.
  ''' </summary>
  Friend Sub ShowProcessRecords(ByVal intRecordNbr As Integer, ByVal intRecordCount As Integer, ByVal intRecordInterval As Integer)
    If StartUp.isInWinMode Then
      StartUp.frmRun.lblRecordCnt.Text = intRecordNbr.ToString("#,###") + " / " + intRecordCount.ToString("#,####")
      System.Windows.Forms.Application.DoEvents()
    Else
      If intRecordInterval > 0 Then
        ' Worked example: with interval 100 and count 250, lines are logged at records 100, 200
        ' and 250. An interval of 0 turns progress logging off.
        If intRecordNbr Mod intRecordInterval = 0 Or intRecordNbr = intRecordCount Then Call WriteLog(LogWriter, "Processing record number " & intRecordNbr.ToString("#,###") & " of " & intRecordCount.ToString("#,####") & "...", True)
      End If
    End If
    ' Cancellation is raised as an exception so that record processing unwinds to Run's catch,
    ' which logs it and cleans up.
    If IsCanceled Then Throw New ApplicationException("Interrupted by user.")
  End Sub
  ''' <summary>
  ''' Resets the shared line-reading state, then repeatedly asks StartUp.xrfun to take the next
  ''' function from the text and execute it when it is ready.
  ''' </summary>
  Private Sub ProcessText(ByRef srText As StreamReader, ByRef txtText As System.Windows.Forms.RichTextBox)
    LineBuffer = ""
    LineCounter = 0
    ReadFinished = False
    Do While Not (ReadFinished Or IsCanceled)
      Call StartUp.xrfun.GetFunction(srText, txtText)
      If StartUp.xrfun.IsReady Then Call StartUp.xrfun.Execute()
    Loop
  End Sub
  ''' <summary>
  ''' Runs a loaded report. It opens the log, resolves and checks paths, connects every data source,
  ''' copies the template to the report, processes the SQL text, closes the report, and finally
  ''' releases connections and the log. ReadyToRun should be called first to reset the counters.
  ''' </summary>
  Friend Sub Run(ByRef srText As StreamReader, ByRef txtText As System.Windows.Forms.RichTextBox)
    Dim strDir As String
    Dim strParentDir As String
    Dim shtIdx As Short
    Dim shtConnectionCount As Short

    If StartUp.isInWinMode Then
      StartUp.frmRun.lblStatus.Text = "Running"
      StartUp.frmRun.lblSQLsCount.Text = SQLsCount.ToString("#,##0")
      StartUp.frmRun.lblErrorsCount.Text = ErrorsCount.ToString("#,##0")
    End If

    ' Relative template, report and log names resolve against the report file's folder, or against
    ' the current directory for an unsaved report.
    If XrfFileName = "" Then
      strDir = My.Computer.FileSystem.CurrentDirectory
    Else
      strDir = My.Computer.FileSystem.GetParentPath(XrfFileName)
    End If

    Try
      If LogFileName <> "" Then ActualLogFileName = My.Computer.FileSystem.CombinePath(strDir, ReplaceParameters(LogFileName, Parameters))
      ' An empty LogFileName, or a path that resolves to empty, falls back to the report file's
      ' name with a .log extension.
      If LogFileName = "" Or ActualLogFileName = "" Then
        LogFileName = StringPro.RemoveExtensionName(XrfFileName) & ".log"
        ActualLogFileName = LogFileName
      Else
        strParentDir = My.Computer.FileSystem.GetParentPath(ActualLogFileName)
        If strParentDir <> "" Then StringPro.MakePathAux(strParentDir)
      End If
      ' If the log cannot be opened, the error goes to the form or the console and Run returns
      ' without doing anything else, because later steps log through LogWriter.
      LogWriter = New StreamWriter(ActualLogFileName)
    Catch ex As Exception
      If StartUp.isInWinMode Then
        StartUp.frmRun.txtLog.AppendText("Error: Failed to create the log file """ & IIf(ActualLogFileName = "", LogFileName, ActualLogFileName) & """." & vbCrLf & ex.Message & vbCrLf)
      Else
        Console.WriteLine("Error: Failed to create the log file """ & IIf(ActualLogFileName = "", LogFileName, ActualLogFileName) & """. " & ex.Message)
      End If
      Exit Sub
    End Try

    Try
      Call WriteLog(LogWriter, My.Application.Info.ProductName & " " & My.Application.Info.Version.ToString, True)
      Call WriteLog(LogWriter, My.Application.Info.Copyright, True)
      Call WriteLog(LogWriter, "This is the 30-day trial version. You may use this software for evaluation purposes without charge for a period of 30 days. If you use this software after the 30 day evaluation period, you must purchase it.", True)
      Call WriteLog(LogWriter, "Open log file successfully.", True)

      ' Each failed check throws ApplicationException. The catch below logs it as an error and
      ' closes any connections already open.
      If TemplateFileName = "" Then Throw New ApplicationException("The template file is not named correctly.")
      ActualTemplateName = My.Computer.FileSystem.CombinePath(strDir, ReplaceParameters(TemplateFileName, Parameters))
      If My.Computer.FileSystem.FileExists(ActualTemplateName) = False Then Throw New ApplicationException("The report template file """ & ActualTemplateName & """ does not exist.")
      If ReportFileName = "" Then Throw New ApplicationException("The report file is not named correctly.")
      ActualReportFileName = My.Computer.FileSystem.CombinePath(strDir, ReplaceParameters(ReportFileName, Parameters))
      strParentDir = My.Computer.FileSystem.GetParentPath(ActualReportFileName)
      If strParentDir <> "" Then
        Try
          StringPro.MakePathAux(strParentDir)
        Catch ex As Exception
          Throw New Exception("Failed to create the report file """ & ActualReportFileName & """. " & ex.Message)
        End Try
      End If
      ' Only a warning; the run continues without file conversion.
      If FileConverter.Converters.Count <= 0 Then Call WriteLog(LogWriter, "Warning: The file """ & Path.Combine(My.Application.Info.DirectoryPath, "xconv.cfg") & """ does not exist. You can not convert file format.", True)
      If DataSources.Count <= 0 Then Call WriteLog(LogWriter, "Warning: None of data sources is defined.", True)
      shtConnectionCount = 0
      For shtIdx = 0 To DataSources.Count - 1
        ' A failed connection is logged and counted, but it does not stop the run. Its DSConnected
        ' stays False, so it is never closed later.
        DSConnected(shtIdx) = ConnectDataSource(shtIdx)
        If DSConnected(shtIdx) Then shtConnectionCount = shtConnectionCount + 1
      Next
      If StartUp.isInWinMode Then System.Windows.Forms.Application.DoEvents()
      If IsCanceled Then Throw New ApplicationException("Interrupted by user.")
      Call CreateReportFile()
      ' The report file is always created, but the SQL text is processed only if at least one data
      ' source connected. With none, the result is an unmodified copy of the template.
      If shtConnectionCount > 0 Then Call ProcessText(srText, txtText)

      ' Trial check. A missing stored value, or any parsing exception, marks the product expired.
      ' The last eight characters of the decoded text are read as year, month and day (yyyyMMdd).
      If Not (StartUp.isExpired) Then
        Try
          Dim strEndDate As String
          Dim endDate As Date

          strEndDate = ""
          strEndDate = RegKey.GetSettingString(-2147483647, "SOFTWARE\VelneFen\" + My.Application.Info.ProductName + "\Install", "Date", "")
          If strEndDate = "" Then
            StartUp.isExpired = True
          Else
            strEndDate = Trial.strDecodeDate2(strEndDate, "Excel")
          End If
          endDate = DateSerial(CInt(strEndDate.Substring(strEndDate.Length - 8, 4)), CInt(strEndDate.Substring(strEndDate.Length - 4, 2)), CInt(strEndDate.Substring(strEndDate.Length - 2, 2)))
          ' The date is treated as expired if it is in the future or more than 29 days ago. For
          ' example, 31 days ago gives a DateDiff of 31, which is expired, while 10 days ago is
          ' not.
          If (endDate > Now) Or DateDiff(DateInterval.Day, endDate, Now) > 29 Then StartUp.isExpired = True
        Catch ex As Exception
          StartUp.isExpired = True
        End Try
      End If
      ' The finished report is opened with the shell only when closing succeeded and visible
      ' output is requested.
      If CloseReportFile() Then
        If StartUp.isVisibleReport Then System.Diagnostics.Process.Start(ActualReportFileName)
      End If

      ' Connections are closed here on success and again in the catch on failure, so each opened
      ' index is released once on either path.
      For shtIdx = 0 To DataSources.Count - 1
        If DSConnected(shtIdx) Then CloseDataSource(shtIdx)
      Next
    Catch ex As Exception
      ' On failure the document is disposed without being saved or protected, so the report file
      ' is left as whatever had been written before the error.
      Call WriteErrLog(LogWriter, ex.Message, "")
      Try
        If Not (Document Is Nothing) Then Document.Dispose()
      Catch
      End Try
      For shtIdx = 0 To DataSources.Count - 1
        If DSConnected(shtIdx) Then CloseDataSource(shtIdx)
      Next
    Finally
      ' Runs on every path that reached this Try, so the log is always ended with a closing line.
      If Not (LogWriter Is Nothing) Then
        Call WriteLog(LogWriter, "Close the log file.", True)
        LogWriter.Close()
      End If
    End Try
  End Sub
End Class
End Namespace
