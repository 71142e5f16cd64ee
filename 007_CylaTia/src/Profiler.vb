Imports System
Imports System.Diagnostics
Imports System.Reflection

Public Class Profiler
    Implements IDisposable

    Protected disposed As Boolean = False
    Protected FunctionName As String
    Protected stopWatch As Stopwatch

    Public Sub New()
        stopWatch = New Stopwatch()
        FunctionName = MethodBase.GetCurrentMethod.Name
    End Sub

    Public Sub New(ByVal sFunctionName As String)
        stopWatch = New Stopwatch()
        FunctionName = sFunctionName
        stopWatch.Start()
    End Sub

    ' Implement IDisposable.
    ' Do not make this method Overridable.
    ' A derived class should not be able to override this method.
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                stopWatch.Stop()
                Dim oTs As TimeSpan = stopWatch.Elapsed
                Diagnostic.Log(FunctionName & "Elapsed: " & oTs.TotalMilliseconds)
                stopWatch = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
