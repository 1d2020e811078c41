Imports System.IO
Imports XLReportGen.XLReport

''' <summary>
''' Starts the program: with no argument the editor window, with a report definition file
''' (and an optional record interval for the log) a run without a window.
''' </summary>
Module StartUp
    Friend xrf As XrfFile
    Friend xrfun As XRFunction
    Friend xlrpt As Report
    Friend frmRun As RunForm
    Friend isInWinMode As Boolean
    Friend isVisibleReport As Boolean
    Friend isExpired As Boolean
    ''' <summary>
    ''' Above 1 a record count, between 0 and 1 a fraction of the records, between progress lines
    ''' in the log of a run without a window.
    ''' </summary>
    Friend recordIntervalInLog As Double

    Public Function Main(ByVal args() As String) As Integer
        xrf = New XrfFile
        xrfun = New XRFunction
        xlrpt = New Report
        isInWinMode = (args.Length = 0)
        If isInWinMode Then
            System.Windows.Forms.Application.EnableVisualStyles()
            System.Windows.Forms.Application.Run(New EditForm)
            Return 0
        End If

        recordIntervalInLog = 0
        If args.Length > 1 AndAlso IsNumeric(args(1)) Then recordIntervalInLog = CDbl(args(1))
        Try
            Using srText As New StreamReader(args(0))
                xrf.XrfFileName = Path.GetFullPath(args(0))
                If Not xrf.ReadFlag(srText) Then
                    Console.WriteLine("Error: The file """ & args(0) & """ is not a report definition file.")
                    Return 1
                End If
                xrf.ReadHead(srText)
                xrf.ReadyToRun()
                xrf.Run(srText, Nothing)
            End Using
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Return 1
        End Try
        Return 0
    End Function
End Module
