Option Strict Off
Option Explicit On

Imports System.Security.Cryptography

Module StringPro
	Public Const gstrSEP_DIR As String = "\"
	
	' Get a Line from a Document String, beginning at
	' lngPosition in strSentence.
	Public Function strGetLine(ByRef strSentence As String, ByRef lngPosition As Integer) As String
		Dim lngStartPoint As Integer
		Dim lngEndPoint As Integer
		Dim strChar As String
		Dim lngStrLen As Integer
		Dim rtnValue As String = ""

		lngStartPoint = lngPosition
		lngStrLen = Len(strSentence)
		lngEndPoint = lngStrLen
		' Scans to the next line feed. The cursor ends just past it, or at Len+1 when no line feed
		' remains, so the next call starts on the following line.
		While lngPosition <= lngStrLen
			strChar = Mid(strSentence, lngPosition, 1)
			If Asc(strChar) = 10 Then
				lngEndPoint = lngPosition - 1
				lngPosition = lngPosition + 1
				Exit While
			End If
			lngPosition = lngPosition + 1
		End While
		' lngEndPoint is 0 only for empty text or a line feed at position 1, giving "". A carriage
		' return just before the line feed is dropped, so "ab" & vbCrLf & "cd" from position 1
		' returns "ab" and leaves the cursor at 5.
		If lngEndPoint - 1 >= 0 Then
			If Asc(Mid(strSentence, lngEndPoint, 1)) = 13 Then lngEndPoint = lngEndPoint - 1
			rtnValue = Mid(strSentence, lngStartPoint, lngEndPoint - lngStartPoint + 1)
		End If
		Return rtnValue
	End Function
	
	'************************************************************
	' Purpose: To skip the space in a string lngPosition position.
	Public Sub SkipSpace(ByVal strSentence As String, ByRef lngPosition As Integer)
		Dim strChar As String

		' Line feeds and carriage returns count as space, so the cursor crosses line breaks. It
		' stops on the first other character or at Len+1.
		While lngPosition <= Len(strSentence)
			strChar = Mid(strSentence, lngPosition, 1)
			If (strChar = " " Or strChar = vbTab Or strChar = vbLf Or strChar = vbCr) And lngPosition <= Len(strSentence) Then
				lngPosition = lngPosition + 1
			Else
				Exit While
			End If
		End While
	End Sub
	
	'************************************************************
	' Purpose: To Find The Position of the last char in a string
	'************************************************************
	Public Function strClipped(ByRef strStr As String) As String
		Dim i As Integer
		Dim str As String

		' Cuts at the first null character, then trims trailing spaces, tabs and line breaks
		' before it, so "ab " & vbNullChar & "x" gives "ab". Leading blanks are kept, and an empty
		' or all-blank string gives "".
		i = 1
		While i <= Len(strStr) And Mid(strStr, i, 1) <> vbNullChar
			i = i + 1
		End While
		i = i - 1
		While i >= 1
			str = Mid(strStr, i, 1)
			If Not (str = " " Or str = vbTab Or str = vbLf Or str = vbCr) Then Exit While
			i = i - 1
		End While

		strClipped = Left(strStr, i)

	End Function
	
	'************************************************************
	' Purpose: To Skip the Comment and Construct a new Sentence
	Public Sub SkipComment(ByRef strSentence As String, ByRef lngPosition As Integer, ByRef blnCommentFlag As Boolean)
		blnCommentFlag = True
		Dim strChar As String

		While lngPosition <= Len(strSentence)
			strChar = Mid(strSentence, lngPosition, 1)
			If strChar = "*" AndAlso Mid(strSentence, lngPosition + 1, 1) = "/" Then
				lngPosition = lngPosition + 2
				blnCommentFlag = False
				Exit Sub
			End If
			lngPosition = lngPosition + 1
		End While
	End Sub

	''' <summary>
	''' Strips one pair of matching outer quotes, double or single, and turns each doubled quote of
	''' that kind inside into one: 'it''s' gives it's. Mixed outer quotes and strings under two
	''' characters come back unchanged.
	''' </summary>
	Public Function strTrimQuotation(ByRef str As String) As String
		If str.Length < 2 Then Return str

		Dim intFirst As Short = Asc(str.Substring(0, 1))
		Dim intLast As Short = Asc(str.Substring(str.Length - 1))

		If intFirst = 34 And intLast = 34 Then
			Return str.Substring(1, str.Length - 2).Replace("""""", """")
		ElseIf intFirst = 39 And intLast = 39 Then
			Return str.Substring(1, str.Length - 2).Replace("''", "'")
		End If
		Return str
	End Function

	''' <summary>
	''' Gives the same result as strTrimQuotation, cutting with the 1-based Mid in place of
	''' Substring.
	''' </summary>
	Public Function strTrimQuotation2(ByRef str As String) As String
		If str.Length < 2 Then Return str

		Dim intFirst As Short = Asc(str.Substring(0, 1))
		Dim intLast As Short = Asc(str.Substring(str.Length - 1))

		If intFirst = 34 And intLast = 34 Then
			Return Mid(str, 2, str.Length - 2).Replace("""""", """")
		ElseIf intFirst = 39 And intLast = 39 Then
			Return Mid(str, 2, str.Length - 2).Replace("''", "'")
		End If
		Return str
	End Function

	''' <summary>
	''' Returns the next token and leaves the cursor just past it. Whitespace that ends a word is
	''' not consumed but is skipped by the next call's SkipSpace.
	''' </summary>
	Public Function strGetWordBySymbol(ByRef strSentence As String, ByRef lngPosition As Integer, ByRef blnQuotation As Boolean) As String
		Dim blnInQuote As Boolean
		Dim strChar As String
		Dim rtnValue As String = ""

		SkipSpace(strSentence, lngPosition)
		Dim strWord As String = ""
		blnInQuote = False
		While lngPosition <= Len(strSentence)
			strChar = Mid(strSentence, lngPosition, 1)
			' Operators, parentheses and commas end a word already begun and leave the cursor on
			' them, so they come back as the next token. Otherwise they form the token and Exit
			' While before the shared increment, since the cursor is already past them. For "a<=b"
			' from 1, the calls return "a", "<=" and "b".
			Select Case strChar
				Case " ", vbTab, vbLf, vbCr
					Exit While
				Case "=", "<", ">"
					If strWord <> "" Then Exit While
					strWord = strChar
					lngPosition = lngPosition + 1
					strChar = Mid(strSentence, lngPosition, 1)
					' Any pair drawn from =, < and > joins into one token, such as "<>" or ">=",
					' but never three characters.
					If strChar = "=" Or strChar = "<" Or strChar = ">" Then
						strWord = strWord & strChar
						lngPosition = lngPosition + 1
					End If
					Exit While
				Case "(", ")", ","
					If strWord <> "" Then Exit While
					strWord = strChar
					lngPosition = lngPosition + 1
					Exit While
				' A quote does not end the word, so abc"d e" is one token. Inner doubled quotes
				' stay doubled, and blnQuotation decides whether the outer quotes are kept. The
				' closing quote is not consumed here, so the shared increment below steps over it.
				' An unclosed quote runs to the end of the string.
				Case """"
					blnInQuote = True
					If blnQuotation Then strWord = strWord & strChar
					lngPosition = lngPosition + 1
					Do
						If lngPosition > Len(strSentence) Then Exit Do
						strChar = Mid(strSentence, lngPosition, 1)
						If Asc(strChar) <> 34 Then
							strWord = strWord & strChar
							lngPosition = lngPosition + 1
						ElseIf lngPosition + 1 <= Len(strSentence) Then
							If Asc(Mid(strSentence, lngPosition + 1, 1)) = 34 Then
								strWord = strWord & strChar & strChar
								lngPosition = lngPosition + 2
							Else
								blnInQuote = False
								If blnQuotation Then strWord = strWord & strChar
							End If
						Else
							blnInQuote = False
							If blnQuotation Then strWord = strWord & strChar
						End If
					Loop While blnInQuote And lngPosition <= Len(strSentence)
				' Single quotes follow the same rules as double quotes.
				Case "'"
					blnInQuote = True
					If blnQuotation Then strWord = strWord & strChar
					lngPosition = lngPosition + 1
					Do
						If lngPosition > Len(strSentence) Then Exit Do
						strChar = Mid(strSentence, lngPosition, 1)
						If Asc(strChar) <> 39 Then
							strWord = strWord & strChar
							lngPosition = lngPosition + 1
						ElseIf lngPosition + 1 <= Len(strSentence) Then
							If Asc(Mid(strSentence, lngPosition + 1, 1)) = 39 Then
								strWord = strWord & strChar & strChar
								lngPosition = lngPosition + 2
							Else
								blnInQuote = False
								If blnQuotation Then strWord = strWord & strChar
							End If
						Else
							blnInQuote = False
							If blnQuotation Then strWord = strWord & strChar
						End If
					Loop While blnInQuote And lngPosition <= Len(strSentence)
				Case "/"
					If Mid(strSentence, lngPosition + 1, 1) = "*" Then
						If strWord <> "" Then Exit While
						strWord = "/*"
						lngPosition = lngPosition + 2
						Exit While
					End If
					strWord = strWord & "/"
				Case Else
					strWord = strWord & strChar
			End Select
			lngPosition = lngPosition + 1
		End While
		rtnValue = strWord
		Return rtnValue
	End Function

	Public Function FindQuotation(ByRef str As String, ByRef intPosition As Integer, ByRef intStart As Integer, ByRef intEnd As Integer, ByVal quotationChar As Char) As String
		Dim blnInQuote As Boolean
		Dim strChar As String
		Dim rtnValue As String = ""

		' Zero-based. From intPosition it finds the first quotationChar and returns the quoted
		' span with its outer quotes and doubled inner quotes kept. intStart and intEnd get the
		' opening and closing indexes, and intPosition ends one past the close. With no quote,
		' both stay -1 and "" is returned. An unclosed quote returns the rest with intEnd -1.
		intStart = -1
		intEnd = -1
		While intPosition < str.Length And intEnd < 0
			strChar = str.Substring(intPosition, 1)
			Select Case strChar
				Case quotationChar
					blnInQuote = True
					intStart = intPosition
					rtnValue = rtnValue & strChar
					intPosition = intPosition + 1
					Do
						If intPosition >= str.Length Then Exit Do
						strChar = str.Substring(intPosition, 1)
						If strChar <> quotationChar Then
							rtnValue = rtnValue & strChar
							intPosition = intPosition + 1
						ElseIf intPosition + 1 < str.Length Then
							If str.Substring(intPosition + 1, 1) = quotationChar Then
								rtnValue = rtnValue & strChar & strChar
								intPosition = intPosition + 2
							Else
								blnInQuote = False
								intEnd = intPosition
								rtnValue = rtnValue & strChar
							End If
						Else
							blnInQuote = False
							intEnd = intPosition
							rtnValue = rtnValue & strChar
						End If
					Loop While blnInQuote And intPosition < str.Length
			End Select
			intPosition = intPosition + 1
		End While
		Return rtnValue
	End Function

	Public Function FindQuotation2(ByRef str As String, ByRef intPosition As Integer, ByRef intStart As Integer, ByRef intEnd As Integer, ByVal quotationChar As Char) As String
		Dim blnInQuote As Boolean
		Dim strChar As String
		Dim rtnValue As String = ""

		' Follows the same steps as FindQuotation with 1-based Mid, and 0 in intStart and intEnd
		' means not found.
		intStart = 0
		intEnd = 0
		While intPosition <= str.Length And intEnd <= 0
			strChar = Mid(str, intPosition, 1)
			Select Case strChar
				Case quotationChar
					blnInQuote = True
					intStart = intPosition
					rtnValue = rtnValue & strChar
					intPosition = intPosition + 1
					Do
						If intPosition > str.Length Then Exit Do
						strChar = Mid(str, intPosition, 1)
						If strChar <> quotationChar Then
							rtnValue = rtnValue & strChar
							intPosition = intPosition + 1
						ElseIf intPosition + 1 <= Len(str) Then
							If Mid(str, intPosition + 1, 1) = quotationChar Then
								rtnValue = rtnValue & strChar & strChar
								intPosition = intPosition + 2
							Else
								blnInQuote = False
								intEnd = intPosition
								rtnValue = rtnValue & strChar
							End If
						Else
							blnInQuote = False
							intEnd = intPosition
							rtnValue = rtnValue & strChar
						End If
					Loop While blnInQuote And intPosition <= str.Length
			End Select
			intPosition = intPosition + 1
		End While
		Return rtnValue
	End Function

	Public Function IsUNCName(ByVal strPathName As String) As Short
		' Returns a Short, -1 for true and 0 for false, so it mixes with Boolean tests under Or as
		' strBuildPath does. Any two leading characters from \ and / match, such as \\ or //. The
		' length test stops an empty or one-character name from matching, since those also occur
		' in the pattern.
		IsUNCName = (InStr("\\//\", Left(strPathName, 2)) > 0 And Len(strPathName) > 1)
	End Function

	Public Function IsURL(ByVal strPathName As String) As Short
		' Gives true (-1) when "://" appears anywhere in the name, not only after a scheme at the
		' start.
		IsURL = (InStr(strPathName, "://") > 0)
	End Function

	Friend Function RemoveExtensionName(ByVal strFilename As String) As String
		Dim strExt As String = ""

		' FileInfo.Extension includes its dot, so "a\b.txt" loses ".txt" and gives "a\b". A name
		' without an extension comes back unchanged.
		strExt = My.Computer.FileSystem.GetFileInfo(strFilename).Extension
		If strExt = "" Then Return strFilename
		Return strFilename.Substring(0, CInt(IIf(strFilename.Length > strExt.Length, strFilename.Length - strExt.Length, 0)))
	End Function

	Public Function strGetFileBaseName(ByRef strFilePath As String) As String
		Dim intPos As Short
		Dim strFileName As String
		Dim rtnValue As String = ""

		' Only backslash counts as a separator. The dot is then sought in the file name alone, so
		' "C:\a.b\file" gives "file" and "C:\d\x.tar.gz" gives "x.tar".
		intPos = InStrRev(strFilePath, "\")
		If intPos > 0 Then
			strFileName = Mid(strFilePath, intPos + 1)
		Else
			strFileName = strFilePath
		End If
		intPos = InStrRev(strFileName, ".")
		If intPos > 0 Then
			rtnValue = Left(strFileName, intPos - 1)
		Else
			rtnValue = strFileName
		End If
		Return rtnValue
	End Function

	Public Function strBuildPath(ByRef strBaseDir As String, ByRef strFileName As Object) As String
		Dim intPos As Short
		Dim intNext As Short
		Dim intSlash As Short
		Dim rtnValue As String

		' A UNC name, a drive-letter path, or a name starting with a backslash is returned as it
		' is. Any other name is resolved against strBaseDir.
		If IsUNCName(strFileName) Or Mid(strFileName, 2, 1) = ":" Or Left(strFileName, 1) = "\" Then
			rtnValue = strFileName
		Else
			Dim strPart As String
			Dim strPath As String = strBaseDir
			If Right(strPath, 1) = "\" Then strPath = Left(strPath, Len(strPath) - 1)
			intPos = 0
			' Each backslash-ended segment is applied to strPath: "." is skipped, ".." drops the
			' last folder, and any other name is appended. The text after the last backslash is
			' added as the file name, so base "C:\app\" with "..\data\x.ini" gives
			' "C:\data\x.ini".
			Do
				intNext = InStr(intPos + 1, strFileName, "\")
				If intNext > 0 Then
					strPart = Mid(strFileName, intPos + 1, intNext - intPos - 1)
					Select Case strPart
						Case "."
						Case ".."
							intSlash = InStrRev(strPath, "\")
							If intSlash > 0 Then
								strPath = Left(strPath, intSlash - 1)
							Else
								strPath = ""
							End If
						Case Else
							strPath = strPath & "\" & strPart
					End Select
				Else
					rtnValue = strPath & "\" & Right(strFileName, Len(strFileName) - intPos)
					Exit Do
				End If
				' Climbing above the top leaves one character or less and the result is "". Base
				' "C:\" with "..\x" drops "C:" to "" and returns "".
				If Len(strPath) <= 1 Then
					rtnValue = ""
					Exit Do
				End If
				intPos = intNext
			Loop
		End If
		Return rtnValue
	End Function

	Public Function MakePathAux(ByVal strDirName As String) As Boolean
		Dim intPos As Short
		Dim intNext As Short

		Try
			If My.Computer.FileSystem.DirectoryExists(strDirName) Then
				Return True
			End If
			' The trailing separator makes the loop also create the last folder.
			If Right(strDirName, 1) <> IO.Path.DirectorySeparatorChar Then strDirName = strDirName & IO.Path.DirectorySeparatorChar
			MakePathAux = False
			intPos = 0
			' The first segment, such as "C:" (or "" before the root "/"), is never created;
			' creating starts at the second separator.
			intNext = InStr(intPos + 1, strDirName, IO.Path.DirectorySeparatorChar)
			intPos = intNext
			' Each later separator marks a prefix that is created if missing, so "C:\x\y" creates
			' "C:\x" and then "C:\x\y". The loop ends when InStr returns 0, and file system errors
			' pass to the caller.
			Do
				intNext = InStr(intPos + 1, strDirName, IO.Path.DirectorySeparatorChar)
				intPos = intNext
				If intPos > 0 Then
					Dim strPath As String = Left(strDirName, intNext - 1)
					If Not My.Computer.FileSystem.DirectoryExists(strPath) Then
						My.Computer.FileSystem.CreateDirectory(strPath)
					End If
				End If
			Loop While intPos <> 0
			MakePathAux = True
		Catch ex As Exception
			Throw ex
		End Try
	End Function

	Public Function strGetRndPwd() As String
		Dim intI As Short
		Dim strPwd As String = ""
		Dim bytRnd(0) As Byte

		Using rng As New RNGCryptoServiceProvider()
			intI = 1
			Do
				' Bytes of 225 or more are drawn again. Since 225 is three times 75, Mod 75 gives
				' each of 0 to 74 equally often, and adding 48 maps these to codes 48 to 122, "0"
				' to "z" with some punctuation. The outer loop makes six characters.
				Do
					rng.GetBytes(bytRnd)
				Loop While bytRnd(0) >= 225
				' Example: a byte of 200 gives 200 Mod 75 = 50, code 98, "b".
				strPwd = strPwd & Chr(bytRnd(0) Mod 75 + 48)
				intI = intI + 1
			Loop While intI <= 6
		End Using
		Return strPwd
	End Function

	Public Sub SplitList(ByVal strList As String, ByRef intItemCnt As Integer, ByRef strItem() As String)
		Dim lngPos As Long
		Dim strWord As String
		Dim strPrev As String = ""

		' The caller must size strItem for every item, since it is not resized here. Each token
		' other than a comma becomes an item after strTrimQuotation strips its quotes, so a token
		' like "(" or two blank-separated words also count.
		strWord = ""
		intItemCnt = 0
		lngPos = 1
		While lngPos <= Len(strList)
			strWord = strGetWordBySymbol(strList, lngPos, True)
			' A comma after a comma adds an empty item: "a,,'b c'" gives a, "" and b c. strPrev is
			' not updated on this branch, so each further comma in a run adds another empty item.
			' A leading or trailing comma adds nothing.
			If strWord = "," And strPrev = "," Then
				intItemCnt = intItemCnt + 1
				strItem(intItemCnt - 1) = ""
			Else
				strPrev = strWord
				If strPrev <> "," Then
					intItemCnt = intItemCnt + 1
					strItem(intItemCnt - 1) = strTrimQuotation(strWord)
				End If
			End If
		End While
	End Sub
End Module
