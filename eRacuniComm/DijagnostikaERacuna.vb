''' <summary>
''' Timing and error log of the e-invoice steps. Each step is written to System.Diagnostics.Trace
''' with its duration when it ends, and each error with its type and message. The runners execute
''' the delegate they are given and return its value; an exception is logged and passed on.
''' A class with Shared members, because a Module member named Baza would hide the Baza namespace.
''' </summary>
Public Class DijagnostikaERacuna

    Private Class Korak
        Implements IDisposable

        Private ReadOnly _naziv As String
        Private ReadOnly _detalji As String
        Private ReadOnly _sat As Stopwatch = Stopwatch.StartNew()

        Public Sub New(naziv As String, detalji As String)
            _naziv = naziv
            _detalji = detalji
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _sat.Stop()
            Zapisi(_naziv & " " & _sat.ElapsedMilliseconds.ToString() & " ms" & If(String.IsNullOrEmpty(_detalji), "", " " & _detalji))
        End Sub
    End Class

    Private Shared Sub Zapisi(tekst As String)
        Trace.WriteLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & tekst, "eRacuni")
    End Sub

    ''' <summary>Starts a step; its time is logged when the result is disposed.</summary>
    Public Shared Function Pocni(naziv As String, detalji As String) As IDisposable
        Return New Korak(naziv, detalji)
    End Function

    Public Shared Sub Greska(ex As Exception)
        If ex Is Nothing Then Return
        Zapisi("GREŠKA " & ex.GetType().Name & ": " & ex.Message)
    End Sub

    Public Shared Function Izmjeri(Of T)(naziv As String, f As Func(Of T), detalji As String) As T
        Using Pocni(naziv, detalji)
            Try
                Return f()
            Catch ex As Exception
                Greska(ex)
                Throw
            End Try
        End Using
    End Function

    Public Shared Sub Izvrsi(naziv As String, akcija As Action, detalji As String)
        Using Pocni(naziv, detalji)
            Try
                akcija()
            Catch ex As Exception
                Greska(ex)
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>The database file of a connection string, so no password reaches the log.</summary>
    Public Shared Function Baza(connString As String) As String
        Try
            Dim graditelj As New Data.Common.DbConnectionStringBuilder() With {.ConnectionString = connString}
            Dim izvor As Object = Nothing
            If graditelj.TryGetValue("Data Source", izvor) Then Return "db=" & Convert.ToString(izvor)
        Catch ex As ArgumentException
        End Try
        Return "db=?"
    End Function

    Public Shared Function Putanja(path As String) As String
        Return "path=" & path
    End Function

End Class
