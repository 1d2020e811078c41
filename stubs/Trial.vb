' Stand-in for the installer's date decoder. The installer, which is not part of this program,
' hides the install date in the registry; this stand-in decodes nothing and never yields a date,
' so XrfFile.Run always finds the evaluation over.
Module Trial
    Public Function strDecodeDate2(ByVal strText As String, ByVal strKey As String) As String
        Return ""
    End Function
End Module
