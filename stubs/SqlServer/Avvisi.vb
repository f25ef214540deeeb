' The releases table of the database avvisi (src/avvisi.sql) and its two procedures, for the
' SQL Server stand-in: rows live in memory as long as the stand-in runs.
Public Class Avvisi

    Private Class Release
        Public Id As Integer
        Public App As String
        Public Rel As String
        Public DataRilascio As DateTime?
        Public Destinatario As String
        Public NomeFile As String
        Public RelSetup As String
    End Class

    Private ReadOnly _releases As New List(Of Release)

    ' ver @app, @impresa: release, relSetup and Nomefile of the newest release of the app recorded for
    ' the impresa or for 'ALL'; Nothing in each column when there is none.
    Public Function Ver(app As String, impresa As String) As String()
        SyncLock _releases
            Dim r As Release = _releases.LastOrDefault(
                Function(x) SameText(x.App, app) AndAlso (SameText(x.Destinatario, impresa) OrElse SameText(x.Destinatario, "ALL")))
            If r Is Nothing Then Return {Nothing, Nothing, Nothing}
            Return {r.Rel, r.RelSetup, r.NomeFile}
        End SyncLock
    End Function

    ' SPApp0InsReleaseAvvisi: records a release and gives its new id.
    Public Function Inserisci(app As String, rel As String, dataRilascio As DateTime?, destinatario As String,
                              nomeFile As String, relSetup As String) As Integer
        SyncLock _releases
            Dim r As New Release With {.Id = _releases.Count + 1, .App = app, .Rel = rel, .DataRilascio = dataRilascio,
                                       .Destinatario = destinatario, .NomeFile = nomeFile, .RelSetup = relSetup}
            _releases.Add(r)
            Return r.Id
        End SyncLock
    End Function

    ' The database's collation is case-insensitive.
    Private Shared Function SameText(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
