Imports System.IO
Imports System.Runtime.CompilerServices
Imports Xunit

''' <summary>
''' Seeds the stand-in databases of stubs/servers.sh once, then runs the built program the way the
''' README starts it.
''' </summary>
Public Class ProgramRun
    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(SourceFile())

    Public Sub New()
        Run("psql", "-q", "-v", "ON_ERROR_STOP=1", "-h", "127.0.0.1", "-U", "estadocaja", "-d", "dratetor", "-f", "seed-postgresql.sql")
        Run("mariadb", "-e", "source seed-mariadb.sql")
        Run("dotnet", "run", "--project", "../src", "--no-build", "-p:SqlServerStandIn=true")
    End Sub

    ''' <summary>The rows that a query of the central database returns, as psql prints them unaligned.</summary>
    Public Shared Function Query(sql As String) As String
        Return Run("psql", "-At", "-h", "127.0.0.1", "-U", "estadocaja", "-d", "dratetor", "-c", sql)
    End Function

    Private Shared Function Run(ParamArray command As String()) As String
        Dim start As New ProcessStartInfo(command(0)) With {.WorkingDirectory = Folder, .RedirectStandardOutput = True}
        For Each argument As String In command.Skip(1)
            start.ArgumentList.Add(argument)
        Next
        start.Environment("PGPASSWORD") = "estadocaja"
        start.Environment("LANG") = "es_ES.UTF-8"
        Using started As Process = Process.Start(start)
            Dim output As String = started.StandardOutput.ReadToEnd()
            started.WaitForExit()
            Assert.True(started.ExitCode = 0, String.Join(" ", command) & " exited with " & started.ExitCode & ": " & output)
            Return output.Trim()
        End Using
    End Function

    Private Shared Function SourceFile(<CallerFilePath> Optional file As String = "") As String
        Return file
    End Function
End Class
