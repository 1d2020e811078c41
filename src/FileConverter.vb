Imports System.IO

''' <summary>
''' The file format converters listed in xconv.cfg beside the program, one a line; none when the
''' file is absent.
''' </summary>
Module FileConverter
    Friend ReadOnly Property Converters As List(Of String)
        Get
            Dim strFile As String = Path.Combine(My.Application.Info.DirectoryPath, "xconv.cfg")
            Converters = New List(Of String)
            If File.Exists(strFile) Then
                For Each strLine As String In File.ReadAllLines(strFile)
                    If strLine.Trim <> "" Then Converters.Add(strLine.Trim)
                Next
            End If
        End Get
    End Property
End Module
