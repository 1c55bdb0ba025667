Imports System.ServiceProcess
Imports System.Threading

Public Class MailService
    Inherits ServiceBase

    Private ReadOnly StopSignal As New ManualResetEvent(False)

    Public Shared Sub Main()
        ServiceBase.Run(New MailService)
    End Sub

    ''' <summary>
    ''' Runs the profiles at once and then once a minute until OnStop.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        StopSignal.Reset()
        Call New Thread(Sub()
                            Do
                                RunProfiles()
                            Loop Until StopSignal.WaitOne(60000)
                        End Sub) With {.IsBackground = True}.Start()
    End Sub

    Protected Overrides Sub OnStop()
        StopSignal.Set()
    End Sub

    ''' <summary>
    ''' Reads Profiles.xml beside the program and, row by row, sets the globals named like its
    ''' elements and waits for Graph.DownloadGraphMailAsync to set ReadyForNextRow to "1".
    ''' </summary>
    Public Shared Sub RunProfiles()
        Try
            Dim Profiles As New DataSet
            Profiles.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Profiles.xml"))
            For Each Row As DataRow In Profiles.Tables(0).Rows
                For Each Column As DataColumn In Profiles.Tables(0).Columns
                    Dim Setting = GetType(Globals).GetField(Column.ColumnName)
                    Setting.SetValue(Nothing, Convert.ChangeType(Row(Column), Setting.FieldType))
                Next
                ReadyForNextRow = "0"
                Graph.DownloadGraphMailAsync()
                Do Until ReadyForNextRow = "1"
                    Thread.Sleep(500)
                Loop
            Next
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub
End Class
