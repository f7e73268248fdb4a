Namespace Global.PriraTo.Threading

    ''' <summary>
    ''' The lock a ReaderWriterLockAcquirer takes.
    ''' </summary>
    Public Enum AcquisitionMode
        Reading
        Writing
    End Enum

    ''' <summary>
    ''' Takes a reader or writer lock on construction and releases it on Dispose, for use in a
    ''' Using block. The timeout is in milliseconds; Timeout.Infinite waits without limit.
    ''' </summary>
    Public Class ReaderWriterLockAcquirer
        Implements IDisposable

        Private ReadOnly Lock As System.Threading.ReaderWriterLock
        Private ReadOnly Mode As AcquisitionMode

        Public Sub New(Lock As System.Threading.ReaderWriterLock, Mode As AcquisitionMode, Optional Timeout As Integer = System.Threading.Timeout.Infinite)
            Me.Lock = Lock
            Me.Mode = Mode
            If Mode = AcquisitionMode.Writing Then
                Lock.AcquireWriterLock(Timeout)
            Else
                Lock.AcquireReaderLock(Timeout)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Mode = AcquisitionMode.Writing Then
                Lock.ReleaseWriterLock()
            Else
                Lock.ReleaseReaderLock()
            End If
        End Sub

    End Class

End Namespace
