Imports System.Threading

Namespace RenleTro.Threading
''' <summary>
''' Runs ThreadMain on its own background thread. Stop sets the terminate event, which
''' ThreadMain watches, and waits for the thread to end.
''' </summary>
Public MustInherit Class ThreadManager

    Protected mThread As Thread
    Protected ReadOnly mTerminateEvent As New ManualResetEvent(False)

    Public Overridable ReadOnly Property Name As String
        Get
            Return Me.GetType.Name
        End Get
    End Property

    Protected ReadOnly Property TerminateEvent As ManualResetEvent
        Get
            Return mTerminateEvent
        End Get
    End Property

    Protected MustOverride Sub ThreadMain()

    Public Sub Start()
        mTerminateEvent.Reset()
        mThread = New Thread(AddressOf ThreadMain)
        mThread.Name = Name
        mThread.IsBackground = True
        mThread.Start()
    End Sub

    ''' <summary>
    ''' Returns False when the thread is still running after Timeout_ms.
    ''' </summary>
    Public Function [Stop](Optional Timeout_ms As Integer = 15000) As Boolean
        mTerminateEvent.Set()
        If (mThread Is Nothing) Then
            Return True
        End If
        Return mThread.Join(Timeout_ms)
    End Function

End Class
End Namespace
