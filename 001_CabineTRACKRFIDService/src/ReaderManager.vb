Imports RenleTro.Logger

''' <summary>
''' Builds one reader for every configured reader, with the licence entry whose ID is the
''' reader's ReaderId, or none, and finds them by FriendlyName.
''' </summary>
Public Class ReaderManager

    Protected mReaders As New Dictionary(Of String, Reader)

    ''' <summary>
    ''' An entry that cannot be built is logged and skipped, so the others still run.
    ''' </summary>
    Public Sub New(ReaderConfigs As List(Of ReaderConfiguration), Licenses As List(Of ReaderLicense))
        For Each Cfg As ReaderConfiguration In ReaderConfigs
            Try
                Dim Lic As ReaderLicense = Licenses.Find(Function(l) l.ID = Cfg.ReaderId)

                mReaders.Add(Cfg.FriendlyName, New ReaderRevolution(Cfg, Lic))
            Catch ex As Exception
                Log(LogLevel.Error, "Error creating the reader {0}: {1}", Cfg.FriendlyName, ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Readers start disabled and connect only once enabled, so each is enabled first.
    ''' </summary>
    Public Sub Start()
        For Each Rdr As Reader In mReaders.Values
            Rdr.Enable()
            Rdr.Start()
        Next
    End Sub

    Public Sub [Stop](Timeout_ms As Integer)
        For Each Rdr As Reader In mReaders.Values
            Rdr.Stop(Timeout_ms)
        Next
    End Sub

    Public Function FindReader(ReaderName As String) As Reader
        Dim Rdr As Reader = Nothing

        If (ReaderName IsNot Nothing) Then
            mReaders.TryGetValue(ReaderName, Rdr)
        End If

        Return Rdr
    End Function

End Class
