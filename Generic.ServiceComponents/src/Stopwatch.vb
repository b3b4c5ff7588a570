' Measures elapsed wall-clock seconds, either per instance or from one shared start time for the
' whole process. Start and StartGlobal record DateTime.Now in ticks; the Stop variants compute
' seconds since then and either return them or log a tab-separated description and duration,
' locally or remotely.
Imports Generic.Log.Client.LogClient
Imports Generic.Log.Server.LogServer

Public Class Stopwatch

    ''' <summary>
    ''' Shared by all callers, so overlapping StartGlobal calls overwrite each other's start.
    ''' </summary>
    Private Shared m_dStartingTimeGlobal As Double

    Private m_dStartingTime As Double

    Public ReadOnly Property TimeInSeconds() As Double
        Get
            ' Before Start the field is 0, which equals Nothing for a Double, so no time is
            ' computed and the getter yields 0.
            If m_dStartingTime <> Nothing Then
                Return dCalculateSpentTime(m_dStartingTime)
            Else

            End If
        End Get
    End Property

    Public Shared Sub StartGlobal()
        Try
            m_dStartingTimeGlobal = DateTime.Now.Ticks
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Shared Sub StopGlobal(ByVal sCounterDescription As String)
        Try
            Dim dSpentTime As Double

            dSpentTime = dCalculateSpentTime(m_dStartingTimeGlobal)
            SaveEventInRemoteLogFile(sCounterDescription & vbTab & dSpentTime.ToString())
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub Start()
        Try
            m_dStartingTime = DateTime.Now.Ticks
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Sub [Stop](ByVal sCounterDescription As String)
        Try
            Dim dSpentTime As Double

            dSpentTime = dCalculateSpentTime(m_dStartingTime)
            SaveEventInLogFile(sCounterDescription & vbTab & dSpentTime.ToString())
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Neither Stop clears the start, so repeated calls measure from the same Start.
    ''' </summary>
    Public Function [Stop]() As Double
        Dim dSpentTime As Double

        Try
            dSpentTime = dCalculateSpentTime(m_dStartingTime)
        Catch ex As Exception
            Throw ex
        End Try
        Return dSpentTime
    End Function

    Private Shared Function dCalculateSpentTime(ByVal dStartingTime As Double) As Double
        Dim dSpentTime As Double
        Dim dStoppingTime As Double

        Try
            dStoppingTime = DateTime.Now.Ticks
            ' Example: 25,000,000 elapsed ticks divided by 10,000,000 ticks per second gives 2.5.
            dSpentTime = (dStoppingTime - dStartingTime) / TimeSpan.TicksPerSecond
        Catch ex As Exception
            Throw ex
        End Try
        Return dSpentTime
    End Function
End Class
