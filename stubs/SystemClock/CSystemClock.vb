Option Strict On
Option Explicit On

''' <summary>
''' STAND-IN for the computer's clock. The program sets the system date and time (OTUtility2008
''' CUtility.SetDate, from the pilot scripts' OS.SetDate / SetTime / AdvanceDay); here that must not
''' touch the machine's clock, so the date set is kept as an offset to the real clock in this
''' process, and Now gives the clock as set.
''' </summary>
Public NotInheritable Class CSystemClock

    Private Shared mtsOffset As TimeSpan = TimeSpan.Zero
    Private Shared ReadOnly moLock As New Object

    Private Sub New()
    End Sub

    ''' <summary>The date and time as set (the real clock plus the offset).</summary>
    Public Shared ReadOnly Property Now() As Date
        Get
            SyncLock moLock
                Return Date.Now.Add(mtsOffset)
            End SyncLock
        End Get
    End Property

    ''' <summary>How far the clock as set stands from the real one.</summary>
    Public Shared ReadOnly Property Offset() As TimeSpan
        Get
            SyncLock moLock
                Return mtsOffset
            End SyncLock
        End Get
    End Property

    ''' <summary>Sets the clock to dNewDate (date and time).</summary>
    Public Shared Sub SetDate(ByVal dNewDate As Date)
        SyncLock moLock
            mtsOffset = dNewDate - Date.Now
        End SyncLock
    End Sub

    ''' <summary>Back to the real clock.</summary>
    Public Shared Sub Reset()
        SyncLock moLock
            mtsOffset = TimeSpan.Zero
        End SyncLock
    End Sub

End Class
