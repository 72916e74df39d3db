' Stand-in for Microsoft SQL Server, for the example and the tests: a small TDS server on 127.0.0.1 that
' answers PRELOGIN, LOGIN7 (any user), SQL batches and sp_executesql calls, and hands the SQL on to one
' in-memory SQLite database.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Public Module Servidor
    Private ReadOnly bd As New SqliteConnection("Data Source=:memory:")

    ''' <summary>dotnet run --project stubs/SqlServer -- PORT SCRIPT...: serves until it is ended.</summary>
    Sub Main(ByVal args As String())
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & Iniciar(CInt(args(0)), args.Skip(1).ToArray()))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Runs the scripts, then serves on 127.0.0.1:puerto (0 for a free one); returns the port.</summary>
    Public Function Iniciar(ByVal puerto As Integer, ByVal ParamArray scripts As String()) As Integer
        bd.Open()
        For Each script In scripts
            Using cmd = bd.CreateCommand()
                cmd.CommandText = File.ReadAllText(script)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Hilo(Sub()
                 Do
                     Dim cliente = oyente.AcceptTcpClient()
                     Hilo(Sub() Atender(cliente.GetStream()))
                 Loop
             End Sub)
        Return CType(oyente.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Hilo(ByVal trabajo As ThreadStart)
        Dim hiloNuevo As New Thread(trabajo) With {.IsBackground = True}
        hiloNuevo.Start()
    End Sub

    Private Sub Atender(ByVal red As NetworkStream)
        Try
            Do
                Dim tipo As Byte
                Dim m = Leer(red, tipo)
                Dim r As New BinaryWriter(New MemoryStream)
                Select Case tipo
                    Case &H12 ' PRELOGIN: VERSION, ENCRYPTION not supported, INSTOPT, MARS
                        r.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 10, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10 ' LOGIN7: collation, LOGINACK, DONE
                        Dim nombre = Encoding.Unicode.GetBytes("SqlServer")
                        r.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD})
                        r.Write(CShort(10 + nombre.Length))
                        r.Write(New Byte() {1, &H74, 0, 0, 4, CByte(nombre.Length \ 2)})
                        r.Write(nombre)
                        r.Write(New Byte() {10, 0, 0, 0})
                        Hecho(r, 0, 0)
                    Case &H1 ' SQL batch, after ALL_HEADERS
                        Dim p = BitConverter.ToInt32(m, 0)
                        Ejecutar(r, Encoding.Unicode.GetString(m, p, m.Length - p), New List(Of (String, Object)))
                    Case &H3 ' sp_executesql: the statement, the declarations, then the values
                        Dim p = BitConverter.ToInt32(m, 0) + 6
                        Dim valores As New List(Of (String, Object))
                        Do While p < m.Length
                            Dim nombre = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)
                            p += m(p) * 2 + 10
                            Dim largo = BitConverter.ToUInt16(m, p)
                            ' Every parameter value is read as Unicode text, or as null for the
                            ' length &HFFFF, whatever type it was declared with, so numbers reach
                            ' SQLite as strings; SQL Server binds each value with its declared
                            ' type.
                            valores.Add((nombre, If(largo = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(m, p + 2, largo))))
                            p += 2 + If(largo = &HFFFF, 0, largo)
                        Loop
                        Ejecutar(r, valores(0).Item2, valores.Skip(2))
                End Select
                Enviar(red, CType(r.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As IOException
        End Try
    End Sub

    Private Function Leer(ByVal red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream, cabecera(7) As Byte
        Do
            red.ReadExactly(cabecera, 0, 8)
            tipo = cabecera(0)
            Dim datos(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            red.ReadExactly(datos, 0, datos.Length)
            mensaje.Write(datos, 0, datos.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Private Sub Enviar(ByVal red As Stream, ByVal datos As Byte())
        Dim i = 0
        Do
            Dim n = Math.Min(4088, datos.Length - i)
            Dim cabecera As Byte() = {4, If(i + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}
            red.Write(cabecera, 0, 8)
            red.Write(datos, i, n)
            i += n
        Loop While i < datos.Length
    End Sub

    Private Sub Ejecutar(ByVal r As BinaryWriter, ByVal sql As String, ByVal valores As IEnumerable(Of (String, Object)))
        SyncLock bd
            Try
                Using cmd = bd.CreateCommand()
                    ' Only GETDATE() and ISNULL( are rewritten, as plain text, before SQLite runs
                    ' the statement; other T-SQL that SQLite does not accept fails here with an
                    ' error, where SQL Server would run it.
                    cmd.CommandText = sql.Replace("GETDATE()", "datetime('now', 'localtime')").Replace("ISNULL(", "IFNULL(")
                    For Each valor In valores
                        cmd.Parameters.AddWithValue(valor.Item1, valor.Item2)
                    Next
                    Using lector = cmd.ExecuteReader()
                        Dim filas As New List(Of Object())
                        Do While lector.Read()
                            Dim fila(lector.FieldCount - 1) As Object
                            lector.GetValues(fila)
                            filas.Add(fila)
                        Loop
                        If lector.FieldCount > 0 Then Columnas(r, lector, filas)
                        Hecho(r, &H10, If(lector.FieldCount > 0, filas.Count, lector.RecordsAffected))
                    End Using
                End Using
            Catch ex As SqliteException
                Dim texto = Encoding.Unicode.GetBytes(ex.Message)
                r.Write(CByte(&HAA))
                r.Write(CShort(14 + texto.Length))
                r.Write(New Byte() {&H50, &HC3, 0, 0, 1, 16})
                r.Write(CShort(texto.Length \ 2))
                r.Write(texto)
                r.Write(New Byte(5) {})
                Hecho(r, 2, 0)
            End Try
        End SyncLock
    End Sub

    ' A column of integers goes as bigint (INTN), one of other numbers as float (FLTN), any other as nvarchar.
    Private Sub Columnas(ByVal r As BinaryWriter, ByVal lector As SqliteDataReader, ByVal filas As List(Of Object()))
        Dim tipos(lector.FieldCount - 1) As Byte
        r.Write(CByte(&H81))
        r.Write(CShort(tipos.Length))
        For i = 0 To tipos.Length - 1
            Dim columna = i
            Dim valores = filas.Select(Function(f) f(columna)).Where(Function(v) Not IsDBNull(v)).ToList()
            ' Column types come from the returned values, not from the table: an integer column
            ' always comes back as bigint, and a column with no non-null value comes back as
            ' nvarchar, while SQL Server reports each column's declared type.
            tipos(i) = If(valores.Count = 0 OrElse Not valores.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), &HE7,
                          If(valores.All(Function(v) TypeOf v Is Long), &H26, &H6D))
            r.Write(New Byte() {0, 0, 0, 0, 1, 0, tipos(i)})
            r.Write(If(tipos(i) = &HE7, New Byte() {&H40, &H1F, 9, 4, &HD0, 0, &H34}, New Byte() {8}))
            Dim nombre = Encoding.Unicode.GetBytes(lector.GetName(i))
            r.Write(CByte(nombre.Length \ 2))
            r.Write(nombre)
        Next
        For Each fila In filas
            r.Write(CByte(&HD1))
            For i = 0 To tipos.Length - 1
                If tipos(i) = &HE7 AndAlso IsDBNull(fila(i)) Then
                    r.Write(CUShort(&HFFFF))
                ElseIf tipos(i) = &HE7 Then
                    Dim texto = Encoding.Unicode.GetBytes(CStr(fila(i)))
                    r.Write(CShort(texto.Length))
                    r.Write(texto)
                ElseIf IsDBNull(fila(i)) Then
                    r.Write(CByte(0))
                ElseIf tipos(i) = &H26 Then
                    r.Write(CByte(8))
                    r.Write(CLng(fila(i)))
                Else
                    r.Write(CByte(8))
                    r.Write(CDbl(fila(i)))
                End If
            Next
        Next
    End Sub

    Private Sub Hecho(ByVal r As BinaryWriter, ByVal estado As Short, ByVal filas As Long)
        r.Write(CByte(&HFD))
        r.Write(estado)
        r.Write(CShort(0))
        r.Write(filas)
    End Sub
End Module
