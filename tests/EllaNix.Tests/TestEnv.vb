Imports EllaNix.BData
Imports EllaNix.BEnumerations

''' <summary>Servers and folders that test.sh starts and hands on through the environment.</summary>
Module TestEnv
    Function Env(name As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrEmpty(v) Then Throw New InvalidOperationException(name & " is not set: run the tests through test.sh")
        Return v
    End Function

    Function Setting() As BSettingDatabase
        Return New BSettingDatabase("ellanix", eDataProvider.ODBC_PROVIDER) With {.ConnectionString = Env("ELLANIX_ODBC")}
    End Function

    ''' <summary>Runs SQL on a connection of its own, e.g. to create a test's tables.</summary>
    Sub Sql(text As String)
        Using c As New BConnection(Setting())
            c.ExecuteNonQuery(text)
            c.ChiudiDatabase()
        End Using
    End Sub

    Function TempFile(ext As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "ellanix_" & Guid.NewGuid().ToString("N") & ext)
    End Function

    '''<summary>Runs a program of this machine (openssl, unzip) and returns what it printed; it must succeed.</summary>
    Function Esegui(programma As String, argomenti As String, Optional cartella As String = "") As String
        Dim p As Process = Process.Start(New ProcessStartInfo(programma, argomenti) With {.WorkingDirectory = cartella, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim errori As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
        Dim uscita As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Xunit.Assert.True(p.ExitCode = 0, programma & ": " & errori.Result)
        Return uscita
    End Function

    Sub ItCulture()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
    End Sub
End Module
