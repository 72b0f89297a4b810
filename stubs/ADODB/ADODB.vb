' Stand-in for Microsoft ActiveX Data Objects (ADODB), a COM library that can't be had here: only
' the members that Licencia calls, handing the work on to SQLite through Mono.Data.Sqlite.
Namespace ADODB
    Public Enum DataTypeEnum
        adVarWChar = 202
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Class Connection
        Friend Sqlite As SqliteConnection

        ' Opens the Data Source of the connection string as a SQLite file; a missing file is not
        ' created, so a wrong path fails.
        Public Sub Open(ByVal ConnectionString As String)
            Dim cadena As New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Sqlite = New SqliteConnection("Data Source=" & CStr(cadena("Data Source")) & ";FailIfMissing=True")
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class Command
        Public ActiveConnection As Connection
        Public CommandText As String
        Public Parameters As New Parameters

        Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum, ByVal Size As Integer, ByVal Value As Object) As Object
            Return New SqliteParameter With {.Value = Value}
        End Function

        ' The parameters have no names, so each "?" takes the next one in the order appended.
        Public Function Execute() As Recordset
            Using comando As New SqliteCommand(CommandText, ActiveConnection.Sqlite)
                For Each parametro In Parameters
                    comando.Parameters.Add(parametro)
                Next
                Using lector = comando.ExecuteReader()
                    Return New Recordset With {.EOF = Not lector.Read()}
                End Using
            End Using
        End Function
    End Class

    Public Class Parameters
        Inherits List(Of Object)

        Public Sub Append(ByVal Parameter As Object)
            Add(Parameter)
        End Sub
    End Class

    Public Class Recordset
        Public EOF As Boolean
    End Class
End Namespace
