''' <summary>
''' Tests Licencia's public members: license validation from a configurar.ini in the application
''' base directory, INI key lookup, product code lookup in a SQLite file, and string helpers. INI
''' tests share one fixed path, so each deletes the file in Finally to keep later tests from reading
''' stale keys.
''' </summary>
Public Class LicenciaTests
    Private ReadOnly ini As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "configurar.ini")

    Private Sub EscribirIni(ByVal texto As String)
        IO.File.WriteAllText(ini, texto)
    End Sub

    <Fact>
    Public Sub ValidaLicenciaRechazaUnControlQueNoCoincide()
        EscribirIni("[zeus]" & vbLf & "licencia=8345367323" & vbLf & "licencia_nueva=SKSVKTSK" & vbLf & "control=41" & vbLf)
        Try
            Dim empresa As New Licencia
            Dim mensajes As New List(Of String)
            ' Collects every message raised through Imprimir, so the assertion below can require
            ' exactly one.
            AddHandler empresa.Imprimir, Sub() mensajes.Add(empresa.getmensaje())
            Assert.False(empresa.valida_licencia())
            Assert.Contains("Licencia expirada", Assert.Single(mensajes))

            Dim salida As New IO.StringWriter
            Console.SetOut(salida)
            Licencia.Main()
            Assert.EndsWith("FalseFalse", salida.ToString())
        Finally
            IO.File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub LeerIniDaElValorOVacio()
        ' The comment line, a wrong section and mixed case with spaces check that only the zeus
        ' section is read, case-insensitively, with trimmed values.
        EscribirIni("; prueba" & vbLf & "[otra]" & vbLf & "licencia=no" & vbLf & "[ZEUS]" & vbLf & " Licencia = 12345 " & vbLf)
        Try
            Dim empresa As New Licencia
            Assert.Equal("12345", empresa.LeerIni("licencia"))
            Assert.Equal("", empresa.LeerIni("control"))
        Finally
            IO.File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub ValidaCodigoBuscaEnProducto()
        Dim base As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "producto.db")
        ' Removed first so schema.sql runs on an empty file and the inserted row is the only one.
        IO.File.Delete(base)
        Using conexion As New SqliteConnection("Data Source=" & base)
            conexion.Open()
            Dim comando = New SqliteCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")) & "insert into producto values ('A100');", conexion)
            comando.ExecuteNonQuery()
        End Using
        Dim empresa As New Licencia
        ' The Connection.Open shown uses only Data Source, with FailIfMissing.
        empresa.strconexion = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & base & ";Persist Security Info=False;"
        Assert.Equal("OK", empresa.valida_codigo("A100"))
        ' A partial code gets NO, so lookup matches whole values; Nothing also yields NO.
        Assert.Equal("NO", empresa.valida_codigo("A1"))
        Assert.Equal("NO", empresa.valida_codigo(Nothing))
    End Sub

    <Fact>
    Public Sub AyudantesDeLicencia()
        Dim empresa As New Licencia
        Assert.Equal("1029", empresa.numero_lic("TKSU"))
        Assert.Equal("20261231", empresa.numero_lic("SKSVxTSNT"))
        Assert.Equal("31/12/2026", empresa.formato_fecha2("20261231"))
        Assert.Equal("2026", empresa.formato_fecha2("2026"))
        Assert.Equal("AO;", empresa.Desencriptar("414F3B"))
        ' Odd-length input gives Nothing.
        Assert.Null(empresa.Desencriptar("414"))
    End Sub
End Class
