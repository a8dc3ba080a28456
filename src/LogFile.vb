Imports System.IO

''' <summary>
''' A single shared instance that appends one dated line a call to Utility.log beside the program.
''' </summary>
Public Class LogFile
    Public Shared ReadOnly Property GetInstance As New LogFile
    Private ReadOnly [Lock] As New Object()

    Private Sub New()
    End Sub

    Public Sub Log(ParamArray messages() As String)
        ' The lock keeps lines whole when several threads log at once.
        SyncLock [Lock]
            File.AppendAllText(Path.Combine(AppContext.BaseDirectory, "Utility.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + String.Join(" ", messages) + Environment.NewLine)
        End SyncLock
    End Sub
End Class
